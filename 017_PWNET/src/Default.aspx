<%@ Page Language="C#" AutoEventWireup="false" Inherits="PWNET.PWNET" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>PWNET</title></head>
<body>
<form id="FormDefault" runat="server"><div id="ContainerDefault" runat="server"></div></form>
</body>
</html>
