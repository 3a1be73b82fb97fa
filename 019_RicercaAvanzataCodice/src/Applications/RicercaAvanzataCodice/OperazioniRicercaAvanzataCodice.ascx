<%@ Control Language="C#" AutoEventWireup="false" Inherits="RicercaAvanzataCodice.OperazioniRicercaAvanzataCodice" %>
