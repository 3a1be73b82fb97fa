<%@ Page Language="C#" AutoEventWireup="false" Inherits="PWNET.PWNETHomePage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>PWNET</title></head>
<body>
<form id="FormHomePage" runat="server"><div id="ContainerHome" runat="server"></div></form>
</body>
</html>
