<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._Company_NewsList" %>
