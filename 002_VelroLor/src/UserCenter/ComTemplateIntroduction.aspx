<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._ComTemplateIntroduction" %>
<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head><meta http-equiv="Content-Type" content="text/html; charset=gb2312" /><title>模板介绍</title></head>
<body>
<%= Str %>
</body>
</html>
