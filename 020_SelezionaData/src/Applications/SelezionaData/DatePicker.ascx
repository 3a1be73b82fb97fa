<%@ Control Language="C#" AutoEventWireup="false" Inherits="SelezionaData.DatePicker" %>
