Partial Public Class _UserCenter_UserEditPass
End Class
