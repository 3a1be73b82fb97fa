<%@ Page Language="C#" AutoEventWireup="false" Inherits="FileUpload.FileUploadEngine" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>FileUpload</title></head>
<body>
<form id="FileUploadForm" runat="server"></form>
</body>
</html>
