<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._Ajax_Category" %>
