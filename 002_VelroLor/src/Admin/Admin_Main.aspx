<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_Main" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>管理首页</title></head>
<body>
<h3>欢迎使用后台管理系统</h3>
<p>请从左侧菜单选择要管理的项目。</p>
</body>
</html>
