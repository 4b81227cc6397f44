<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._notify_url" %>
