<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.EmbedLogin" %>
