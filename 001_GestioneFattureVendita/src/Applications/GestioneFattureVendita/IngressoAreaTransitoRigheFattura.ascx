<%@ Control Language="C#" AutoEventWireup="false" Inherits="GestioneFattureVendita.IngressoAreaTransitoRigheFattura" %>
