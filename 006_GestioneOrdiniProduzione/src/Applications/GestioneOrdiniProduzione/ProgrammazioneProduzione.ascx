<%@ Control Language="C#" AutoEventWireup="false" Inherits="GestioneOrdiniProduzione.ProgrammazioneProduzione" %>
