' Serves a company's message board: with act=save it stores a visitor message and redirects back,
' and otherwise it renders the Message template with a paged list of that company's messages.
' Page_Load first checks the company through ComInfo.GetComInfo, so a bad company is reported
' before either path runs. The list comes from the nested Other object attached to the Template,
' which answers the list, count and paging labels from one cached count, newest message first.
Imports VelroLor.Comm
Imports VelroLor.Data
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Public Class _Company_Message
    Inherits System.Web.UI.Page

    Dim Key As String
    Dim PageID As Integer

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ComID As Integer = YTGlobal.Strint(Request.QueryString("ComID"))
        If ComID = 0 Then
            ComID = YTGlobal.DomainToComID
        End If
        ' A missing Page value or any page number below 1 becomes page 1.
        PageID = YTGlobal.Strint(Request.QueryString("Page"))
        If PageID < 1 Then PageID = 1
        ComInfo.ComID = ComID
        ComInfo.GetComInfo()
        If ComInfo.Errstr <> "" Then
            Dim tmpstr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(tmpstr)
            Response.End()
        End If
        '提交留言
        If LCase(YTGlobal.ReplaceTitle(Request.QueryString("act"))) = "save" Then
            ComInfo.Clear()
            YTGlobal.CheckCode()
            Dim Message As String = YTGlobal.ReplaceText(Request.Form("Message"))
            Dim Contact As String = YTGlobal.ReplaceText(Request.Form("Contact"))
            ' Both fields are required after YTGlobal.ReplaceText, and if either is empty the
            ' request stops with an error.
            If Message = "" OrElse Contact = "" Then
                YTGlobal.ShowErr("请认真填写！")
                Response.End()
            End If
            ' Message and contact are passed as parameters, while ComID, already an integer, is
            ' joined into the command text.
            DbHelper.ExecuteNonQuery(CommandType.Text, "Insert Into [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] (M_Message,M_Contact,M_ComID) Values (@Message,@Contact," & ComID & ")", _
                                    New SqlParameter("@Message", Message), _
                                    New SqlParameter("@Contact", Contact))
            ' An alert confirms the save, and the browser is then sent back to this company's
            ' message page.
            Response.Write("<script>alert('留言成功！');location='" & YTGlobal.PageLink("Message.aspx?ComID=" & ComID) & "';</script>")
            Response.End()
        End If
        ComInfo.LoadTemplate("Message")
        If ComInfo.Errstr <> "" Then
            Dim tmpstr As String = ComInfo.Errstr
            ComInfo.Clear()
            YTGlobal.ShowErr(tmpstr)
            Response.End()
        End If
        Dim TemplateArr() As String = Split(ComInfo.TemplateText, "∮")
        ' Indexes 0 to 4 are read, so the template must split into at least five parts.
        If UBound(TemplateArr) < 4 Then
            ComInfo.Clear()
            TemplateArr = Nothing
            YTGlobal.ShowErr("模板文件错误！")
        End If
        ' Page size comes from the s query value, then from template part 4, then 10, so it is
        ' never zero.
        Dim s As Integer = YTGlobal.Strint(Request.QueryString("s"))
        If s = 0 Then
            s = YTGlobal.Strint(TemplateArr(4))
            If s = 0 Then s = 10
        End If
        ' All messages with this M_ComID are counted and listed, with no further filter.
        Dim WhereStr As String = "M_ComID=" & ComID
        Dim Head As String = TemplateArr(0)
        Dim HeadTitle As String = TemplateArr(1)
        Dim HeadKeyWords As String = TemplateArr(2)
        Dim Body As String = TemplateArr(3)
        TemplateArr = Nothing

        Dim MyTemplate As New Template
        MyTemplate.OtherLabelObject = New Other
        MyTemplate.OtherLabelObject.WhereStr = WhereStr
        MyTemplate.OtherLabelObject.PageSize = s
        MyTemplate.OtherLabelObject.CurrentPageIndex = PageID
        Response.Write(MyTemplate.ShowTemplate("", YTGlobal.Head(MyTemplate, Head, HeadTitle, HeadKeyWords)))
        Response.Write(MyTemplate.ShowTemplate("", Body))
        MyTemplate.OtherLabelObject = Nothing
        MyTemplate = Nothing
        ComInfo.Clear()
    End Sub

    ''' <summary>
    ''' Answers the list, count and paging labels for the message query; WhereStr, PageSize and
    ''' CurrentPageIndex must be set before rendering.
    ''' </summary>
    Public Class Other

        Public PageSize As Integer
        Public CurrentPageIndex As Integer
        Public WhereStr As String
        ''' <summary>
        ''' The value -1 marks the count as not yet run; PageCount stays 1 when nothing matches.
        ''' </summary>
        Private RecordCount = -1
        Private PageCount = 1
        ''' <summary>
        ''' Counts matching messages once and rounds the page count up, so 7 messages at 5 per page
        ''' give 7 \ 5 + 1 = 2 pages.
        ''' </summary>
        Sub ExeCount()
            If RecordCount = -1 Then
                RecordCount = Convert.ToInt32(DbHelper.ExecuteScalar(CommandType.Text, "Select Count(M_ID) From [" & ConfigurationManager.AppSettings("TablePrefix") & "ComMessage] Where " & WhereStr))
                If RecordCount > 0 Then
                    If RecordCount Mod PageSize = 0 Then
                        PageCount = RecordCount \ PageSize
                    Else
                        PageCount = RecordCount \ PageSize + 1
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' This method relies on ExeCount having set RecordCount, and a zero count returns the
        ''' first argument part without reading any rows. The second part is the row template, or a
        ''' label name for YTGlobal.LoadLabel when Argument starts with my_.
        ''' </summary>
        Function ProductList(ByVal Argument As String) As String
            Dim Arr() As String = YTGlobal.SplitArgument(Argument, 1)
            Dim NothingStr As String = Arr(0)
            If RecordCount = 0 Then
                Arr = Nothing
                Return NothingStr
            End If
            Dim ModeStr As String
            If Left(Argument, 3) = "my_" Then
                ModeStr = YTGlobal.LoadLabel(Arr(1))
            Else
                ModeStr = Arr(1)
            End If
            Arr = Nothing
            If ModeStr = "" Then
                Return Chr(-24144) & ModeStr & Chr(-24143) & "标签不存在或非法!"
            End If
            Dim strTmp As String
            ' The column list and the newest-first order are fixed, so row templates can use
            ' {@id@}, {@message@}, {@messagedate@}, {@contact@}, {@reply@} and {@replydate@}.
            Dim dr As SqlDataReader = DbHelper.ExecuteReader(CommandType.StoredProcedure, _
                                    "YT_Page", _
                                    New SqlParameter("@Fieldstr", "M_ID,M_Message,M_MessageDate,M_Contact,M_Reply,M_ReplyDate"), _
                                    New SqlParameter("@tblName", ConfigurationManager.AppSettings("TablePrefix") & "ComMessage"), _
                                    New SqlParameter("@Where", WhereStr), _
                                    New SqlParameter("@Orderby", "Order By M_ID Desc"), _
                                    New SqlParameter("@pageSize", PageSize), _
                                    New SqlParameter("@page", CurrentPageIndex), _
                                    New SqlParameter("@Counts", RecordCount))
            If dr.HasRows Then
                Dim sb As New StringBuilder
                While dr.Read
                    strTmp = ModeStr
                    ' Each column name is lower-cased and stripped of its first two characters to
                    ' build its placeholder, and null values become empty text.
                    For i As Integer = 0 To dr.FieldCount - 1
                        strTmp = Replace(strTmp, "{@" & Mid(LCase(dr.GetName(i)), 3) & "@}", dr.Item(i).ToString())
                    Next
                    sb.Append(strTmp)
                End While
                ProductList = sb.ToString
                sb = Nothing
            Else
                ProductList = NothingStr
            End If
            dr.Close()
        End Function
        '其他标签...
        Public Function OtherLabel(ByVal L As String, ByVal A As String) As String
            ' Known labels run ExeCount first; any other label name is returned unchanged.
            Select Case LCase(L)
                Case "listpagecycle"
                    ExeCount()
                    Return ProductList(A)
                Case "counts"
                    ExeCount()
                    Return RecordCount
                Case "nextpage"
                    ExeCount()
                    Dim Arr() As String = YTGlobal.SplitArgument(A, 2)
                    OtherLabel = YTGlobal.NextPage(RecordCount, PageSize, CurrentPageIndex, PageCount, YTGlobal.Strint(Arr(0)), YTGlobal.Strint(Arr(1)), Arr(2))
                    Arr = Nothing
                Case Else
                    Return L
            End Select
        End Function

    End Class
End Class
