<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor.Upload" %>
