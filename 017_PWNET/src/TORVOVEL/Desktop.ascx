<%@ Control Language="C#" AutoEventWireup="false" Inherits="TORVOVEL.Desktop" %>
