<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Sysset" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>基本设置</title></head>
<body>
<h3>基本设置</h3>
<form id="form1" runat="server">
<table border="1" cellspacing="0" cellpadding="3">
<tr><th colspan="2">网站信息</th></tr>
<tr><td>网站名称</td><td><asp:TextBox ID="WebSet_0" runat="server" /></td></tr>
<tr><td>网站标题</td><td><asp:TextBox ID="WebSet_1" runat="server" /></td></tr>
<tr><td>网站描述</td><td><asp:TextBox ID="WebSet_2" runat="server" /></td></tr>
<tr><td>网站关键词</td><td><asp:TextBox ID="WebSet_3" runat="server" /></td></tr>
<tr><td>网站Logo(可用HTML)</td><td><asp:TextBox ID="WebSet_4" runat="server" /></td></tr>
<tr><td>ICP备案号</td><td><asp:TextBox ID="WebSet_5" runat="server" /></td></tr>
<tr><td>网站域名(不含http://)</td><td><asp:TextBox ID="WebSet_6" runat="server" /></td></tr>
<tr><td>联系电话</td><td><asp:TextBox ID="WebSet_7" runat="server" /></td></tr>
<tr><td>联系QQ</td><td><input name="WebSet_8" value="<%= VelroLor.Comm.YTGlobal.GetCache("webset")(8) %>" /></td></tr>
<tr><td>设置9</td><td><asp:RadioButtonList ID="WebSet_9" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>版权信息(HTML)</td><td><asp:TextBox ID="WebSet_10" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><th colspan="2">邮件</th></tr>
<tr><td>发件邮箱</td><td><asp:TextBox ID="WebSet_11" runat="server" /></td></tr>
<tr><td>设置12</td><td><asp:TextBox ID="WebSet_12" runat="server" /></td></tr>
<tr><td>设置13</td><td><asp:TextBox ID="WebSet_13" runat="server" /></td></tr>
<tr><td>设置14</td><td><asp:TextBox ID="WebSet_14" runat="server" /></td></tr>
<tr><td>SMTP端口(0为关闭邮件功能)</td><td><asp:TextBox ID="WebSet_15" runat="server" /></td></tr>
<tr><td>SMTP服务器</td><td><asp:TextBox ID="WebSet_16" runat="server" /></td></tr>
<tr><td>SMTP用户名</td><td><asp:TextBox ID="WebSet_17" runat="server" /></td></tr>
<tr><td>SMTP密码</td><td><asp:TextBox ID="WebSet_18" runat="server" /></td></tr>
<tr><th colspan="2">信息发布</th></tr>
<tr><td>允许游客发布</td><td><asp:RadioButtonList ID="WebSet_19" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员信息直接发布(否为审核)</td><td><asp:RadioButtonList ID="WebSet_20" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客信息直接发布(否为审核)</td><td><asp:RadioButtonList ID="WebSet_21" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员发布要验证码</td><td><asp:RadioButtonList ID="WebSet_22" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客发布要验证码</td><td><asp:RadioButtonList ID="WebSet_23" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员发布要回答验证问题</td><td><asp:RadioButtonList ID="WebSet_27" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客发布要回答验证问题</td><td><asp:RadioButtonList ID="WebSet_28" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员可用编辑器</td><td><asp:RadioButtonList ID="WebSet_29" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客可用编辑器</td><td><asp:RadioButtonList ID="WebSet_30" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员可传多图(0为关闭)</td><td><asp:TextBox ID="WebSet_33" runat="server" /></td></tr>
<tr><td>游客可传多图(0为关闭)</td><td><asp:TextBox ID="WebSet_34" runat="server" /></td></tr>
<tr><td>会员可设标题颜色</td><td><asp:RadioButtonList ID="WebSet_35" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客可设标题颜色</td><td><asp:RadioButtonList ID="WebSet_36" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>会员可传预览图</td><td><asp:RadioButtonList ID="WebSet_41" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>游客可传预览图</td><td><asp:RadioButtonList ID="WebSet_42" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>开启竞价排名</td><td><asp:RadioButtonList ID="WebSet_38" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置31</td><td><asp:TextBox ID="WebSet_31" runat="server" /></td></tr>
<tr><td>设置32</td><td><asp:TextBox ID="WebSet_32" runat="server" /></td></tr>
<tr><td>设置39</td><td><asp:TextBox ID="WebSet_39" runat="server" /></td></tr>
<tr><td>设置40</td><td><asp:TextBox ID="WebSet_40" runat="server" /></td></tr>
<tr><td>会员发布间隔(秒)</td><td><asp:TextBox ID="WebSet_49" runat="server" /></td></tr>
<tr><td>游客发布间隔(秒)</td><td><asp:TextBox ID="WebSet_50" runat="server" /></td></tr>
<tr><td>会员每天发布数(0为不限)</td><td><asp:TextBox ID="WebSet_54" runat="server" /></td></tr>
<tr><td>会员发布总数(0为不限,达到后锁定)</td><td><asp:TextBox ID="WebSet_55" runat="server" /></td></tr>
<tr><td>禁止的电话号码(每行一个)</td><td><asp:TextBox ID="WebSet_51" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><th colspan="2">广告位数量</th></tr>
<tr><td>图片广告位</td><td><asp:TextBox ID="WebSet_24" runat="server" /></td></tr>
<tr><td>文字广告位</td><td><asp:TextBox ID="WebSet_25" runat="server" /></td></tr>
<tr><td>代码广告位</td><td><asp:TextBox ID="WebSet_26" runat="server" /></td></tr>
<tr><th colspan="2">其它</th></tr>
<tr><td>首页按IP转到所在分站</td><td><asp:RadioButtonList ID="WebSet_37" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>记住访问的分站</td><td><asp:RadioButtonList ID="WebSet_53" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>压缩页面HTML</td><td><asp:RadioButtonList ID="WebSet_43" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>分站使用独立域名</td><td><asp:RadioButtonList ID="WebSet_44" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>同步登录的域名(每行一个)</td><td><asp:TextBox ID="WebSet_52" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><td>信息评论直接显示(否为审核)</td><td><asp:RadioButtonList ID="WebSet_45" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>新闻评论直接显示(否为审核)</td><td><asp:RadioButtonList ID="WebSet_46" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置47</td><td><asp:TextBox ID="WebSet_47" runat="server" /></td></tr>
<tr><td>设置48</td><td><asp:TextBox ID="WebSet_48" runat="server" /></td></tr>
<tr><td>设置56</td><td><asp:CheckBox ID="WebSet_56" runat="server" /></td></tr>
<tr><td>商铺订单关闭支付宝</td><td><asp:CheckBox ID="WebSet_57" runat="server" /></td></tr>
<tr><th colspan="2">会员注册</th></tr>
<tr><td>开放注册</td><td><asp:RadioButtonList ID="UserReg_0" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>注册要验证码</td><td><asp:RadioButtonList ID="UserReg_1" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>注册要回答验证问题</td><td><asp:RadioButtonList ID="UserReg_2" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>必填邮箱并可用邮箱登录</td><td><asp:RadioButtonList ID="UserReg_3" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>登录要验证码</td><td><asp:RadioButtonList ID="UserReg_4" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置5</td><td><asp:RadioButtonList ID="UserReg_5" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置6</td><td><asp:TextBox ID="UserReg_6" runat="server" /></td></tr>
<tr><td>用户名最少字节</td><td><asp:TextBox ID="UserReg_7" runat="server" /></td></tr>
<tr><td>用户名最多字节</td><td><asp:TextBox ID="UserReg_8" runat="server" /></td></tr>
<tr><td>同一IP注册间隔(秒)</td><td><asp:TextBox ID="UserReg_9" runat="server" /></td></tr>
<tr><td>注册发送激活邮件</td><td><asp:RadioButtonList ID="UserReg_10" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置11</td><td><input name="UserReg_11" value="<%= VelroLor.Comm.YTGlobal.GetCache("userreg")(11) %>" /></td></tr>
<tr><td>新会员状态</td><td><asp:RadioButtonList ID="UserReg_12" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">正常</asp:ListItem><asp:ListItem Value="0">待审核</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>允许中文用户名</td><td><asp:CheckBox ID="UserReg_13" runat="server" /></td></tr>
<tr><td>允许纯数字用户名</td><td><asp:CheckBox ID="UserReg_14" runat="server" /></td></tr>
<tr><th colspan="2">会员资料(注册/会员修改/后台修改)</th></tr>
<tr><td>邮箱 - 注册</td><td><asp:DropDownList ID="UserSet_0" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>邮箱 - 会员修改</td><td><asp:DropDownList ID="UserSet_1" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>邮箱 - 后台修改</td><td><asp:DropDownList ID="UserSet_2" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>手机 - 注册</td><td><asp:DropDownList ID="UserSet_3" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>手机 - 会员修改</td><td><asp:DropDownList ID="UserSet_4" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>手机 - 后台修改</td><td><asp:DropDownList ID="UserSet_5" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>QQ - 注册</td><td><asp:DropDownList ID="UserSet_6" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>QQ - 会员修改</td><td><asp:DropDownList ID="UserSet_7" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>QQ - 后台修改</td><td><asp:DropDownList ID="UserSet_8" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>头像 - 注册</td><td><asp:DropDownList ID="UserSet_9" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>头像 - 会员修改</td><td><asp:DropDownList ID="UserSet_10" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>头像 - 后台修改</td><td><asp:DropDownList ID="UserSet_11" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>真实姓名 - 注册</td><td><asp:DropDownList ID="UserSet_12" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>真实姓名 - 会员修改</td><td><asp:DropDownList ID="UserSet_13" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>真实姓名 - 后台修改</td><td><asp:DropDownList ID="UserSet_14" runat="server"><asp:ListItem Value="0">隐藏</asp:ListItem><asp:ListItem Value="1">选填</asp:ListItem><asp:ListItem Value="2">必填</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>开启邮箱认证</td><td><asp:RadioButtonList ID="UserSet_15" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>开启手机认证</td><td><asp:RadioButtonList ID="UserSet_16" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>开启实名认证</td><td><asp:RadioButtonList ID="UserSet_17" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>设置18</td><td><input name="UserSet_18" value="<%= VelroLor.Comm.YTGlobal.GetCache("userset")(18) %>" /></td></tr>
<tr><td>认证邮件内容(HTML)</td><td><asp:TextBox ID="AuthEmailHtml" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><td>手机验证短信内容</td><td><asp:TextBox ID="AuthMobileMessage" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
<tr><td>短信帐号</td><td><asp:TextBox ID="smsid" runat="server" /></td></tr>
<tr><td>短信密码</td><td><asp:TextBox ID="smspass" runat="server" /></td></tr>
<tr><th colspan="2">积分</th></tr>
<tr><td>积分名称</td><td><asp:TextBox ID="VirSet_0" runat="server" /></td></tr>
<tr><td>积分单位</td><td><asp:TextBox ID="VirSet_1" runat="server" /></td></tr>
<tr><td>充值1元得积分</td><td><asp:TextBox ID="VirSet_2" runat="server" /></td></tr>
<tr><td>注册赠送</td><td><asp:TextBox ID="VirSet_3" runat="server" /></td></tr>
<tr><td>会员发布信息扣除</td><td><asp:TextBox ID="VirSet_4" runat="server" /></td></tr>
<tr><td>标题颜色扣除</td><td><asp:TextBox ID="VirSet_5" runat="server" /></td></tr>
<tr><td>预览图扣除</td><td><asp:TextBox ID="VirSet_6" runat="server" /></td></tr>
<tr><td>多图扣除</td><td><asp:TextBox ID="VirSet_7" runat="server" /></td></tr>
<tr><td>绑定域名扣除(负数为关闭)</td><td><asp:TextBox ID="VirSet_8" runat="server" /></td></tr>
<tr><td>编辑器扣除</td><td><asp:TextBox ID="VirSet_9" runat="server" /></td></tr>
<tr><td>直接发布扣除</td><td><asp:TextBox ID="VirSet_10" runat="server" /></td></tr>
<tr><td>支付宝帐号</td><td><asp:TextBox ID="VirSet_11" runat="server" /></td></tr>
<tr><td>支付宝合作者ID</td><td><asp:TextBox ID="VirSet_12" runat="server" /></td></tr>
<tr><td>支付宝安全码</td><td><asp:TextBox ID="VirSet_13" runat="server" /></td></tr>
<tr><td>邮箱认证奖励</td><td><asp:TextBox ID="VirSet_14" runat="server" /></td></tr>
<tr><td>手机认证奖励</td><td><asp:TextBox ID="VirSet_15" runat="server" /></td></tr>
<tr><td>实名认证奖励</td><td><asp:TextBox ID="VirSet_16" runat="server" /></td></tr>
<tr><td>云网商户号</td><td><asp:TextBox ID="VirSet_17" runat="server" /></td></tr>
<tr><td>云网密钥</td><td><asp:TextBox ID="VirSet_18" runat="server" /></td></tr>
<tr><th colspan="2">商铺</th></tr>
<tr><td>开通商铺扣除积分</td><td><asp:TextBox ID="ComReg_0" runat="server" /></td></tr>
<tr><td>商铺直接开通(否为审核)</td><td><asp:RadioButtonList ID="ComReg_1" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow"><asp:ListItem Value="1">是</asp:ListItem><asp:ListItem Value="0">否</asp:ListItem></asp:RadioButtonList></td></tr>
</table>
<asp:Button ID="Button1" runat="server" Text="保存设置" />
</form>
</body>
</html>
