<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_InfoEdit" ValidateRequest="false" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>编辑信息</title>
<script type="text/javascript" src="../js/jquery.js"></script>
<script type="text/javascript" src="../js/CreateSelect.js"></script>
<script type="text/javascript">var infodata = {}; <%=InfoDataStr%></script>
</head>
<body>
<p><a href="Admin_InfoList.aspx">信息管理</a> &gt; 编辑信息：<%=I_Title%> (<%=CategoryName%>)</p>
<%=Body%>
</body>
</html>
