' Reads the XML file of a supplier invoice that is linked to a notification record, and extracts
' three things from it: the CUP/CIG codes, the DatiRitenuta blocks and the DatiCassaPrevidenziale
' blocks. Each extractor finds the file path the same way. It uses the archive document entry
' through GeneraUrlFile when KDocXml is positive, and otherwise the path stored on the
' notification. It then checks that the file exists and passes Utility.isFileFree, and only then
' loads it into an XmlDocument. The overloads form a chain: KNotifica alone opens its own
' connection, a connection alone passes a Nothing transaction, KNotifica loads the notification,
' and the notification object does the parsing. Every method logs any exception with the current
' user and returns Nothing, or an empty string for GeneraUrlFile, so callers must test the result.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports PWKernel.FunzioniDocumentale
Imports System.IO
Imports System.Globalization

Partial Public Class FunzioniFattureFornitore

#Region "Recupero presenza dati XML"

    ''' <summary>
    ''' Searches fixed groups of elements in this order: DatiOrdineAcquisto, DatiContratto,
    ''' DatiConvenzione, DatiRicezione, DatiFattureCollegate, and finally AltriDatiGestionali. The
    ''' first group that yields a code ends the search, and later groups are never read. A file with
    ''' none of these codes still returns a DatiCigCupXML object with no codes set; Nothing means
    ''' that an error was logged.
    ''' </summary>
    Public Function RecuperaPresenzaDatiCigCupXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotifica As Integer) As FunzioniFattureFornitore.DatiCigCupXML
        Try
            ' This instance is used only to read the document properties behind KDocXml.
            Dim Fd As New FunzioniDocumentale(Login)
            ' One flag is shared by the first five group scans. Once it is set, every remaining
            ' group is skipped.
            Dim trovataCigCup As Boolean = False
            Dim ObjNotifica = RecuperaNotificaSuppl(DBData, DBDataTran, KNotifica)

            ' A Chiave of zero or less means the notification could not be loaded, and this is
            ' treated as a hard error.
            If ObjNotifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)
            End If

            Dim XmlFilePath As String = ""
            ' Path priority works as follows. When KDocXml is positive, the archived document
            ' wins. If its properties cannot be read (Codice <= 0), the stored XmlFilePath is
            ' used, and only a blank stored path is an error. When KDocXml is zero or less, the
            ' stored path is used if present; otherwise the path stays empty and is rejected
            ' below.
            If ObjNotifica.KDocXml > 0 Then
                Dim DocProp = Fd.ProprietaDocumento(DBData, DBDataTran, ObjNotifica.KDocXml)
                If DocProp.Codice <= 0 Then
                    If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                        XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                    Else
                        Throw New Exception("er_ProprietaDocumento_" & ObjNotifica.KDocXml)
                    End If
                Else
                    XmlFilePath = GeneraUrlFile(DBData, DBDataTran, DocProp)
                End If
            Else
                If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                    XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                End If
            End If

            ' For example, KDocXml = 0 with a stored path of "   " leaves XmlFilePath as "". The
            ' check throws er_XmlFilePath_, which is caught and logged, and the method returns
            ' Nothing. A path that names no existing file fails the same way.
            If (XmlFilePath & "").Trim = "" OrElse Not File.Exists((XmlFilePath & "").Trim) Then
                Throw New Exception("er_XmlFilePath_" & XmlFilePath)
            End If
            ' The file must also pass Utility.isFileFree before it is loaded. Otherwise
            ' er_FileNotFree_ is thrown and the caller gets Nothing.
            If Not Utility.isFileFree((XmlFilePath & "").Trim) Then
                Throw New Exception("er_FileNotFree_" & (XmlFilePath & "").Trim)
            End If

            Dim NewXmlFattura As New System.Xml.XmlDocument
            NewXmlFattura.Load((XmlFilePath & "").Trim)

            ' GetElementsByTagName matches elements by their qualified name at any depth, so a
            ' prefixed element name would not match this plain tag.
            Dim ListaDOA = NewXmlFattura.GetElementsByTagName("DatiOrdineAcquisto")
            Dim DatiCigCup As New FunzioniFattureFornitore.DatiCigCupXML
            For Each xDOA As System.Xml.XmlNode In ListaDOA
                If xDOA.HasChildNodes Then
                    ' A new object is created for each block that has children. The scan stops at
                    ' the first such block that holds a code, and that block's codes are returned.
                    DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                    For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                        ' Only the direct children of each block are examined, and the names are
                        ' compared exactly, including case. A CodiceCUP nested one level deeper is
                        ' not found.
                        Select Case (xDOAEl.Name & "").Trim
                            Case "CodiceCUP"
                                DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim
                                trovataCigCup = True
                            Case "CodiceCIG"
                                DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                trovataCigCup = True
                        End Select
                    Next
                    ' This leaves only the loop over blocks of the current group. The shared flag
                    ' then makes every later group scan skip itself.
                    If trovataCigCup Then
                        Exit For
                    End If
                End If
            Next
            If Not trovataCigCup Then
                ' Each fallback group repeats the same scan. The object is reset first, so what is
                ' returned always comes from the group that produced the code.
                ListaDOA = NewXmlFattura.GetElementsByTagName("DatiContratto")
                DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                For Each xDOA As System.Xml.XmlNode In ListaDOA
                    If xDOA.HasChildNodes Then
                        DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                        For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                            Select Case (xDOAEl.Name & "").Trim
                                Case "CodiceCUP"
                                    DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                                Case "CodiceCIG"
                                    DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                            End Select
                        Next
                        If trovataCigCup Then Exit For
                    End If
                Next
            End If
            If Not trovataCigCup Then
                ListaDOA = NewXmlFattura.GetElementsByTagName("DatiConvenzione")
                DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                For Each xDOA As System.Xml.XmlNode In ListaDOA
                    If xDOA.HasChildNodes Then
                        DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                        For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                            Select Case (xDOAEl.Name & "").Trim
                                Case "CodiceCUP"
                                    DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                                Case "CodiceCIG"
                                    DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                            End Select
                        Next
                        If trovataCigCup Then Exit For
                    End If
                Next
            End If
            If Not trovataCigCup Then
                ListaDOA = NewXmlFattura.GetElementsByTagName("DatiRicezione")
                DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                For Each xDOA As System.Xml.XmlNode In ListaDOA
                    If xDOA.HasChildNodes Then
                        DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                        For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                            Select Case (xDOAEl.Name & "").Trim
                                Case "CodiceCUP"
                                    DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                                Case "CodiceCIG"
                                    DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                            End Select
                        Next
                        If trovataCigCup Then Exit For
                    End If
                Next
            End If
            If Not trovataCigCup Then
                ListaDOA = NewXmlFattura.GetElementsByTagName("DatiFattureCollegate")
                DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                For Each xDOA As System.Xml.XmlNode In ListaDOA
                    If xDOA.HasChildNodes Then
                        DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                        For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                            Select Case (xDOAEl.Name & "").Trim
                                Case "CodiceCUP"
                                    DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                                Case "CodiceCIG"
                                    DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                    trovataCigCup = True
                            End Select
                        Next
                        If trovataCigCup Then Exit For
                    End If
                Next
            End If
            ' In AltriDatiGestionali, a TipoDato of "CIG" or "CUP" marks the block, and the
            ' RiferimentoTesto in that same block carries the value. Unlike the groups above, a
            ' CIG and a CUP from different blocks are combined. For example, block 1 with
            ' TipoDato=CIG and RiferimentoTesto=A, followed by block 2 with TipoDato=CUP and
            ' RiferimentoTesto=B, gives CodiceCig=A and CodiceCup=B.
            If Not trovataCigCup Then
                ListaDOA = NewXmlFattura.GetElementsByTagName("AltriDatiGestionali")
                DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                Dim TrovatiParam1 As Boolean = False
                Dim TrovatiParam2 As Boolean = False

                For Each xDOA As System.Xml.XmlNode In ListaDOA
                    If xDOA.HasChildNodes Then
                        ' The object is reset only until the first CIG or CUP marker is seen, and
                        ' after that it accumulates values. A second CIG block still overwrites
                        ' CodiceCig, because its RiferimentoTesto is assigned again.
                        If Not TrovatiParam1 AndAlso Not TrovatiParam2 Then
                            DatiCigCup = New FunzioniFattureFornitore.DatiCigCupXML
                        End If
                        ' These flags are local to one block, so a RiferimentoTesto is used only
                        ' if it follows the matching TipoDato among that block's children. A
                        ' RiferimentoTesto that comes before its TipoDato is ignored.
                        Dim BloccoCig As Boolean = False
                        Dim BloccoCup As Boolean = False

                        For Each xDOAEl As System.Xml.XmlNode In xDOA.ChildNodes
                            Select Case (xDOAEl.Name & "").Trim
                                Case "TipoDato"
                                    If (xDOAEl.InnerText & "").Trim = "CIG" Then
                                        TrovatiParam1 = True
                                        BloccoCig = True
                                    End If
                                    If (xDOAEl.InnerText & "").Trim = "CUP" Then
                                        TrovatiParam2 = True
                                        BloccoCup = True
                                    End If
                                Case "RiferimentoTesto"
                                    If BloccoCig Then
                                        DatiCigCup.CodiceCig = (xDOAEl.InnerText & "").Trim
                                    End If
                                    If BloccoCup Then
                                        DatiCigCup.CodiceCup = (xDOAEl.InnerText & "").Trim()
                                    End If
                            End Select
                        Next

                        ' The loop stops early only when both kinds have been seen. If the file
                        ' has only CIG blocks, every block is scanned, and the last CIG value
                        ' wins.
                        If TrovatiParam1 AndAlso TrovatiParam2 Then
                            Exit For
                        End If
                    End If
                Next
            End If

            ' The shared flag is not set in the AltriDatiGestionali pass, so the object is
            ' returned whether or not it holds any codes.
            Return DatiCigCup

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString, without a transaction. The Finally
    ''' block closes the connection when an exception occurs after Open, so no connection is left
    ''' open on either path.
    ''' </summary>
    Public Function RecuperaPresenzaDatiRitenutaDaXML(ByVal KNotifica As Integer) As List(Of FunzioniFattureFornitore.DatiRitenutaXML)
        Dim DBInner As New OdbcConnection
        Try
            DBInner.ConnectionString = Login.DBAziendaString
            DBInner.Open()
            ' Assigning to the function name sets the return value. The called overload already
            ' returns Nothing on its own errors, so a Nothing result passes through unchanged.
            RecuperaPresenzaDatiRitenutaDaXML = RecuperaPresenzaDatiRitenutaDaXML(DBInner, KNotifica)

            DBInner.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaDatiRitenutaDaXML = Nothing
        Finally
            If DBInner.State <> ConnectionState.Closed Then DBInner.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the lookup on the caller's open connection, passing Nothing as the transaction. The
    ''' caller keeps ownership of the connection, and it is not closed here.
    ''' </summary>
    Public Function RecuperaPresenzaDatiRitenutaDaXML(ByRef DBData As OdbcConnection, ByVal KNotifica As Integer) As List(Of FunzioniFattureFornitore.DatiRitenutaXML)
        Try
            RecuperaPresenzaDatiRitenutaDaXML = RecuperaPresenzaDatiRitenutaDaXML(DBData, Nothing, KNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaDatiRitenutaDaXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the notification record inside the caller's transaction, then hands the object to the
    ''' parsing overload. A missing record (Chiave &lt;= 0) is logged, and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaPresenzaDatiRitenutaDaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotifica As Integer) As List(Of FunzioniFattureFornitore.DatiRitenutaXML)
        Try
            Dim ObjNotifica = RecuperaNotificaSuppl(DBData, DBDataTran, KNotifica)

            If ObjNotifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)
            End If

            RecuperaPresenzaDatiRitenutaDaXML = RecuperaPresenzaDatiRitenutaDaXML(DBData, DBDataTran, ObjNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaDatiRitenutaDaXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one DatiRitenutaXML for each DatiRitenuta element that has children, in document
    ''' order. A block is added even when none of its children match the four known names. Any parse
    ''' failure discards the whole list, and the result becomes Nothing.
    ''' </summary>
    Public Function RecuperaPresenzaDatiRitenutaDaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjNotifica As FunzioniFattureFornitore.NotificaFattEleSuppl) As List(Of FunzioniFattureFornitore.DatiRitenutaXML)
        Try
            Dim Fd As New FunzioniDocumentale(Login)

            Dim XmlFilePath As String = ""
            If ObjNotifica.KDocXml > 0 Then
                Dim DocProp = Fd.ProprietaDocumento(DBData, DBDataTran, ObjNotifica.KDocXml)
                If DocProp.Codice <= 0 Then
                    If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                        XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                    Else
                        Throw New Exception("er_ProprietaDocumento_" & ObjNotifica.KDocXml)
                    End If
                Else
                    XmlFilePath = GeneraUrlFile(DBData, DBDataTran, DocProp)
                End If
            Else
                If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                    XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                End If
            End If

            If (XmlFilePath & "").Trim = "" OrElse Not File.Exists((XmlFilePath & "").Trim) Then
                Throw New Exception("er_XmlFilePath_" & XmlFilePath)
            End If

            If Not Utility.isFileFree((XmlFilePath & "").Trim) Then
                Throw New Exception("er_FileNotFree_" & (XmlFilePath & "").Trim)
            End If

            Dim NewXmlFattura As New System.Xml.XmlDocument
            NewXmlFattura.Load((XmlFilePath & "").Trim)
            Dim ListaDatiRitenuta = NewXmlFattura.GetElementsByTagName("DatiRitenuta")

            Dim Info As New ArrayList

            Dim ListaDatiRitenutaReturn As New List(Of FunzioniFattureFornitore.DatiRitenutaXML)

            Dim DatiRitenuta As New FunzioniFattureFornitore.DatiRitenutaXML
            For Each xDTR As System.Xml.XmlNode In ListaDatiRitenuta
                If xDTR.HasChildNodes Then
                    ' A fresh object is created for each block, so list entries never share an
                    ' instance or carry over values from an earlier block.
                    DatiRitenuta = New FunzioniFattureFornitore.DatiRitenutaXML

                    For Each xDTREl As System.Xml.XmlNode In xDTR.ChildNodes
                        Select Case (xDTREl.Name & "").Trim
                            Case "TipoRitenuta"
                                DatiRitenuta.TipoRitenuta = (xDTREl.InnerText & "").Trim
                            Case "ImportoRitenuta"
                                ' The XML uses a dot as the decimal separator, so it is parsed
                                ' with the invariant culture. One value that
                                ' cannot be parsed discards the whole list.
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiRitenuta.ImportoRitenuta) Then
                                    Throw New Exception("er_ImportoRitenuta")
                                End If
                            Case "AliquotaRitenuta"
                                ' NumberStyles.Number with the invariant culture accepts a leading
                                ' sign and a dot decimal. For example, "20.00" gives an
                                ' AliquotaRitenuta of 20.00 and "-5.5" gives -5.5, while "abc"
                                ' throws er_AliquotaRitenuta.
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiRitenuta.AliquotaRitenuta) Then
                                    Throw New Exception("er_AliquotaRitenuta")
                                End If
                            Case "CausalePagamento"
                                DatiRitenuta.CausalePagamento = (xDTREl.InnerText & "").Trim
                        End Select
                    Next

                    ListaDatiRitenutaReturn.Add(DatiRitenuta)
                End If

            Next
            ' An invoice with no DatiRitenuta element returns an empty list rather than Nothing.
            ' This lets callers tell "none present" apart from a failed read.
            Return ListaDatiRitenutaReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaDatiRitenutaDaXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' This entry point mirrors the DatiRitenuta chain. It opens and always closes its own
    ''' connection from Login.DBAziendaString, and returns Nothing if anything fails.
    ''' </summary>
    Public Function RecuperaPresenzaValoreCassaDaXML(ByVal KNotifica As Integer) As ArrayList
        Dim DBInner As New OdbcConnection
        Try
            DBInner.ConnectionString = Login.DBAziendaString
            DBInner.Open()
            RecuperaPresenzaValoreCassaDaXML = RecuperaPresenzaValoreCassaDaXML(DBInner, KNotifica)

            DBInner.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaValoreCassaDaXML = Nothing
        Finally
            If DBInner.State <> ConnectionState.Closed Then DBInner.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction, and leaves the connection open for the
    ''' caller.
    ''' </summary>
    Public Function RecuperaPresenzaValoreCassaDaXML(ByRef DBData As OdbcConnection, ByVal KNotifica As Integer) As ArrayList
        Try
            RecuperaPresenzaValoreCassaDaXML = RecuperaPresenzaValoreCassaDaXML(DBData, Nothing, KNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaValoreCassaDaXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the notification inside the caller's transaction. A Chiave of zero or less is logged,
    ''' and the method returns Nothing.
    ''' </summary>
    Public Function RecuperaPresenzaValoreCassaDaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KNotifica As Integer) As ArrayList
        Try
            Dim ObjNotifica = RecuperaNotificaSuppl(DBData, DBDataTran, KNotifica)

            If ObjNotifica.Chiave <= 0 Then
                Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)
            End If

            RecuperaPresenzaValoreCassaDaXML = RecuperaPresenzaValoreCassaDaXML(DBData, DBDataTran, ObjNotifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaValoreCassaDaXML = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses every DatiCassaPrevidenziale element that has children into a ValoreCassaXML and
    ''' returns them in an untyped ArrayList. Callers must cast each item back to ValoreCassaXML.
    ''' </summary>
    Public Function RecuperaPresenzaValoreCassaDaXML(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjNotifica As FunzioniFattureFornitore.NotificaFattEleSuppl) As ArrayList
        Try
            Dim Fd As New FunzioniDocumentale(Login)

            Dim XmlFilePath As String = ""
            If ObjNotifica.KDocXml > 0 Then
                Dim DocProp = Fd.ProprietaDocumento(DBData, DBDataTran, ObjNotifica.KDocXml)
                If DocProp.Codice <= 0 Then
                    If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                        XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                    Else
                        Throw New Exception("er_ProprietaDocumento_" & ObjNotifica.KDocXml)
                    End If
                Else
                    XmlFilePath = GeneraUrlFile(DBData, DBDataTran, DocProp)
                End If
            Else
                If (ObjNotifica.XmlFilePath & "").Trim <> "" Then
                    XmlFilePath = (ObjNotifica.XmlFilePath & "").Trim
                End If
            End If

            If (XmlFilePath & "").Trim = "" OrElse Not File.Exists((XmlFilePath & "").Trim) Then
                Throw New Exception("er_XmlFilePath_" & XmlFilePath)
            End If

            If Not Utility.isFileFree((XmlFilePath & "").Trim) Then
                Throw New Exception("er_FileNotFree_" & (XmlFilePath & "").Trim)
            End If

            Dim NewXmlFattura As New System.Xml.XmlDocument
            NewXmlFattura.Load((XmlFilePath & "").Trim)
            Dim ListaDatiCassa = NewXmlFattura.GetElementsByTagName("DatiCassaPrevidenziale")

            Dim Info As New ArrayList

            Dim DatiCassa As New FunzioniFattureFornitore.ValoreCassaXML
            For Each xDTC As System.Xml.XmlNode In ListaDatiCassa
                If xDTC.HasChildNodes Then
                    ' A new instance is created for each block, so values from one block never
                    ' leak into the next one added to Info.
                    DatiCassa = New FunzioniFattureFornitore.ValoreCassaXML
                    For Each xDTREl As System.Xml.XmlNode In xDTC.ChildNodes
                        Select Case (xDTREl.Name & "").Trim
                            Case "TipoCassa"
                                DatiCassa.TipoCassa = (xDTREl.InnerText & "").Trim
                            Case "AlCassa"
                                ' This uses the same invariant-culture parsing as the withholding
                                ' amounts. Any value that cannot be parsed aborts the whole list,
                                ' and the result is Nothing.
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiCassa.AlCassa) Then
                                    Throw New Exception("er_AlCassa")
                                End If
                            Case "ImportoContributoCassa"
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiCassa.ImportoContributoCassa) Then
                                    Throw New Exception("er_ImportoContributoCassa")
                                End If
                            Case "ImponibileCassa"
                                ' For example, an ImponibileCassa of "1000.00" parses to 1000.00
                                ' under the invariant culture, and an empty element throws
                                ' er_ImponibileCassa.
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiCassa.ImponibileCassa) Then
                                    Throw New Exception("er_ImponibileCassa")
                                End If
                            Case "AliquotaIVA"
                                If Not Decimal.TryParse((xDTREl.InnerText & "").Trim, NumberStyles.Number, CultureInfo.InvariantCulture, DatiCassa.AliquotaIVA) Then
                                    Throw New Exception("er_AliquotaIVA")
                                End If
                            Case "Ritenuta"
                                ' The flag is True only when the trimmed text is "SI" in any
                                ' letter case, so "si" and "Si" both count. Any other text, such
                                ' as "NO", sets it to False.
                                DatiCassa.Ritenuta = ((xDTREl.InnerText & "").Trim.ToUpper = "SI")
                            Case "Natura"
                                DatiCassa.Natura = (xDTREl.InnerText & "").Trim
                            Case "RiferimentoAmministrazione"
                                DatiCassa.RiferimentoAmministrazione = (xDTREl.InnerText & "").Trim
                        End Select
                    Next
                    ' Blocks with a blank TipoCassa are dropped, unlike DatiRitenuta blocks, which
                    ' are always added.
                    If (DatiCassa.TipoCassa & "").Trim <> "" Then
                        Info.Add(DatiCassa)
                    End If
                End If

            Next
            ' With no DatiCassaPrevidenziale elements, an empty ArrayList is returned; Nothing is
            ' returned only after a logged error.
            Return Info
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaPresenzaValoreCassaDaXML = Nothing
        End Try
    End Function

#End Region

#Region "Notifiche e documenti propri FE"

    ''' <summary>
    ''' This overload runs without a transaction by passing Nothing. On error it returns an empty
    ''' string instead of Nothing. The XML readers above call the three-argument form directly,
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function GeneraUrlFile(ByRef DBData As OdbcConnection, ByRef Doc As DocumentProperty) As String
        Try
            Return GeneraUrlFile(DBData, Nothing, Doc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

End Class
