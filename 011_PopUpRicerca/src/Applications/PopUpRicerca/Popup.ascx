<%@ Control Language="C#" AutoEventWireup="false" Inherits="PopUpRicerca.PopupGenerico" %>
