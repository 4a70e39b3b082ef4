<%@ Page Language="C#" AutoEventWireup="false" Inherits="IP_IPAjaxRequest" %>
