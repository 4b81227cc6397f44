Imports System.Text.RegularExpressions

'UBB代码转换为HTML
Public Class Ubb
    Public Shared Function ubb2html(ByVal Text As String) As String
        ' Appending "" turns Nothing into an empty string, so the Regex calls never receive a null
        ' input.
        Text = Text & ""
        '去掉脚本
        Text = Regex.Replace(Text, "<script[\s\S]*?</script>", "", RegexOptions.IgnoreCase)
        ' Event attributes such as " onclick=" are renamed to " data-x=" instead of removed. Their
        ' values stay in the markup but no longer bind a handler.
        Text = Regex.Replace(Text, "\son\w+\s*=", " data-x=", RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "javascript:", "", RegexOptions.IgnoreCase)
        '纯文本时换行转为<br />
        If Not Regex.IsMatch(Text, "<[a-z/]", RegexOptions.IgnoreCase) Then Text = Regex.Replace(Text, "\r\n|\r|\n", "<br />")
        Text = Regex.Replace(Text, "\[(/?)(b|i|u)\]", "<$1$2>", RegexOptions.IgnoreCase)
        ' The URL captures exclude quotes and angle brackets, so a captured value cannot end the
        ' src or href attribute it is written into.
        Text = Regex.Replace(Text, "\[img\]([^\[""'<>]+)\[/img\]", "<img src=""$1"" border=""0"" />", RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "\[url\]([^\[""'<>]+)\[/url\]", "<a href=""$1"" target=""_blank"">$1</a>", RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "\[url=([^\]""'<>]+)\]([\s\S]*?)\[/url\]", "<a href=""$1"" target=""_blank"">$2</a>", RegexOptions.IgnoreCase)
        Text = Regex.Replace(Text, "\[color=([#\w]+)\]([\s\S]*?)\[/color\]", "<font color=""$1"">$2</font>", RegexOptions.IgnoreCase)
        ' Size takes a single digit, so [size=12] stays as literal text.
        Text = Regex.Replace(Text, "\[size=(\d)\]([\s\S]*?)\[/size\]", "<font size=""$1"">$2</font>", RegexOptions.IgnoreCase)
        Return Text
    End Function
End Class
