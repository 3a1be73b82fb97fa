<%@ Page Language="C#" AutoEventWireup="false" Inherits="PWNET.Chiusura" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>PWNET</title></head>
<body>
<form id="FormChiusura" runat="server"><div id="ContainerChiusura" runat="server"></div></form>
</body>
</html>
