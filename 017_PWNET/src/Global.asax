<%@ Application Language="C#" Inherits="PWNET.Global_asax" %>
