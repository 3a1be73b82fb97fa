<%@ Control Language="C#" AutoEventWireup="false" Inherits="GestioneOrdiniProduzione.Melrotro_ProgProd" %>
