<%@ Page Language="C#" AutoEventWireup="false" Inherits="PWNET.ExecuteAjax" %>
<form id="AjaxForm" runat="server"></form>
