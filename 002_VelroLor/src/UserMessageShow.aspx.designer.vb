Option Strict On
Option Explicit On


Partial Public Class _UserCenter_UserMessageShow
End Class
