<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._ADMIN_INDEX" %>
