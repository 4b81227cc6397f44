Public Class AdminTests
    <Fact>
    Public Sub LoginPageShowsItsForm()
        Dim B As New Browser
        Dim Html As String = B.GetPage("Admin/Admin_Login.aspx")
        Assert.Equal(Net.HttpStatusCode.OK, B.LastStatus)
        Assert.Contains("name=""UserName""", Html)
        Assert.Contains("name=""UserPass""", Html)
    End Sub
End Class
