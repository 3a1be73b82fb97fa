' Persists saved search conditions in st_confricerche and unit-cost rows in st_costunit and
' st_costunit_app through ODBC, and maps row-type enum values to short letter codes. Overloads
' without a connection build one from Login.DBAziendaString, hand it to the overload with the same
' name that takes an open connection, and close it in Finally. The unit-cost methods run inside a
' connection and transaction owned by the caller. The Check methods report whether a row exists
' for a year, warehouse, product and unit, so a caller can choose between inserting and modifying.
' Every method catches its own exceptions, logs them through Utility.LogRecord with Login.Utente,
' and returns False or Nothing instead of throwing. Rows are scoped to the current company through
' Login.Azienda.
Option Strict Off
Imports System.Data.Odbc
Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Inserts one st_confricerche row holding a single field/value pair of a search, using a
    ''' connection the caller has already opened. DATA is written as 0 and NOMERICERCA as empty;
    ''' ModificaDataNomeRicerca fills both later for every row of the same search. Returns True only
    ''' when exactly one row is inserted.
    ''' </summary>
    Public Function SalvaInTabellaDatiParametri(ByRef DBdata As OdbcConnection, _
                                                ByVal Applicazione As String, _
                                                ByVal Sessione As String, _
                                                ByVal Ricerca As String, _
                                                ByVal Campo As String, _
                                                ByVal Valore As String, _
                                                ByVal ModRigaParametri As ModalitaRigaParametri) As Boolean
        Try
            '' Salva su tabella esterna i Valori relativi alle Principali Condizioni di Ricerca
            Dim cmdText As String = "INSERT INTO st_confricerche(STATO,DITTA,INUSE,USERINUSE,PRGINUSE,SESSIONE,RICERCA,PROGRAMMA,CAMPO,VALORE,MODALITA,UTENTE,DATA,NOMERICERCA) VALUES("
            cmdText += "'',?,0,'','',?,?,?,?,?,'"
            ' MODALITA is written into the statement as a fixed literal rather than as a
            ' parameter. An enum value with no matching Case appends nothing, so the row gets an
            ' empty MODALITA, the same as Nessuna.
            Select Case ModRigaParametri
                Case ModalitaRigaParametri.Nessuna
                    cmdText += ""
                Case ModalitaRigaParametri.Daa
                    cmdText += "daa"
                Case ModalitaRigaParametri.Simile
                    cmdText += "like"
                Case ModalitaRigaParametri.Multi
                    cmdText += "multi"
                Case ModalitaRigaParametri.Escludi
                    cmdText += "escludi"
                Case ModalitaRigaParametri.Uguale
                    cmdText += "uguale"
                Case ModalitaRigaParametri.Aggiungi
                    cmdText += "aggiungi"
            End Select
            ''UTENTE
            cmdText += "',?,0,'')"
            Dim Cmd As New OdbcCommand(cmdText, DBdata)
            ' ODBC binds parameters by position, not by name, so they must be added in the order
            ' the "?" marks appear in the statement. Appending "" turns a Nothing argument into an
            ' empty string.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("SESSIONE", Sessione & "")
            Cmd.Parameters.AddWithValue("RICERCA", Ricerca & "")
            Cmd.Parameters.AddWithValue("PROGRAMMA", Applicazione & "")
            Cmd.Parameters.AddWithValue("CAMPO", Campo & "")
            Cmd.Parameters.AddWithValue("VALORE", Valore & "")
            Cmd.Parameters.AddWithValue("UTENTE", Login.Utente & "")
            ' Any affected-row count other than 1 is raised as an exception, so it reaches the
            ' Catch and the method returns False.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_SalvaInTabellaDatiParametri")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database, delegates to the overload that takes a
    ''' connection, and always closes the connection in Finally. A failure to open is logged and
    ''' returns False.
    ''' </summary>
    Public Function ModificaDataNomeRicerca(ByVal Applicazione As String, _
                                            ByVal Sessione As String, _
                                            ByVal Ricerca As String, _
                                            ByVal NomeRicerca As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            ''Apre la connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return ModificaDataNomeRicerca(DBdata, Applicazione, Sessione, Ricerca, NomeRicerca)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ''Chiude la connessione al DB
            If DBdata.State = ConnectionState.Open Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Stamps the search name and today's date on every st_confricerche row of one session, search,
    ''' company and program, so all the field rows of a saved search change together.
    ''' </summary>
    Public Function ModificaDataNomeRicerca(ByRef DBdata As OdbcConnection, _
                                            ByVal Applicazione As String, _
                                            ByVal Sessione As String, _
                                            ByVal Ricerca As String, _
                                            ByVal NomeRicerca As String) As Boolean
        Try
            ''Salva su Tabella il NOME della Ricerca con la DATA di Oggi
            Dim cmdText As String = "UPDATE st_confricerche "
            cmdText += " SET NOMERICERCA=?,"
            ' The date goes into the statement as an unquoted eight-digit yyyyMMdd number, not as
            ' a parameter. The remaining placeholders are NOMERICERCA, SESSIONE, RICERCA, DITTA
            ' and PROGRAMMA, in that order.
            cmdText += " DATA=" & Now.Date.ToString("yyyyMMdd")
            cmdText += " WHERE SESSIONE=? AND RICERCA=?"
            cmdText += " AND DITTA=? AND PROGRAMMA=?"
            Dim cmd As New OdbcCommand(cmdText, DBdata)
            cmd.Parameters.AddWithValue("NOMERICERCA", NomeRicerca & "")
            cmd.Parameters.AddWithValue("SESSIONE", Sessione & "")
            cmd.Parameters.AddWithValue("RICERCA", Ricerca & "")
            cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("PROGRAMMA", Applicazione & "")
            ' Succeeds when at least one row is updated. When no condition rows exist for the
            ' search, zero rows change and the method returns False.
            If Not cmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaDataNomeRicerca")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina le Condizioni di una Ricerca Salvata (Imposta NomeRicerca a vuoto)
    ''' </summary>
    Public Function EliminaRicerca(ByVal Applicazione As String, _
                                   ByVal Sessione As String, _
                                   ByVal Ricerca As String, _
                                   ByVal NomeRicerca As String) As Boolean
        Try
            ' Clears the saved name by passing an empty name through the overload that opens its
            ' own connection. The condition rows stay in the table and their DATA is set to today.
            Return ModificaDataNomeRicerca(Applicazione, Sessione, Ricerca, "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives a name to the conditions already stored for a search and dates them today, going
    ''' through the overload that opens its own connection.
    ''' </summary>
    Public Function SalvaRicerca(ByVal Applicazione As String, _
                                 ByVal Sessione As String, _
                                 ByVal Ricerca As String, _
                                 ByVal NomeRicerca As String) As Boolean
        '' Salva su Tabella esterna il Nome della Ricerca
        Try
            ' The inner method logs its own errors and returns False, so this Catch only sees
            ' exceptions raised outside that call.
            Return ModificaDataNomeRicerca(Applicazione, Sessione, Ricerca, NomeRicerca)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates the delete to the overload that takes a connection, and
    ''' closes the connection in Finally whenever its state is not Closed.
    ''' </summary>
    Public Function EliminaRigheTabella(ByVal Applicazione As String, _
                                        ByVal Sessione As String, _
                                        ByVal Ricerca As String, _
                                        ByVal StringaWhere As String) As Boolean

        Dim DBdata As New OdbcConnection
        Try
            ''Apre la connessione al DB
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return EliminaRigheTabella(DBdata, Applicazione, Sessione, Ricerca, StringaWhere)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ''Chiude la connessione al DB
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the st_confricerche rows of one program, session and search, narrowed further by
    ''' StringaWhere. The three "?" marks are bound in the order PROGRAMMA, SESSIONE, RICERCA.
    ''' </summary>
    Public Function EliminaRigheTabella(ByRef DBdata As OdbcConnection, _
                                        ByVal Applicazione As String, _
                                        ByVal Sessione As String, _
                                        ByVal Ricerca As String, _
                                        ByVal StringaWhere As String) As Boolean
        Try
            ''Elimina Condizioni di ricerca
            Dim cmdText As String = "DELETE FROM st_confricerche "
            cmdText += " WHERE PROGRAMMA=? AND SESSIONE=? AND RICERCA=? "
            ' StringaWhere is appended as raw SQL after the parameterized conditions. It must be
            ' empty or begin with a connector such as " AND ...", or the statement will not parse.
            cmdText += StringaWhere

            Dim cmd As New OdbcCommand(cmdText, DBdata)
            cmd.Parameters.AddWithValue("PROGRAMMA", Applicazione & "")
            cmd.Parameters.AddWithValue("SESSIONE", Sessione & "")
            cmd.Parameters.AddWithValue("RICERCA", Ricerca & "")

            ' Deleting zero rows still counts as success; only a negative count is turned into an
            ' error.
            If cmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_EliminaRigheTabella")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns a TipoRigaFatturato value into its one- or two-letter code, for example CostiFatturato
    ''' becomes "CF". With no As clause and Option Strict Off, the result is typed Object. A value
    ''' without a Case throws, is logged, and the method returns Nothing, so the initial "" is never
    ''' returned.
    ''' </summary>
    Public Function recLetteraEnum(ByVal TipoRigaStat As TipoRigaFatturato)
        Try
            Dim Ris As String = ""
            Select Case TipoRigaStat
                Case FunzioniStatistiche.TipoRigaFatturato.OrdiniAperti
                    Ris = "O"
                Case FunzioniStatistiche.TipoRigaFatturato.Bollettato
                    Ris = "B"
                Case FunzioniStatistiche.TipoRigaFatturato.Fatturato
                    Ris = "F"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioOrdiniAperti
                    Ris = "Y"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioBollettato
                    Ris = "X"
                Case FunzioniStatistiche.TipoRigaFatturato.OrdiniAcquisiti
                    Ris = "A"
                Case FunzioniStatistiche.TipoRigaFatturato.OrdAcquisitiXDataCons
                    Ris = "I"
                Case FunzioniStatistiche.TipoRigaFatturato.CostiOrdAperti
                    Ris = "CO"
                Case FunzioniStatistiche.TipoRigaFatturato.CostiBollettato
                    Ris = "CB"
                Case FunzioniStatistiche.TipoRigaFatturato.CostiFatturato
                    Ris = "CF"
                Case FunzioniStatistiche.TipoRigaFatturato.rettProvvigFatturato
                    Ris = "Z"
                Case FunzioniStatistiche.TipoRigaFatturato.rettProvvigSosFatt
                    Ris = "Q"
                Case FunzioniStatistiche.TipoRigaFatturato.FatturataDtFatt
                    Ris = "E"
                Case FunzioniStatistiche.TipoRigaFatturato.FatturatoLordo
                    Ris = "G"
                Case FunzioniStatistiche.TipoRigaFatturato.OrdiniAperti_Previsionali
                    Ris = "P"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioOrdiniAperti_Previsionali
                    Ris = "K"
                Case FunzioniStatistiche.TipoRigaFatturato.BudgetVendite
                    Ris = "BV"
                Case FunzioniStatistiche.TipoRigaFatturato.OrdiniAperti_Allestiti
                    Ris = "OA"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioOrdiniAperti_Allestiti
                    Ris = "YA"
                Case FunzioniStatistiche.TipoRigaFatturato.OrdiniAperti_NonAllestiti
                    Ris = "ON"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioOrdiniAperti_NonAllestiti
                    Ris = "YN"
                Case FunzioniStatistiche.TipoRigaFatturato.BollettatoForzatoFatturato
                    Ris = "BF"
                Case FunzioniStatistiche.TipoRigaFatturato.OmaggioBollettatoForzatoFatturato
                    Ris = "OB"
                Case FunzioniStatistiche.TipoRigaFatturato.MovimentiMagaVendite
                    Ris = "MV"
                Case FunzioniStatistiche.TipoRigaFatturato.DocumentiNoMovMaga
                    Ris = "NV"
                Case FunzioniStatistiche.TipoRigaFatturato.Resi
                    Ris = "R"
                Case Else
                    Throw New Exception("er_ENUM_TIPORIGA")
            End Select
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a TipoRigaApprovvigionamenti value into a two-letter code. Acquisti* members map to
    ''' codes starting with "A" and Terzisti* members to codes starting with "T". An unmapped value
    ''' is logged and returns Nothing.
    ''' </summary>
    Public Function recLetteraEnumTipoRigaApprovvigionamenti(ByVal TipoRigaApprovv As TipoRigaApprovvigionamenti)
        Try
            Dim Ris As String = ""
            Select Case TipoRigaApprovv
                Case TipoRigaApprovvigionamenti.AcquistiOrdAperti
                    Ris = "AO"
                Case TipoRigaApprovvigionamenti.AcquistiQRicevuta
                    Ris = "AR"
                Case TipoRigaApprovvigionamenti.AcquistiQRicevutaFatt
                    Ris = "AF"
                Case TipoRigaApprovvigionamenti.TerzistiOrdAperti
                    Ris = "TO"
                Case TipoRigaApprovvigionamenti.TerzistiQRicevuta
                    Ris = "TR"
                Case TipoRigaApprovvigionamenti.TerzistiQRicevutaFatt
                    Ris = "TF"
                Case TipoRigaApprovvigionamenti.Trasporti
                    Ris = "SH"
                Case TipoRigaApprovvigionamenti.AcquistiQRicTot
                    Ris = "AT"
                Case TipoRigaApprovvigionamenti.TerzistiQRicTot
                    Ris = "TT"
                Case TipoRigaApprovvigionamenti.AcquistatoTot
                    Ris = "AA"
                Case TipoRigaApprovvigionamenti.AcquistiQRicTotDataMov
                    Ris = "AC"
                Case TipoRigaApprovvigionamenti.TerzistiQRicTotDataMov
                    Ris = "TC"
                Case TipoRigaApprovvigionamenti.AcquistiOrdAperti_DataImmissione
                    Ris = "AI"
                Case TipoRigaApprovvigionamenti.AcquistiQRicevutaDataMov
                    Ris = "AM"
                Case TipoRigaApprovvigionamenti.TerzistiQRicevutaDataMov
                    Ris = "TM"
                Case TipoRigaApprovvigionamenti.MovimentiMagaAcquisti
                    Ris = "MA"
                Case Else
                    Throw New Exception("er_ENUM_TIPORIGA")
            End Select
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region "Costi Unitari"

    ''' <summary>
    ''' Counts active st_costunit rows, meaning those with a null or empty STATO, for one year,
    ''' warehouse, product and unit. It runs on the caller's connection and transaction. Returns
    ''' True when at least one row matches. An error is logged and also returns False, the same
    ''' result as finding no row.
    ''' </summary>
    Public Function CheckEsistRigaStatCostiUnitari(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal UM As String) As Boolean
        Try
            ' The DITTA test also matches rows with no company set, so rows without a company are
            ' counted alongside the current company's rows.
            Dim CmdText As String = "SELECT COUNT(*) FROM st_costunit WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            CmdText += " AND ANNO=" & Anno
            ' PRODOTTO and MAGAZZINO are embedded as quoted literals after Utility.ValidateString,
            ' while DITTA and UM are bound to the two "?" marks in that order.
            CmdText += " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Esatto) & "'"
            CmdText += " AND MAGAZZINO='" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Esatto) & "'"
            CmdText += " AND UM=?"
            Dim Cmd As New OdbcCommand(CmdText, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("UM", UM & "")
            ' ExecuteScalar returns an Object, and Option Strict Off lets it convert implicitly to
            ' Integer.
            Dim Conteggio As Integer = Cmd.ExecuteScalar

            If Conteggio > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unpacks a RigaStatCostiUnit into the field-by-field insert below. A False result is raised
    ''' as an exception and logged here, in addition to the log entry the inner method already
    ''' wrote, and the method then returns False.
    ''' </summary>
    Public Function InserisciRigaStatisticheCostiUnitari(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objRiga As RigaStatCostiUnit) As Boolean
        Try
            If Not InserisciRigaStatisticheCostiUnitari_Dati(DBdata, DBdataTran, objRiga.Anno, objRiga.Magazzino, objRiga.Prodotto, objRiga.UM, objRiga.Valore01, objRiga.Valore02, objRiga.Valore03, objRiga.Valore04, objRiga.Valore05, objRiga.Valore06, objRiga.Valore07, objRiga.Valore08, objRiga.Valore09, objRiga.Valore10, objRiga.Valore11, objRiga.Valore12, objRiga.TipoVal01, objRiga.TipoVal02, objRiga.TipoVal03, objRiga.TipoVal04, objRiga.TipoVal05, objRiga.TipoVal06, objRiga.TipoVal07, objRiga.TipoVal08, objRiga.TipoVal09, objRiga.TipoVal10, objRiga.TipoVal11, objRiga.TipoVal12) Then
                Throw New Exception("er_InsertobjRiga")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one st_costunit row within the caller's transaction. The row gets INUSE 0, empty
    ''' bookkeeping columns and an empty STATO. The year, keys and twelve values are written into
    ''' the SQL text; the company and the twelve TIPOVAL columns are bound as parameters. Returns
    ''' True only when exactly one row is inserted.
    ''' </summary>
    Public Function InserisciRigaStatisticheCostiUnitari_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal UM As String, ByVal Valore01 As Decimal, ByVal Valore02 As Decimal, ByVal Valore03 As Decimal, ByVal Valore04 As Decimal, ByVal Valore05 As Decimal, ByVal Valore06 As Decimal, ByVal Valore07 As Decimal, ByVal Valore08 As Decimal, ByVal Valore09 As Decimal, ByVal Valore10 As Decimal, ByVal Valore11 As Decimal, ByVal Valore12 As Decimal, ByVal TipoVal01 As String, ByVal TipoVal02 As String, ByVal TipoVal03 As String, ByVal TipoVal04 As String, ByVal TipoVal05 As String, ByVal TipoVal06 As String, ByVal TipoVal07 As String, ByVal TipoVal08 As String, ByVal TipoVal09 As String, ByVal TipoVal10 As String, ByVal TipoVal11 As String, ByVal TipoVal12 As String) As Boolean
        Try
            Dim CmdText As String = "INSERT INTO st_costunit (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            CmdText += "ANNO,MAGAZZINO,PRODOTTO,UM,"
            CmdText += "VALORE01,VALORE02,VALORE03,VALORE04,VALORE05,VALORE06,VALORE07,VALORE08,VALORE09,VALORE10,VALORE11,VALORE12,"
            CmdText += "TIPOVAL01,TIPOVAL02,TIPOVAL03,TIPOVAL04,TIPOVAL05,TIPOVAL06,TIPOVAL07,TIPOVAL08,TIPOVAL09,TIPOVAL10,TIPOVAL11,TIPOVAL12)"
            ' This first "?" is DITTA, so DITTA must be the first parameter added, followed by
            ' TIPOVAL01 to TIPOVAL12.
            CmdText += " VALUES (0,'','','','',?,'',"

            ' The integer year is inlined directly. Warehouse, product and unit are inlined as
            ' quoted literals after Utility.ValidateString.
            CmdText += Anno & ","
            CmdText += "'" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Esatto) & "',"
            CmdText += "'" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Esatto) & "',"
            CmdText += "'" & Utility.ValidateString(UM & "", TelnoVan.TelnoVan.MatchType.Esatto) & "',"

            ' Each value is rounded to 6 decimals and converted with the current culture.
            ' Replacing a comma with a dot gives an SQL decimal literal: 12.3456789 rounds to
            ' 12.345679, which a comma-decimal culture prints as "12,345679" and this turns into
            ' "12.345679".
            CmdText += Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            CmdText += Math.Round(Valore12, 6).ToString.Replace(",", ".") & ","

            ' Twelve placeholders, one each for TIPOVAL01 to TIPOVAL12, filled by the parameters
            ' added after DITTA.
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?,"
            CmdText += "?)"

            Dim Cmd As New OdbcCommand(CmdText, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("TIPOVAL01", TipoVal01 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL02", TipoVal02 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL03", TipoVal03 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL04", TipoVal04 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL05", TipoVal05 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL06", TipoVal06 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL07", TipoVal07 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL08", TipoVal08 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL09", TipoVal09 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL10", TipoVal10 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL11", TipoVal11 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL12", TipoVal12 & "")
            ' Any affected-row count other than 1 becomes an error, so the method returns False
            ' and the caller can roll back its transaction.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_insert_dt_statistichecostiunitari")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Aggiorna valori di costi unitari per valore
    ''' </summary>
    Public Function ModificaRigaStatisticheCostiUnitari(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objRiga As RigaStatCostiUnit) As Boolean
        ' Unpacks a RigaStatCostiUnit into the field-by-field update in the same order as the
        ' insert wrapper.
        Try
            ''' st_costunit - Scrittura Parametri
            If Not ModificaRigaStatisticheCostiUnitari_Dati(DBdata, DBdataTran, objRiga.Anno, objRiga.Magazzino, objRiga.Prodotto, objRiga.UM, objRiga.Valore01, objRiga.Valore02, objRiga.Valore03, objRiga.Valore04, objRiga.Valore05, objRiga.Valore06, objRiga.Valore07, objRiga.Valore08, objRiga.Valore09, objRiga.Valore10, objRiga.Valore11, objRiga.Valore12, objRiga.TipoVal01, objRiga.TipoVal02, objRiga.TipoVal03, objRiga.TipoVal04, objRiga.TipoVal05, objRiga.TipoVal06, objRiga.TipoVal07, objRiga.TipoVal08, objRiga.TipoVal09, objRiga.TipoVal10, objRiga.TipoVal11, objRiga.TipoVal12) Then
                ' The inner update has already logged its own error; this exception adds a second
                ' log entry, then the Catch returns False.
                Throw New Exception("er_InsertobjRiga")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the twelve values and TIPOVAL codes of one st_costunit row and sets PWDATA to the
    ''' database's current timestamp. Unlike the Check method, it does not filter on STATO.
    ''' Warehouse, product and unit are bound as parameters here, while the insert embeds them in
    ''' the SQL text.
    ''' </summary>
    Public Function ModificaRigaStatisticheCostiUnitari_Dati(ByRef DBdata As OdbcConnection, _
                                                   ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal Anno As Integer, _
                                                   ByVal Magazzino As String, _
                                                   ByVal Prodotto As String, _
                                                   ByVal UM As String, _
                                                   ByVal Valore01 As Decimal, _
                                                   ByVal Valore02 As Decimal, _
                                                   ByVal Valore03 As Decimal, _
                                                   ByVal Valore04 As Decimal, _
                                                   ByVal Valore05 As Decimal, _
                                                   ByVal Valore06 As Decimal, _
                                                   ByVal Valore07 As Decimal, _
                                                   ByVal Valore08 As Decimal, _
                                                   ByVal Valore09 As Decimal, _
                                                   ByVal Valore10 As Decimal, _
                                                   ByVal Valore11 As Decimal, _
                                                   ByVal Valore12 As Decimal, _
                                                   ByVal TipoVal01 As String, _
                                                   ByVal TipoVal02 As String, _
                                                   ByVal TipoVal03 As String, _
                                                   ByVal TipoVal04 As String, _
                                                   ByVal TipoVal05 As String, _
                                                   ByVal TipoVal06 As String, _
                                                   ByVal TipoVal07 As String, _
                                                   ByVal TipoVal08 As String, _
                                                   ByVal TipoVal09 As String, _
                                                   ByVal TipoVal10 As String, _
                                                   ByVal TipoVal11 As String, _
                                                   ByVal TipoVal12 As String) As Boolean
        Try
            ''' Scrittura Parametri
            Dim CmdText As String = "UPDATE st_costunit SET PWDATA=CURRENT_TIMESTAMP,"
            ' Uses the same 6-decimal rounding and comma-to-dot conversion as the insert, so both
            ' statements store the same numeric text.
            CmdText += " VALORE01=" & Math.Round(Valore01, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE02=" & Math.Round(Valore02, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE03=" & Math.Round(Valore03, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE04=" & Math.Round(Valore04, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE05=" & Math.Round(Valore05, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE06=" & Math.Round(Valore06, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE07=" & Math.Round(Valore07, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE08=" & Math.Round(Valore08, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE09=" & Math.Round(Valore09, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE10=" & Math.Round(Valore10, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE11=" & Math.Round(Valore11, 6).ToString.Replace(",", ".") & ","
            CmdText += " VALORE12=" & Math.Round(Valore12, 6).ToString.Replace(",", ".") & ","

            CmdText += " TIPOVAL01=?,"
            CmdText += " TIPOVAL02=?,"
            CmdText += " TIPOVAL03=?,"
            CmdText += " TIPOVAL04=?,"
            CmdText += " TIPOVAL05=?,"
            CmdText += " TIPOVAL06=?,"
            CmdText += " TIPOVAL07=?,"
            CmdText += " TIPOVAL08=?,"
            CmdText += " TIPOVAL09=?,"
            CmdText += " TIPOVAL10=?,"
            CmdText += " TIPOVAL11=?,"
            CmdText += " TIPOVAL12=?"

            ' A row with no company also matches. If a company-less row and a row for the current
            ' company share the same key, two rows are updated, the count check below fails, and
            ' the method returns False.
            CmdText += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The year is inlined as a literal and takes no parameter, so the next "?" after DITTA
            ' is MAGAZZINO.
            CmdText += " AND ANNO=" & Anno
            CmdText += " AND MAGAZZINO=?"
            CmdText += " AND PRODOTTO=?"
            CmdText += " AND UM=?"

            Dim Cmd As New OdbcCommand(CmdText, DBdata, DBdataTran)
            ' Parameters follow the "?" order in the statement: the twelve TIPOVAL values from the
            ' SET list, then DITTA, MAGAZZINO, PRODOTTO and UM from the WHERE clause.
            Cmd.Parameters.AddWithValue("TIPOVAL01", TipoVal01 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL02", TipoVal02 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL03", TipoVal03 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL04", TipoVal04 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL05", TipoVal05 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL06", TipoVal06 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL07", TipoVal07 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL08", TipoVal08 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL09", TipoVal09 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL10", TipoVal10 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL11", TipoVal11 & "")
            Cmd.Parameters.AddWithValue("TIPOVAL12", TipoVal12 & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            Cmd.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            Cmd.Parameters.AddWithValue("UM", UM & "")
            ' Exactly one updated row is required. No matching row, or more than one, returns
            ' False.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_update_dt_statistichecostiunitari")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Costi Unitari - Aggiornate"

    ''' <summary>
    ''' Same existence check as CheckEsistRigaStatCostiUnitari, run against st_costunit_app with the
    ''' same company, STATO, year, product, warehouse and unit conditions.
    ''' </summary>
    Public Function CheckEsistRigaStatCostiUnitariApp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Magazzino As String, ByVal Prodotto As String, ByVal UM As String) As Boolean
        Try
            Dim CmdText As String = "SELECT COUNT(*) FROM st_costunit_app WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            CmdText += " AND ANNO=" & Anno
            CmdText += " AND PRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.Esatto) & "'"
            CmdText += " AND MAGAZZINO='" & Utility.ValidateString(Magazzino & "", TelnoVan.TelnoVan.MatchType.Esatto) & "'"
            CmdText += " AND UM=?"
            Dim Cmd As New OdbcCommand(CmdText, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("UM", UM & "")

            ' Under Option Strict Off, the Object returned by ExecuteScalar is compared with 0 at
            ' run time without an explicit conversion.
            If Cmd.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hands the fields of a RigaStatCostiUnit, in the same order as the st_costunit wrapper, to
    ''' InserisciRigaStatisticheCostiUnitariApp_Dati. A False result is raised, logged, and returned
    ''' as False.
    ''' </summary>
    Public Function InserisciRigaStatisticheCostiUnitariApp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objRiga As RigaStatCostiUnit) As Boolean
        Try
            If Not InserisciRigaStatisticheCostiUnitariApp_Dati(DBdata, DBdataTran, objRiga.Anno, objRiga.Magazzino, objRiga.Prodotto, objRiga.UM, objRiga.Valore01, objRiga.Valore02, objRiga.Valore03, objRiga.Valore04, objRiga.Valore05, objRiga.Valore06, objRiga.Valore07, objRiga.Valore08, objRiga.Valore09, objRiga.Valore10, objRiga.Valore11, objRiga.Valore12, objRiga.TipoVal01, objRiga.TipoVal02, objRiga.TipoVal03, objRiga.TipoVal04, objRiga.TipoVal05, objRiga.TipoVal06, objRiga.TipoVal07, objRiga.TipoVal08, objRiga.TipoVal09, objRiga.TipoVal10, objRiga.TipoVal11, objRiga.TipoVal12) Then
                Throw New Exception("er_InsertobjRiga")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region
End Class
