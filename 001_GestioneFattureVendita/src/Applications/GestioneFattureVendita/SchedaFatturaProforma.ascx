<%@ Control Language="C#" AutoEventWireup="false" Inherits="GestioneFattureVendita.SchedaFatturaProforma" %>
