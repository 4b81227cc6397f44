<%@ Page Language="vb" AutoEventWireup="false" Inherits="VelroLor._UserCenter_UserRegAgreement" %>
