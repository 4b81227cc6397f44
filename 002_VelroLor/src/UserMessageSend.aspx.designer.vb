Option Strict On
Option Explicit On


Partial Public Class _UserCenter_UserMessageSend
End Class
