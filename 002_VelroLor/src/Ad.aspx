<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._Ad" %>
