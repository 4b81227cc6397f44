Option Strict On
Option Explicit On

Partial Public Class _UserCenter_UserCncardNotify
End Class
