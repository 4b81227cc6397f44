Option Strict On
Option Explicit On

Partial Public Class _ComTemplateIntroduction
End Class
