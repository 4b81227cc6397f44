' Stand-in for Wuqi.Webdiyer.AspNetPager, the third-party paging control (AspNetPager.dll) that the list
' pages declare as YTPage. It can't be had here, so this small control does what the pages use:
' URL paging only. The current page comes from the query string key "page"; after the page's own Load
' has set RecordCount, PageChanged is raised (the pages bind their lists in it), and links to the
' first, previous, numbered, next and last pages keep the rest of the query string.
Public Class AspNetPager
    Inherits WebControl

    Private _CurrentPageIndex As Integer = 1

    Public Property RecordCount As Integer
    Public Property PageSize As Integer = 10
    ' Accepted for the markup; this stand-in always pages by URL.
    Public Property UrlPaging As Boolean = True
    Public Property FirstPageText As String = "首页"
    Public Property PrevPageText As String = "上一页"
    Public Property NextPageText As String = "下一页"
    Public Property LastPageText As String = "尾页"

    Public Event PageChanged As EventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    Public ReadOnly Property PageCount As Integer
        Get
            If PageSize < 1 Then Return 1
            Return Math.Max(1, (RecordCount + PageSize - 1) \ PageSize)
        End Get
    End Property

    ' 从 1 开始，超出页数时取最后一页
    Public Property CurrentPageIndex As Integer
        Get
            Return Math.Max(1, Math.Min(_CurrentPageIndex, PageCount))
        End Get
        Set(ByVal value As Integer)
            _CurrentPageIndex = value
        End Set
    End Property

    ' Page.Load runs before the Load of its child controls, so RecordCount is set by now.
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim Index As Integer
        If Integer.TryParse(Page.Request.QueryString("page"), Index) Then _CurrentPageIndex = Index
        RaiseEvent PageChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        If PageCount > 1 Then MyBase.Render(writer)
    End Sub

    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        Dim Current As Integer = CurrentPageIndex
        Dim First As Integer = Math.Max(1, Math.Min(Current - 4, PageCount - 9))
        RenderLink(writer, 1, FirstPageText, Current > 1)
        RenderLink(writer, Current - 1, PrevPageText, Current > 1)
        For i As Integer = First To Math.Min(PageCount, First + 9)
            RenderLink(writer, i, i.ToString(), i <> Current)
        Next
        RenderLink(writer, Current + 1, NextPageText, Current < PageCount)
        RenderLink(writer, PageCount, LastPageText, Current < PageCount)
    End Sub

    Private Sub RenderLink(ByVal writer As HtmlTextWriter, ByVal Index As Integer, ByVal Text As String, ByVal Enabled As Boolean)
        If Enabled Then
            writer.AddAttribute(HtmlTextWriterAttribute.Href, PageUrl(Index))
            writer.RenderBeginTag(HtmlTextWriterTag.A)
        Else
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
        End If
        writer.Write(Text)
        writer.RenderEndTag()
        writer.Write(" ")
    End Sub

    ' The raw query string without its page key, so the other values keep their own encoding.
    Private Function PageUrl(ByVal Index As Integer) As String
        Dim Url As String = Page.Request.Path & "?"
        For Each Part As String In Page.Request.Url.Query.TrimStart("?"c).Split("&"c)
            If Part <> "" AndAlso Not Part.Split("="c)(0).Equals("page", StringComparison.OrdinalIgnoreCase) Then Url &= Part & "&"
        Next
        Return Url & "page=" & Index
    End Function
End Class
