<%@ Page Language="C#" AutoEventWireup="false" Inherits="PWNET.FileViewer" %>
<form id="form1" runat="server"></form>
