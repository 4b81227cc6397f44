' Builds the admin console's left-hand navigation menu as raw HTML written straight to the
' response. Each load first checks the admin login. It then purges expired UpFile rows and their
' files on disk, and expired Recharge rows. Only after that does it render collapsible menu
' sections. Each link is gated by Comm.Admin.CheckPermissions with a pipe-separated code list, or
' by the session permission string being exactly ",0,". The emitted script function Qh toggles
' sections on click. On page ready, jQuery hides any section whose list came out empty and opens
' the first section.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.IO
Imports System.Data
Imports VelroLor.Data

Public Class Admin_Left
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The order matters: the login check runs before any database cleanup or output, so the purge
    ''' and the menu only happen after CheckLogin has returned.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim RSAF As SqlDataReader
        Dim UPF, Power As String
        ' Both values are seeded before being handed to CheckLogin. The menu below reads its
        ' permission string from the session rather than from these variables.
        Dim AdminId As Integer = 0, AdminPower As String = ",0,"
        Comm.Admin.CheckLogin(AdminId, AdminPower)
        ' The table name is built from the TablePrefix setting. DateDiff(hour, ...) counts hour
        ' boundaries crossed, not elapsed time. For example, F_Date 10:59 on one day and GetDate()
        ' 11:00 the next day crosses 25 boundaries, so 25 > 24 and the row is picked.
        RSAF = DbHelper.ExecuteReader(CommandType.Text, "Select F_FileName From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_DY=0 And DateDiff(hour,F_Date,GetDate())>24")
        ' The Finally block closes the reader even if a file delete throws part way through the
        ' loop.
        Try
        Do While RSAF.Read()
            ' The stored file name is appended to the WebPath setting, and Server.MapPath turns
            ' that virtual path into a physical one.
            UPF = Server.MapPath(ConfigurationManager.AppSettings("WebPath") & RSAF("F_FileName"))
            ' Files already missing from disk are skipped, and their rows are still removed by the
            ' delete that follows.
            If File.Exists(UPF) Then
                File.Delete(UPF)
            End If
        Loop
        Finally
            ' The reader is released here before the next DbHelper commands run.
            RSAF.Close()
        End Try
        ' This uses the same predicate as the select above. It must come after the file loop,
        ' because these rows are the only source of the file names; deleting them first would
        ' leave the files orphaned on disk.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "UpFile] Where F_DY=0 And DateDiff(hour,F_Date,GetDate())>24")
        ' Recharge rows with R_Mark = 0 whose R_OrderDate is over 24 hour boundaries old are
        ' removed. No files are involved here.
        DbHelper.ExecuteNonQuery("Delete From [" & ConfigurationManager.AppSettings("TablePrefix") & "Recharge] Where R_Mark=0 And DateDiff(hour,R_OrderDate,GetDate())>24")
        ' The key is the CacheName setting plus "Admin_Permissions". Every Power = ",0," test
        ' below is an exact string match. A value like ",0,5," therefore does not pass.
        Power = Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions")
        Response.Write("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCr)
        Response.Write("<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCr)
        Response.Write("<head>" & vbCr)
        ' The page declares gb2312 as its charset, which matters for how the Chinese menu labels
        ' are read.
        Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=gb2312"" />" & vbCr)
        Response.Write("<LINK rel=""stylesheet"" type=""text/css"" href=""Css/style.css""> " & vbCr)
        Response.Write("<script type=""text/javascript"" src=""../js/jquery.js""></script>" & vbCr)
        Response.Write("</head>" & vbCr)
        Response.Write("<script language=""javascript"">" & vbCr)
        Response.Write("<!--//" & vbCr)
        ' Qh works as an accordion toggle. It first closes every open section, restoring class
        ' Le_List_Tit_<id> and hiding s_<id>. It then opens the clicked one only if it was closed.
        ' Clicking m2 while m1 is open closes m1 and opens m2. Clicking m2 again closes it,
        ' because its old class was Le_List_Tit_s_m2, so the final test fails.
        Response.Write("	function Qh(This){" & vbCr)
        ' The clicked element's class is captured before the loop, because the loop may rewrite
        ' it.
        Response.Write("		ThisClassName = This.className;" & vbCr)
        Response.Write("		var Div = document.getElementsByTagName(""div"");" & vbCr)
        Response.Write("		for(var i=0;i<Div.length;i++)" & vbCr)
        Response.Write("		{" & vbCr)
        ' Only divs with an id take part. The s_ content divs have ids but carry class
        ' Le_List_Text, so the class comparison never matches them.
        Response.Write("			if(Div[i].id!='')" & vbCr)
        Response.Write("			{" & vbCr)
        Response.Write("				if(Div[i].className=='Le_List_Tit_s_'+Div[i].id)" & vbCr)
        Response.Write("				{" & vbCr)
        Response.Write("					Div[i].className='Le_List_Tit_'+Div[i].id;" & vbCr)
        Response.Write("					document.getElementById('s_'+Div[i].id).style.display='none';" & vbCr)
        Response.Write("				}" & vbCr)
        Response.Write("			}" & vbCr)
        Response.Write("		}" & vbCr)
        ' This test uses the class saved before the loop, so an already-open section stays closed
        ' after a click.
        Response.Write("		if(ThisClassName=='Le_List_Tit_'+This.id)" & vbCr)
        Response.Write("		{" & vbCr)
        Response.Write("			This.className='Le_List_Tit_s_'+This.id;" & vbCr)
        Response.Write("			document.getElementById('s_'+This.id).style.display='';" & vbCr)
        Response.Write("		}" & vbCr)
        Response.Write("	}" & vbCr)
        Response.Write("//-->" & vbCr)
        Response.Write("</script>" & vbCr)
        Response.Write("<body style=""background:#EEF4FB"">" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m1"" id='m1' onClick=""Qh(this);"">系统设置</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m1"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        Response.Write("			")
        ' InStr returns 0 when ",45," is absent, including when the session value is Nothing.
        ' Because this is an If/ElseIf, an admin holding 45 gets only the sub-site link, even if
        ' the empty-argument check below would also pass.
        If InStr(HttpContext.Current.Session(ConfigurationManager.AppSettings("CacheName") & "Admin_Permissions"), ",45,") <> 0 Then
            Response.Write("			<li><a href=""Admin_CityAdmin.aspx"" target=""frmright"">分站设置</a></li>" & vbCr)
        ElseIf Comm.Admin.CheckPermissions("") Then
            Response.Write("			<li><a href=""Admin_Sysset.aspx"" target=""frmright"">基本设置</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_Options.aspx"" target=""frmright"">自定义选项</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_City.aspx"" target=""frmright"">地区分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_Category.aspx"" target=""frmright"">栏目分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_Industry.aspx"" target=""frmright"">行业分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ProductCategory.aspx"" target=""frmright"">产品分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_WebCategory.aspx"" target=""frmright"">导航分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_UserFaceList.aspx"" target=""frmright"">头像管理</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_VerifyQA.aspx"" target=""frmright"">验证问答</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_UpSet.aspx"" target=""frmright"">上传设置</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m2"" id='m2' onClick=""Qh(this);"">信息管理</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m2"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        Response.Write("			")
        ' Each argument is a pipe-separated list of permission numbers passed unchanged to
        ' Comm.Admin.CheckPermissions.
        If Comm.Admin.CheckPermissions("28|29|30|31") Then
            Response.Write("			<li><a href=""Admin_InfoList.aspx"" target=""frmright"">信息管理</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("32|39") Then
            Response.Write("			<li><a href=""Admin_InfoCommentsList.aspx"" target=""frmright"">信息评论</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("41") Then
            Response.Write("			<li><a href=""Admin_InfoReportList.aspx"" target=""frmright"">信息举报</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m3"" id='m3' onClick=""Qh(this);"">新闻管理</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m3"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        ' Links are written only when their check passes. A section may therefore end up with an
        ' empty ul, which the ready script hides.
        If Comm.Admin.CheckPermissions("2|3") Then
            Response.Write("			<li><a href=""Admin_NewsList.aspx"" target=""frmright"">新闻管理</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("1") Then
            Response.Write("			<li><a href=""Admin_News.aspx"" target=""frmright"">添加新闻</a></li>" & vbCr)
        End If
        ' Category management here, and in the ad and help sections, is shown only when the
        ' session permission string is exactly ",0,".
        If Power = ",0," Then
            Response.Write("			<li><a href=""Admin_NewsCategory.aspx"" target=""frmright"">新闻分类</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("27|40") Then
            Response.Write("			<li><a href=""Admin_NewsCommentsList.aspx"" target=""frmright"">新闻评论</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m4"" id='m4' onClick=""Qh(this);"">会员管理</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m4"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        ' Member list, messaging and points links each have their own codes, so any subset can
        ' appear.
        If Comm.Admin.CheckPermissions("4|5") Then
            Response.Write("			<li><a href=""Admin_UserList.aspx"" target=""frmright"">会员管理</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("42") Then
            Response.Write("			<li><a href=""Admin_SendMessage.aspx"" target=""frmright"">发送短信</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("43|44") Then
            Response.Write("			<li><a href=""Admin_MessageList.aspx"" target=""frmright"">短信管理</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("46") Then
            Response.Write("			<li><a href=""Admin_Virtual.aspx"" target=""frmright"">积分发放</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("") Then
            Response.Write("			<li><a href=""Admin_UserRechargeList.aspx"" target=""frmright"">充值记录</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_UserPointsRecord.aspx"" target=""frmright"">消费记录</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        ' Unlike the other sections, this whole block is omitted server-side when the check fails,
        ' instead of being hidden by the client script.
        If Comm.Admin.CheckPermissions("50|51") Then
            Response.Write("<div class=""Le_List"">" & vbCr)
            Response.Write("	<div class=""Le_List_Tit_m11"" id='m11' onClick=""Qh(this);"">商铺管理</div>" & vbCr)
            Response.Write("	<div class=""Le_List_Text"" id=""s_m11"" style=""display:none;"">" & vbCr)
            Response.Write("		<ul>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComList.aspx"" target=""frmright"">商铺管理</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComProductList.aspx"" target=""frmright"">产品管理</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComProductOrder.aspx"" target=""frmright"">产品订单</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComNewsList.aspx"" target=""frmright"">新闻管理</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComCouponsList.aspx"" target=""frmright"">优费券</a></li>" & vbCr)
            Response.Write("			<div class=""clr""></div>" & vbCr)
            Response.Write("		</ul>" & vbCr)
            Response.Write("	</div>" & vbCr)
            Response.Write("	<div class=""clr""></div>" & vbCr)
            Response.Write("</div>" & vbCr)
        End If
        ' The template section is rendered only for an exact ",0," permission string, since none
        ' of its links have individual codes.
        If Power = ",0," Then
            Response.Write("<div class=""Le_List"">" & vbCr)
            Response.Write("	<div class=""Le_List_Tit_m5"" id='m5' onClick=""Qh(this);"">模板管理</div>" & vbCr)
            Response.Write("	<div class=""Le_List_Text"" id=""s_m5"" style=""display:none;"">" & vbCr)
            Response.Write("		<ul>" & vbCr)
            Response.Write("			<li><a href=""Admin_LabelCategory.aspx"" target=""frmright"">标签分类</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_Label.aspx"" target=""frmright"">自定义标签</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_Template.aspx"" target=""frmright"">模板风格</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComStyle.aspx"" target=""frmright"">商铺风格</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_ComTemplate.aspx"" target=""frmright"">商铺模板</a></li>" & vbCr)
            Response.Write("			<div class=""clr""></div>" & vbCr)
            Response.Write("		</ul>" & vbCr)
            Response.Write("	</div>" & vbCr)
            Response.Write("	<div class=""clr""></div>" & vbCr)
            Response.Write("</div>" & vbCr)
        End If
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m6"" id='m6' onClick=""Qh(this);"">管理员</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m6"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        ' The password link is unconditional, so the administrator section always has at least one
        ' item and is never hidden.
        Response.Write("			<li><a href=""Admin_EditPass.aspx"" target=""frmright"">密码修改</a></li>" & vbCr)
        If Comm.Admin.CheckPermissions("7|8") Then
            Response.Write("			<li><a href=""Admin_AdminList.aspx"" target=""frmright"">管理员列表</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("6") Then
            Response.Write("			<li><a href=""Admin_Admin.aspx"" target=""frmright"">管理员添加</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m7"" id='m7' onClick=""Qh(this);"">综合管理</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m7"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        ' One check gates both the picture and the text friendly-link pages.
        If Comm.Admin.CheckPermissions("9|10|11") Then
            Response.Write("			<li><a href=""Admin_PicLink.aspx"" target=""frmright"">图片友情链接</a></li>" & vbCr)
            Response.Write("			<li><a href=""Admin_WzLink.aspx"" target=""frmright"">文字友情链接</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("24|25|26") Then
            Response.Write("			<li><a href=""Admin_CommonTel.aspx"" target=""frmright"">常用电话</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("47|48|49") Then
            Response.Write("			<li><a href=""Admin_CommonWeb.aspx"" target=""frmright"">网址导航</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m8"" id='m8' onClick=""Qh(this);"">广告管理</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m8"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        If Comm.Admin.CheckPermissions("12|13|14") Then
            Response.Write("			<li><a href=""Admin_PicAd.aspx"" target=""frmright"">图片广告</a></li>" & vbCr)
        End If
        ' The ad size link uses the exact ",0," test, while the three ad types use
        ' CheckPermissions.
        If Power = ",0," Then
            Response.Write("			<li><a href=""Admin_AdSize.aspx"" target=""frmright"">广告尺寸</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("15|16|17") Then
            Response.Write("			<li><a href=""Admin_WzAd.aspx"" target=""frmright"">文字广告</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("18|19|20") Then
            Response.Write("			<li><a href=""Admin_DmAd.aspx"" target=""frmright"">代码广告</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m9"" id='m9' onClick=""Qh(this);"">帮助中心</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m9"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        If Power = ",0," Then
            Response.Write("			<li><a href=""Admin_HelpCategory.aspx"" target=""frmright"">帮助分类</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("21|22|23") Then
            Response.Write("			<li><a href=""Admin_HelpList.aspx"" target=""frmright"">帮助管理</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        Response.Write("	<div class=""Le_List_Tit_m10"" id='m10' onClick=""Qh(this);"">回收站</div>" & vbCr)
        Response.Write("	<div class=""Le_List_Text"" id=""s_m10"" style=""display:none;"">" & vbCr)
        Response.Write("		<ul>" & vbCr)
        ' Each recycle bin has its own pair of permission codes, separate from those of the
        ' matching management pages.
        If Comm.Admin.CheckPermissions("33|34") Then
            Response.Write("			<li><a href=""Admin_InfoRecycler.aspx"" target=""frmright"">信息回收站</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("35|36") Then
            Response.Write("			<li><a href=""Admin_NewsRecycler.aspx"" target=""frmright"">新闻回收站</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("37|38") Then
            Response.Write("			<li><a href=""Admin_UserRecycler.aspx"" target=""frmright"">会员回收站</a></li>" & vbCr)
        End If
        If Comm.Admin.CheckPermissions("52|53") Then
            Response.Write("			<li><a href=""Admin_ComRecycler.aspx"" target=""frmright"">商铺回收站</a></li>" & vbCr)
        End If
        Response.Write("			<div class=""clr""></div>" & vbCr)
        Response.Write("		</ul>" & vbCr)
        Response.Write("	</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<div class=""Le_List"">" & vbCr)
        ' This header has no id or onClick, so it is not collapsible. Its text sits in
        ' Le_List_Text_Copy, which the .Le_List_Text selector below does not match, so it is never
        ' hidden.
        Response.Write("	<div class=""Le_List_Tit_m11"">版权信息</div>" & vbCr)
        Response.Write("  <div class=""Le_List_Text_Copy"">Copyright @ 2009-2010  Corporation, All Rights Reserved.</div>" & vbCr)
        Response.Write("	<div class=""clr""></div>" & vbCr)
        Response.Write("</div>" & vbCr)
        Response.Write("<script language=""javascript"">" & vbCr)
        Response.Write("$(function(){" & vbCr)
        ' filter is used only for its side effect. For each menu ul containing no li, it hides the
        ' grandparent Le_List wrapper. For example, an admin lacking codes 28–32, 39 and 41 gets
        ' an empty ul under s_m2, so the whole information section disappears.
        Response.Write("	$('.Le_List_Text > ul').filter(function(index){" & vbCr)
        Response.Write("		if($(""li"",$(this)).length==0)$(this).parent().parent().hide();" & vbCr)
        Response.Write("	});" & vbCr)
        ' This matches every direct title div whose class starts with Le_List_Tit_, visible or
        ' not. It clicks the first one in document order, which opens the system settings section
        ' through Qh.
        Response.Write("	$('.Le_List > div[class^=""Le_List_Tit_""]').eq(0).click();" & vbCr)
        Response.Write("});" & vbCr)
        Response.Write("</script>" & vbCr)
        Response.Write("</body>" & vbCr)
        Response.Write("</html>")
    End Sub
End Class
