Option Strict On
Option Explicit On

Partial Public Class _Ajax_AjaxProductcategory
End Class
