<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Admin_TemplateEdit" %>
