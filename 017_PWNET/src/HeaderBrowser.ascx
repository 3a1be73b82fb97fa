<%@ Control Language="C#" AutoEventWireup="false" Inherits="PWNET.HeaderBrowser" %>
