<%@ Control Language="C#" AutoEventWireup="false" Inherits="GestioneEtichette.OperazioniEtichette" %>
