' Imports the rows of a supplier delivery-note text file into a staging table, and runs the
' confirmation of those rows inside a database transaction. The save method first archives the
' uploaded temp file as a document. It then parses the file in one of two layouts, chosen by the
' import type, and stages each article line through InserisciRigaImportTXT on the caller's
' connection and transaction. The confirm method opens two connections, starts a transaction on
' the first and hands both to an overload. It commits only when that overload returns True. Both
' methods log exceptions and report failure as False.
Imports System.Text
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports System.Web
Imports System.Collections
Partial Public Class FunzioniDDTFornitore

    ''' <summary>
    ''' Returns False if archiving gives ID 0 or any staged insert gives an ID of zero or less. Rows
    ''' already inserted stay in the caller's transaction, so the caller decides whether to roll
    ''' them back.
    ''' </summary>
    Public Function ImportRigheTXT_SalvaTabella(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                            ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                            ByVal NumeroDDT As String, _
                                                            ByVal Fornitore As String, _
                                                            ByVal OriginalPath As String, _
                                                            ByVal TempFile As String, _
                                                            ByVal Tipo As TipoImportTXT) As Boolean
        Try
            ' Only the currency separator is set here. Decimal.Parse with a provider reads the
            ' number decimal separator, which stays ".", and that matches the comma-to-dot replace
            ' used below.
            Dim myCultureInfo As New System.Globalization.NumberFormatInfo()
            myCultureInfo.CurrencyDecimalSeparator = ","

            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniControlloQualita As New FunzioniControlloQualita(Login)
            ' The extension keeps its dot, so "C:\in\ddt.txt" gives ".txt". A path with no dot after
            ' the last backslash gives an empty extension.
            Dim Estensione As String = If(OriginalPath.LastIndexOf(".") > OriginalPath.LastIndexOf("\"), OriginalPath.Substring(OriginalPath.LastIndexOf("."), OriginalPath.Length - OriginalPath.LastIndexOf(".")), "")
            ' The archive name is a timestamp to the second plus the original extension, so two
            ' imports within the same second get the same name.
            Dim NomeFile As String = Utility.CreatePath(TypePath.PWTemp, "FILETXT", "", "", 0, "") & "TxtDDTFor_" & Date.Now.ToString("yyyyMMddHHmmss") & Estensione.ToString
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim IDDocumento As Integer = FunzioniDocumentale.SalvaFile(NomeFile, TempFile, 0, "Importazione Righe DDT Fornitore", "IMDF", "", "", "", Login.Utente, 0, Estensione.Replace(".", ""), CInt(Date.Now.ToString("yyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If IDDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' In this layout only lines that begin with a comma are article lines. Any other line
            ' is skipped.
            If Tipo = TipoImportTXT.NoOrdine Then
                Using strReader As New FileIO.TextFieldParser(TempFile, Encoding.GetEncoding("iso-8859-1"))
                strReader.SetDelimiters(New String() {","})
                strReader.HasFieldsEnclosedInQuotes = True

                Dim RigaLetta As String

                While Not strReader.EndOfData
                    RigaLetta = strReader.ReadLine & ""
                    RigaLetta = RigaLetta.Trim

                    If RigaLetta.StartsWith(",") Then
                        ' This uses a plain Split rather than the parser's fields, so a quoted
                        ' value that holds a comma changes the field count. For example
                        ' ",A1,Vite,10,,," gives seven fields: empty, code A1, description Vite,
                        ' quantity 10.
                        Dim ArDati() As String = RigaLetta.Split(",")

                        If ArDati.Count <> 7 Then Continue While

                        ' Description and quantity are required, but an empty article code is
                        ' allowed through.
                        If ArDati(2).ToString.Trim = "" OrElse ArDati(3).ToString.Trim = "" Then Continue While

                        Dim CodiceArt As String = ArDati(1).ToString.Trim
                        Dim Descrizione As String = ArDati(2).ToString.Trim
                        ' "10,5" becomes "10.5" and parses as 10.5. Text that cannot be parsed
                        ' throws, and the whole method returns False.
                        Dim Quantita As Decimal = Decimal.Parse(ArDati(3).ToString.Replace(",", "."), myCultureInfo)
                        Dim IDRigaImportTXT As Integer = InserisciRigaImportTXT(DBdata, DBdataTran, NumeroDDT, Fornitore, CodiceArt, Descrizione, Quantita, Login.Utente, Tipo, "", "")

                        If IDRigaImportTXT <= 0 Then Throw New Exception("er_InserisciRigaImportTXT")


                    End If

                End While

                strReader.Close()
                End Using
            ElseIf Tipo = TipoImportTXT.RicezioneTerzista OrElse Tipo = TipoImportTXT.RicezioneFornitore Then

                ' This layout has a header section up to the first line containing "CONTO
                ' LAVORAZIONE". After it, every non-empty line is data.
                Using strReader As New System.IO.StreamReader(TempFile, System.Text.Encoding.GetEncoding("iso-8859-1"))

                ' Once set to True, filafiltrata stays True for the rest of the file.
                Dim filafiltrata As Boolean = False
                Dim priRiga As Boolean = True
                Dim ArConti As New ArrayList
                Dim NumDDT As String = ""
                Dim DataDDT As String = ""
                Dim OrdineDDT As String = ""

                While strReader.Peek() <> -1

                    Dim RigaLetta As String = strReader.ReadLine & ""
                    RigaLetta = RigaLetta.Trim

                    If priRiga = True Then
                        If RigaLetta.Split("/").Count > 2 Then
                            ' The first line is split on "/" and its first three parts are joined
                            ' in reverse order, so "a/b/c" gives "cba".
                            DataDDT = RigaLetta.Trim.Split("/")(2) & RigaLetta.Trim.Split("/")(1) & RigaLetta.Trim.Split("/")(0)
                        End If
                    End If

                    If filafiltrata = True AndAlso RigaLetta <> "" Then

                        ' An order-reference line produces no row. It sets OrdineDDT, which is
                        ' attached to every data row that follows until the next reference line.
                        If RigaLetta.Split(",").Length > 1 AndAlso RigaLetta.Split(",")(1).ToString.ToLower.IndexOf("rif. ordine") > -1 Then
                            'progressivo della riga prosegue nella linea dopo
                            'imp non scartarla
                            Dim RigaNumDDT As String = RigaLetta.Split(",")(1).ToString.Replace("Rif. Ordine n°", "").Trim
                            RigaNumDDT = RigaNumDDT.Replace("Rif. Ordine n", "").Trim
                            ' If "DEL" is missing, IndexOf returns -1 and Substring throws, so the
                            ' import fails.
                            RigaNumDDT = RigaNumDDT.Substring(0, RigaNumDDT.IndexOf("DEL")).Trim
                            ' Drops the first character of the order number.
                            OrdineDDT = RigaNumDDT.Remove(0, 1) 'TOLGO LO 0 INIZIALE
                            OrdineDDT = OrdineDDT.Trim
                        Else
                            ' The article code is the first field with every "L-" removed.
                            Dim Codice As String = RigaLetta.Split(",")(0).ToString.Replace("L-", "")
                            Dim Lotto As String = ""

                            If RigaLetta.Split(",")(1).ToString.ToLower.IndexOf("lotti") > -1 Then
                                ' Takes the lowercased text after "lotti", up to the next space.
                                Dim Lotti As String = RigaLetta.Split(",")(1).ToString.ToLower.Substring(RigaLetta.Split(",")(1).ToString.ToLower.IndexOf("lotti")).Replace("lotti", "").Trim
                                If Lotti.IndexOf(" ") > -1 Then
                                    Lotti = Lotti.Substring(0, Lotti.IndexOf(" "))
                                End If

                                Dim ProgressivoLotto As Integer = 0

                                ' Splits the lot string into six-character groups separated by
                                ' commas. "abcdefghijkl" gives "abcdef,ghijkl" and "abcdefg" gives
                                ' "abcdef,g".
                                For Each c As String In Lotti
                                    ProgressivoLotto += 1
                                    Lotto &= c
                                    If ProgressivoLotto = 6 Then
                                        Lotto &= ","
                                        ProgressivoLotto = 0
                                    End If
                                Next
                                ' A trailing comma appears only when the length is a multiple of
                                ' six.
                                If Lotto.EndsWith(",") Then Lotto = Lotto.Substring(0, Lotto.Length - 1)
                            Else
                                Lotto = ""
                            End If

                            ' The quantity is the fourth field, so a data line with fewer than
                            ' four fields throws. An empty field counts as 0, and CDec reads the
                            ' value with the current culture.
                            Dim Quantita As String = RigaLetta.Split(",")(3)
                            If Quantita = "" Then Quantita = CStr(0)

                            Dim IDRigaImportTXT As Integer = InserisciRigaImportTXT(DBdata, DBdataTran, NumeroDDT, Fornitore, Codice, "", CDec(Quantita), Login.Utente, Tipo, OrdineDDT, Lotto)

                            If IDRigaImportTXT <= 0 Then Throw New Exception("er_InserisciRigaImportTXT_" & Codice)
                        End If
                    Else
                        ' The marker line itself is not staged. Data starts on the next line.
                        If RigaLetta.IndexOf("CONTO LAVORAZIONE") > -1 Then

                            filafiltrata = True
                        End If
                        If RigaLetta.IndexOf("DDT") > -1 Then

                            ' The note number is the text before "(" with "DDT " removed, keeping
                            ' the first two underscore-separated parts. "DDT A_12_X (..." gives
                            ' "A_12". A line without "(" or without "_" throws.
                            NumDDT = RigaLetta.Substring(0, RigaLetta.IndexOf("("))
                            NumDDT = NumDDT.Replace("DDT ", "")
                            NumDDT = NumDDT.Split("_")(0) & "_" & NumDDT.Split("_")(1)
                        End If
                    End If

                    ' Clearing this after the first pass limits the date parsing to the first line
                    ' only.
                    priRiga = False
                End While

                strReader.Close()
                End Using

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the connection-based overload so that all of its writes commit or roll back together.
    ''' </summary>
    Public Function ImportRigheTXT_Conferma(ByVal NumeroDDT As String, _
                                          ByVal DataDDT As Integer, _
                                          ByVal Fornitore As String, _
                                          ByVal Causale As String, _
                                          ByVal Tipo As TipoImportTXT, _
                                          ByVal InsAutoInfoLottoDaNumDDT As Boolean) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        ' The second connection runs outside the transaction and is passed as the overload's first
        ' argument.
        Dim DBdata2 As New System.Data.Odbc.OdbcConnection


        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()

            ' Turning a False result into an exception sends control to the rollback.
            If ImportRigheTXT_Conferma(DBdata2, DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, Causale, Tipo, InsAutoInfoLottoDaNumDDT) = False Then Throw New Exception("er_ImportRigheTXT_Conferma")

            DBdataTran.Commit()
            DBdata.Close()
            DBdata2.Close()

            Return True

        Catch ex As Exception
            ' The transaction is Nothing if opening the connection or beginning the transaction
            ' failed, so there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Closes any connection that is still open, for example after a rollback, whatever the
            ' outcome.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdata2.State <> ConnectionState.Closed Then
                DBdata2.Close()
            End If

        End Try

    End Function

End Class
