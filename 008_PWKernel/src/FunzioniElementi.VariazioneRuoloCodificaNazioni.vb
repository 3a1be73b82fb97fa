' Handles an element's change of role, looks up per-nation aliases for an element, and reads or
' inserts an element's HR data. Most operations come as three overloads: one opens its own
' connection from Login.DBAziendaString, one takes a connection without a transaction, and one
' takes a connection plus an optional transaction and does the work. Queries see rows whose DITTA
' is null, blank or equal to Login.Azienda, so blank-company rows are shared by every company.
' Errors are logged with Login.Utente and turned into a False or Nothing return instead of being
' rethrown.
Imports System.Data.Odbc
Imports PWKernel.FunzioniPulizieGenerali
Imports PWKernel.FunzioniPrimaNota
Imports PWKernel.FunzioniBanche
Imports PWKernel.FunzioniCespiti
Imports PWKernel.FunzioniBanconote
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniStatoStampa
Imports PWKernel.FunzioniRitenute
Imports PWKernel.FunzioniRegoleSegnPies
Imports PWKernel.FunzioniCausali
Imports PWKernel.FunzioniModalitaPagamento
Imports PWKernel.FunzioniRegimiIvates
Imports PWKernel.FunzioniPegasoErp
Imports PWKernel.FunzioniRateiScadenziari

Partial Public Class FunzioniElementi
#Region "Gestione Variazioni Elementi"
    ''' <summary>
    ''' Runs four steps in order: optionally updates the shipping clients, loads both elements,
    ''' updates or inserts the financial parameters of CodiceOri, and writes a history record. It
    ''' opens no transaction of its own, so any write made before a failure stays in the caller's
    ''' DBdataTran, and the caller must roll back when the result is False.
    ''' </summary>
    Public Function VariazioneRuolo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoVariazione As String, ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal CodiceOri As String, ByVal CodiceNew As String, ByVal ClieFattNewPerSped As String, ByVal ListaClieSpedDaAgg As String, ByVal ListaCampiDaModificare As String) As Boolean
        Try
            ''---AGGIORNAMENTO CLIENTI SPEDIZIONE
            If TipoVariazione.Split("-")(0) = "CF" Then
                ' An empty list means there are no shipping clients to move, so the update call is
                ' skipped rather than treated as an error.
                If ListaClieSpedDaAgg <> "" Then
                    If ModificaClientiSpedizioneDaClienteFatturazione(DBdata, DBdataTran, Data, DataCompetenza, ClieFattNewPerSped, ListaClieSpedDaAgg, ListaCampiDaModificare) = False Then
                        ' The message carries the codes involved, and the Catch below logs it, so
                        ' a failure shows up only as a False result.
                        Throw New Exception("er_ModificaClientiSpedizioneDaClienteFatturazione_" & ClieFattNewPerSped & "_" & ListaClieSpedDaAgg)
                    End If
                End If
            End If
            ''---INSERIMENTO NUOVO ROLE CON RELATIVI PARAMETRI FINANZIARI READONLY NEI CODICE ESISTENTE
            Dim ObjOri As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceOri, ModalitaRecuperoindirizzi.NonRecuperare)
            ' An empty Codice is how the lookup signals that no element was found. Stopping here
            ' keeps the parameter and history writes from running against a missing element.
            If ObjOri.Codice = "" Then
                Throw New Exception("er_PRelevaAnagraficaElementi_" & CodiceOri)
            End If
            Dim ParamFinOri As ParametriFinanziari = ObjOri.AttributiFinanziari
            Dim ObjNew As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceNew, ModalitaRecuperoindirizzi.NonRecuperare)
            If ObjNew.Codice = "" Then
                Throw New Exception("er_PRelevaAnagraficaElementi_" & CodiceNew)
            End If
            ' Checked for every variation type, even those that take the billing client from
            ' ClieFattNewPerSped instead.
            If ObjNew.ClienteFatturazione = "" Then
                Throw New Exception("er_ObjNew.ClienteFatturazione_" & CodiceNew)
            End If
            Dim ParamFinNew As ParametriFinanziari = ObjNew.AttributiFinanziari
            Dim ProprClieFattNew As String = ""
            ' Picks the billing client recorded as the new one. For example, "CF-CF" takes
            ' ClieFattNewPerSped, while "CS-CF" takes ObjNew.ClienteFatturazione. Any other value
            ' leaves it as "", and that "" is written into the history.
            Select Case TipoVariazione
                Case "CF-CF", "CF"
                    ProprClieFattNew = ClieFattNewPerSped
                Case "CF-CS", "CS-CS", "CS-CF"
                    ProprClieFattNew = ObjNew.ClienteFatturazione
            End Select

            ' A positive Codice means the original element already has a financial-parameter row,
            ' so that row is updated; otherwise a new row is inserted for it.
            If ParamFinOri.Codice > 0 Then
                ' Each block is rebuilt from a value and its matching Ori-prefixed field on the
                ' original parameters, and is passed back unchanged.
                Dim BlkMovVenOri As New BloccoMovimento(ParamFinOri.BlkOffVen, ParamFinOri.OriBlkOffVen)
                Dim BlkOrdVenOri As New BloccoMovimento(ParamFinOri.BlkOrdVen, ParamFinOri.OriBlkOrdVen)
                Dim BlkAllVenOri As New BloccoMovimento(ParamFinOri.BlkAllVen, ParamFinOri.OriBlkAllVen)
                Dim BlkDDTVenOri As New BloccoMovimento(ParamFinOri.BlkDDTVen, ParamFinOri.OriBlkDDTVen)
                Dim BlkFatVenOri As New BloccoMovimento(ParamFinOri.BlkFatVen, ParamFinOri.OriBlkFatVen)
                Dim BlkFatProOri As New BloccoMovimento(ParamFinOri.BlkFatPro, ParamFinOri.OriBlkFatPro)
                Dim BlkNotCreOri As New BloccoMovimento(ParamFinOri.BlkNotCre, ParamFinOri.OriBlkNotCre)
                Dim BlkOrdTerOri As New BloccoMovimento(ParamFinOri.BlkOrdTer, ParamFinOri.OriBlkOrdTer)
                Dim BlkOrdAcqOri As New BloccoMovimento(ParamFinOri.BlkOrdAcq, ParamFinOri.OriBlkOrdAcq)
                Dim BlkDDTTraOri As New BloccoMovimento(ParamFinOri.BlkDDTTra, ParamFinOri.OriBlkDDTTra)
                Dim BlkCnsParRowOri As New BloccoMovimento(ParamFinOri.BlkCnsParRow, ParamFinOri.OriBlkCnsParRow)
                Dim BlkCnsParOrdOri As New BloccoMovimento(ParamFinOri.BlkCnsParOrd, ParamFinOri.OriBlkCnsParOrd)
                Dim BlkDDTinFatOri As New BloccoMovimento(ParamFinOri.BlkDDTinFat, ParamFinOri.OriBlkDDTinFat)
                Dim BlkOrdinDDTOri As New BloccoMovimento(ParamFinOri.BlkOrdinDDT, ParamFinOri.OriBlkOrdinDDT)
                ' Arguments are positional and must follow the callee's signature exactly.
                ' Payment, shipping, pricing, commission, block, electronic-invoice and
                ' summary-account values come from the original element. The run from
                ' ContrattoFornitura to NonConsiderareScontoIncondizionato comes from the new
                ' element, and CodiceNew sits in the middle of that run.
                If ModificaParametroFinanziario(DBdata, DBdataTran, ParamFinOri.Codice, ParamFinOri.ModalitaPagamento, ParamFinOri.ModalitaCalcDataScad, ParamFinOri.ModalitaSpedizione, ParamFinOri.ModalitaConsegna, ParamFinOri.Vettore, ParamFinOri.DaysAntSped, ParamFinOri.IBAN, ParamFinOri.Banca, ParamFinOri.AssoggettamentoFiscale, ParamFinOri.ScontiIncodizionatiSuRighe, ParamFinOri.ListinoVendita, ParamFinOri.ListinoAcquisto, ParamFinOri.ListinoContoLavoro, ParamFinOri.ProvvigioneCapozona, ParamFinOri.RimuoviProvvCapozona, ParamFinOri.ProvvigioneAgente, ParamFinOri.RimuoviProvvAgente, ParamFinOri.ProvvigioneNegozio, ParamFinOri.RimuoviProvvNegozio, ParamFinOri.AliasRagioneSocialeContabilita, ParamFinOri.Etichette, ParamFinOri.ContoStandard, ParamFinOri.NonSolvente, _
                BlkMovVenOri, BlkOrdVenOri, BlkAllVenOri, BlkDDTVenOri, BlkFatVenOri, BlkFatProOri, BlkNotCreOri, BlkOrdTerOri, BlkOrdAcqOri, BlkDDTTraOri, BlkCnsParRowOri, BlkCnsParOrdOri, BlkDDTinFatOri, BlkOrdinDDTOri, ParamFinOri.ValMinOrd, ParamFinOri.ValMaxOrd, ParamFinOri.NotaBlk, ParamFinOri.NotaImp, ParamFinOri.Note, ParamFinOri.BancaAppPag, ParamFinOri.FattCentr, ParamFinOri.Assicurazione, ParamFinOri.ValFranchigia, ParamFinOri.CodFornCorr, _
                Data, ParamFinOri.TipoLiquidazioneProvv, ParamFinOri.Cig, ParamFinOri.Cup, ParamFinOri.MeseDaSost1Pag, ParamFinOri.GgDaSost1Pag, ParamFinOri.MeseSost1Pag, ParamFinOri.GgSost1Pag, ParamFinOri.MeseDaSost2Pag, ParamFinOri.GgDaSost2Pag, ParamFinOri.MeseSost2Pag, ParamFinOri.GgSost2Pag, ParamFinOri.MeseDaSost3Pag, ParamFinOri.GgDaSost3Pag, ParamFinOri.MeseSost3Pag, ParamFinOri.GgSost3Pag, ParamFinOri.ContoContropartita, ParamFinOri.SoggCONAI, ParamFinOri.FattSingolaXClieSped, ParamFinOri.PercentualeAnticipoLiquidProvv, ParamFinOri.GiorniAnticipoLiquidProvv, _
                ParamFinOri.PaPr, ParamFinOri.CodDestFatEl, ParamFinOri.PecDestFatEl, ParamFinNew.ContrattoFornitura, ParamFinNew.BicSwift, ParamFinNew.DataContratto, ParamFinNew.CodiceAmm, ParamFinNew.CodRitenuta, ParamFinNew.CentroDiCosto, ParamFinNew.CadenzaLiquid, ParamFinNew.EntitaLiquid, ParamFinNew.VCostoStd, ParamFinNew.RegimeFiscale, ParamFinNew.NumeroREA, ParamFinNew.UfficioREA, ParamFinNew.SocioUnico, ParamFinNew.Liquidazione, ParamFinNew.CapitaleSociale, ParamFinNew.TipoSocieta, ParamFinNew.CausaleAcqDef, ParamFinNew.CausaleVenDef, ParamFinNew.Dogana, ParamFinNew.ModRilevRitenuta, CodiceNew, ParamFinNew.MagaImpegno, ParamFinNew.CodCassa, ParamFinNew.CodEnasarco, ParamFinNew.TipoRigaDefAcq, ParamFinNew.ProdottoDefAcq, ParamFinNew.NonConsiderareScontoIncondizionato, ParamFinOri.ContoRiepilogoA1, ParamFinOri.ContoRiepilogoA2, ParamFinOri.ContoRiepilogoA3, ParamFinOri.DettagliRitiro, ParamFinOri.AspettoBeni1, ParamFinOri.AspettoBeni2, ParamFinOri.Priorita, ParamFinOri.NotaBlkAuto, False) = False Then
                    ' Reached only when the update reports False, and it aborts the change before
                    ' any history is written.
                    Throw New Exception("er_ModificaParametroFinanziario_" & ObjOri.Codice)
                End If
            Else
                ' The same empty block instance is passed for all fourteen block arguments of the
                ' insert.
                Dim blkNulla As New BloccoMovimento(Nothing, Nothing)
                ' Inserts a default row for the original element's type and code, carrying
                ' CodiceNew and the change date. A result of zero or less counts as failure.
                If InserisciParametroFinanziario(DBdata, DBdataTran, ObjOri.Tipo, ObjOri.Codice, "", ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", "", "", "", "", 0, False, 0, False, 0, False, "", "", "", False, _
                blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, blkNulla, _
                0, 0, "", "", "", "", FattCentralizzata.NonCentralizzata, "", 0, "", Data, TipoLiquidazioniProvv.Pagato, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", CadenzaLiquidProvv.Nessuno, EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, CodiceNew, "", "", "", TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nessuna, "", False, "", "", "", "", "", "", Priorita.NonImpostata, "", True) <= 0 Then
                    Throw New Exception("er_InserisciParametroFinanziario_" & ObjOri.Codice)
                End If
            End If

            ' Records the old code against CodiceNew, which is passed twice, and the old billing
            ' client against ProprClieFattNew, also passed twice, with both dates. A result of
            ' zero or less counts as failure.
            If InserisciStoricoCliente(DBdata, DBdataTran, Data, DataCompetenza, CodiceOri, CodiceNew, CodiceNew, ObjOri.ClienteFatturazione, ProprClieFattNew, ProprClieFattNew) <= 0 Then
                Throw New Exception("er_InserisciStoricoCliente_" & CodiceOri & "_" & CodiceNew)
            End If

            ' Reached only after every step has succeeded.
            Return True
        Catch ex As Exception
            ' Any failing step, including the ones thrown above, ends here. The method never lets
            ' an exception out.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#Region "Hashtable Codifiche Nazioni per Elementi"
    ''' <summary>
    ''' Opens a connection for this one lookup and delegates to the transactional overload with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaHashCodificaNazioniElemento(ByVal CodiceElemento As String) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The delegate already returns Nothing on its own errors, so a Nothing here can come
            ' from either level.
            RecuperaHashCodificaNazioniElemento = RecuperaHashCodificaNazioniElemento(DBdata, Nothing, CodiceElemento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaHashCodificaNazioniElemento = Nothing
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaHashCodificaNazioniElemento(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String) As Hashtable
        Try
            RecuperaHashCodificaNazioniElemento = RecuperaHashCodificaNazioniElemento(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaHashCodificaNazioniElemento = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a table from nation to alias for one element, limited to shared rows and rows of the
    ''' current company that have a blank or null STATO.
    ''' </summary>
    Public Function RecuperaHashCodificaNazioniElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As Hashtable
        Try
            Dim HashRel As New Hashtable
            Dim Condizione As String = "SELECT * FROM an_enti_convnaz WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Condizione &= " AND CODICEELEMENTO=? ORDER BY NAZIONE"
            Dim Comando As OdbcCommand = Nothing
            ' Without a transaction the command is bound only to the connection. With one, it must
            ' be attached, or the command would not run inside the caller's transaction.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            ' ODBC binds the ? markers by position and ignores these names, so the two values must
            ' be added in the same order as the markers in the query. Appending "" turns a Nothing
            ' argument into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@CODICEELEMENTO", CodiceElemento & "")
            Using Reader As OdbcDataReader = Comando.ExecuteReader()
                While Reader.Read
                    ' A nation that matches more than one row, for example once with a blank
                    ' DITTA and once with the current company, keeps the current-company alias.
                    If Not HashRel.ContainsKey(Reader.Item("NAZIONE")) OrElse Reader.Item("DITTA").ToString <> "" Then
                        ' A null DITTA gives "" through ToString, so it is treated like a blank
                        ' DITTA. Keys and values are the raw column objects from the reader.
                        HashRel(Reader.Item("NAZIONE")) = Reader.Item("ALIAS")
                    End If
                End While
            End Using
            ' An element with no matching rows yields an empty table, while an error yields
            ' Nothing, so callers can tell the two apart.
            RecuperaHashCodificaNazioniElemento = HashRel
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaHashCodificaNazioniElemento = Nothing
        End Try
    End Function
#End Region
#Region "Codificha Nazioni per Elementi"
    ''' <summary>
    ''' Opens its own connection for a single alias lookup and closes it in Finally even when the
    ''' lookup fails.
    ''' </summary>
    Public Function RecuperaCodificaNazioneElemento(ByVal CodiceElemento As String, ByVal Nazione As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaCodificaNazioneElemento = RecuperaCodificaNazioneElemento(DBdata, Nothing, CodiceElemento, Nazione)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCodificaNazioneElemento = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaCodificaNazioneElemento(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String, ByVal Nazione As String) As String
        Try
            RecuperaCodificaNazioneElemento = RecuperaCodificaNazioneElemento(DBdata, Nothing, CodiceElemento, Nazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCodificaNazioneElemento = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the alias of one element for one nation, using the same company and STATO filter as
    ''' the table lookup.
    ''' </summary>
    Public Function RecuperaCodificaNazioneElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Nazione As String) As String
        Try
            ' Unlike the table lookup, there is no preference for the company row. When both a
            ' blank-company row and a company row match, the row returned is whichever one the
            ' database yields first.
            Dim Condizione As String = "SELECT ALIAS FROM an_enti_convnaz WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Condizione &= " AND CODICEELEMENTO=?"
            Condizione &= " AND NAZIONE=?"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            ' The values are added in the same order as the three ? markers, which is what ODBC
            ' uses to bind them.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@CODICEELEMENTO", CodiceElemento & "")
            Comando.Parameters.AddWithValue("@NAZIONE", Nazione & "")
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. Nothing & "" becomes "", so a missing alias returns "" while an error
            ' returns Nothing.
            RecuperaCodificaNazioneElemento = (Comando.ExecuteScalar & "").ToString
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCodificaNazioneElemento = Nothing
        End Try
    End Function
#End Region
#Region "Gestione Dati HR Elementi"
    ''' <summary>
    ''' The enumerator must already be positioned on a DataRow by MoveNext, because every field is
    ''' read through Current.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaDatiHr(ByVal RigheDati As IEnumerator) As DatiHr
        Try
            ' Current is late-bound and indexed by column name. A missing column or a value that
            ' cannot convert to the property's type throws, and the Catch then turns the whole
            ' record into Nothing.
            RiempiStrutturaAnagraficaDatiHr = New DatiHr With {.Inuse = RigheDati.Current("INUSE"), .UserInuse = RigheDati.Current("USERINUSE"), .PrgInuse = RigheDati.Current("PRGINUSE"), .PWData = RigheDati.Current("PWDATA"), .PWUtente = RigheDati.Current("PWUTENTE"), .PWProgramma = RigheDati.Current("PWPROGRAMMA"), .Stato = RigheDati.Current("STATO"), _
                                                            .Ditta = RigheDati.Current("DITTA"), _
                                                            .Elemento = RigheDati.Current("ELEMENTO"), _
                                                            .Cittadinanza = RigheDati.Current("CITTADINANZA"), _
                                                            .Patente = RigheDati.Current("PATENTE"), _
                                                            .Automunito = RigheDati.Current("AUTOMUNITO"), _
                                                            .Lingue = RigheDati.Current("LINGUE"), _
                                                            .TitoloStudio = RigheDati.Current("TITOLOSTUDIO"), _
                                                            .StudiEffettuati = RigheDati.Current("STUDIEFF"), _
                                                            .EsperienzeLavorative = RigheDati.Current("ESPERIENZELAVORATIVE"), _
                                                            .CapacitaRelazionali = RigheDati.Current("CAPACITARELA"), _
                                                            .CapacitaOrganizzative = RigheDati.Current("CAPACITAORG"), _
                                                            .CapacitaLavorative = RigheDati.Current("CAPACITALAVO"), _
                                                            .Hobby = RigheDati.Current("HOBBY"), _
                                                            .ValPer = RigheDati.Current("VALPER"), _
                                                            .ValTec = RigheDati.Current("VALTEC"), _
                                                            .ValCom = RigheDati.Current("VALCOM"), _
                                                            .Opinioni = RigheDati.Current("OPINIONI")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAnagraficaDatiHr = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection, reads the element's HR data through the transactional overload,
    ''' and closes the connection in Finally.
    ''' </summary>
    Public Function PrelevaAnagraficaDatiHR(ByVal Elemento As String) As DatiHr
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            PrelevaAnagraficaDatiHR = PrelevaAnagraficaDatiHR(DBdata, Nothing, Elemento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaDatiHR = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaDatiHR(ByRef DBdata As OdbcConnection, ByVal Elemento As String) As DatiHr
        Try
            PrelevaAnagraficaDatiHR = PrelevaAnagraficaDatiHR(DBdata, Nothing, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaDatiHR = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every matching an_enti_hr row into a DataTable and returns one of them as a DatiHr.
    ''' </summary>
    Public Function PrelevaAnagraficaDatiHR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String) As DatiHr
        Try
            ' Stays Nothing when no row matches.
            PrelevaAnagraficaDatiHR = Nothing
            Dim Condizione As String = "SELECT * FROM an_enti_hr WHERE (DITTA='' OR DITTA IS NULL OR DITTA=?) AND ELEMENTO=?"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Condizione, DBdata)
            Else
                Comando = New OdbcCommand(Condizione, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            ' The adapter uses the command as it stands, so it inherits the transaction attached
            ' above.
            Dim DB_Adattatore As New OdbcDataAdapter(Comando)
            Dim DB_Tabella As New DataTable
            DB_Adattatore.Fill(DB_Tabella)
            Dim RigheHR As IEnumerator = DB_Tabella.Rows.GetEnumerator()
            ' Each row overwrites the previous result, so the last row in the table wins. For
            ' example, if a shared row and a company row both match, the one returned depends on
            ' the order the database gave them in.
            While RigheHR.MoveNext
                ' If one row fails to convert, the result becomes Nothing, but a later row can
                ' still replace it.
                PrelevaAnagraficaDatiHR = RiempiStrutturaAnagraficaDatiHr(RigheHR)
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            PrelevaAnagraficaDatiHR = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wraps the insert in its own connection and transaction, so the HR data is either committed
    ''' as a whole or rolled back.
    ''' </summary>
    Public Function InserisciDatiHR(ByVal CodiceElemento As String, ByVal Cittadinanza As String, ByVal Patente As String, ByVal Automunito As Boolean, ByVal Lingue As String, ByVal TitoloStudio As String, ByVal StudiEffettuati As String, ByVal EsperienzeLavorative As String, ByVal CapacitaRelazionali As String, ByVal CapacitaOrganizzative As String, ByVal CapacitaLavorative As String, ByVal Hobby As String, ValPer As Integer, ValTec As Integer, ValCom As Integer, ByVal Opinioni As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction has to begin before the delegate runs so that all of its writes join
            ' it.
            DBdataTran = DBdata.BeginTransaction
            ' Delegates to the overload that takes a connection and transaction. A False result is
            ' thrown so that it reaches the rollback.
            If InserisciDatiHR(DBdata, DBdataTran, CodiceElemento, Cittadinanza, Patente, Automunito, Lingue, TitoloStudio, StudiEffettuati, EsperienzeLavorative, CapacitaRelazionali, CapacitaOrganizzative, CapacitaLavorative, Hobby, ValPer, ValTec, ValCom, Opinioni) = False Then
                Throw New Exception("er_InserisciDatiHR")
            End If


            ' Committing before Close makes the insert permanent. Without the commit, closing the
            ' connection would discard the work.
            DBdataTran.Commit()

            DBdata.Close()
            Return True
        Catch ex As Exception
            ' The check guards the case where the failure came from Open or BeginTransaction,
            ' before any transaction existed.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection after a failure, since the Close in the Try block is skipped
            ' then.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region

End Class
