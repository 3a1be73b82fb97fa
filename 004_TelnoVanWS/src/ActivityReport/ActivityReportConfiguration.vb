' Builds a project's report configuration in serializable form, pairing each of four codes
' (customer, operator, project argument, project type) with a readable description read over the
' given ODBC connection. A blank or whitespace code gets an empty description and no query.
Imports System.Data.Odbc
Imports System.Runtime.Serialization
Imports PWKernel

Namespace ActivityReport
  <DataContract()> _
  Public Class ActivityReportConfiguration
    <DataMember()> Public customer As GenericCodeValue(Of String)
    <DataMember()> Public [operator] As GenericCodeValue(Of String)
    <DataMember()> Public projectType As GenericCodeValue(Of String)
    <DataMember()> Public projectArgument As GenericCodeValue(Of String)

    Public Sub New(Conf As PWKernel.FunzioniRapportini.ConfRapportiniProject,
                   Utility As TelnoVan.TelnoVan,
                   DBData As OdbcConnection)

      ' Each lookup passes Utility.GetCodeValue the table, the code, the key column CODICE and the
      ' column or SQL expression to return. The operator's name is built in SQL by joining NOME
      ' and COGNOME.
      customer = New GenericCodeValue(Of String)(Conf.Cliente, If(String.IsNullOrWhiteSpace(Conf.Cliente), "", Utility.GetCodeValue(DBData, "an_enti", Conf.Cliente, "CODICE", "RAGIONE", True)))
      [operator] = New GenericCodeValue(Of String)(Conf.Operatore, If(String.IsNullOrWhiteSpace(Conf.Operatore), "", Utility.GetCodeValue(DBData, "an_hr_dipendenti", Conf.Operatore, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True)))
      projectArgument = New GenericCodeValue(Of String)(Conf.Argomento, If(String.IsNullOrWhiteSpace(Conf.Argomento), "", Utility.GetCodeValue(DBData, "an_ticket_argo", Conf.Argomento, "CODICE", "DESCRIZIONE", True)))
      projectType = New GenericCodeValue(Of String)(Conf.Tipologia, If(String.IsNullOrWhiteSpace(Conf.Tipologia), "", Utility.GetCodeValue(DBData, "an_ticket_tipologia", Conf.Tipologia, "CODICE", "DESCRIZIONE", True)))
    End Sub
  End Class
End Namespace
