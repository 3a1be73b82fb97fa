' Updates an existing customer in the cloud database from the AS400 customer row that DBRead is
' currently positioned on. It resolves the country and currency, then rewrites the element's
' master data, financial parameters, linked elements, default address, commercial notes and
' cancelled/restored state. When asked, it also processes alternative addresses. Writes go through
' DBData inside DBDataTran, reference lookups use dbDataRead, and extra AS400 tables are queried
' through DBAS400. Every step signals failure by throwing an error-code string, which the Catch
' logs and turns into a False result; committing or rolling back the transaction is left to the
' caller.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports TelnoVan.PWConversioni
Imports Ionic.Zip
Imports System.Data.Odbc
Imports PWKernel.modUtility
Imports System.Data.SqlClient


Partial Public Class FunzioniMigrazioniDati

#Region " Declaration "

#End Region

#Region " Torravex "


#Region " Importazione Dati da AS400 a Cloud "

#Region " Importazione Clienti "

#Region " Modifica "

    ''' <summary>
    ''' Returns True only when every step below succeeds. DBRead must already be on a row that
    ''' exposes all the AS400 columns read here (CDCLI, CDNAZ, CDVAL, RASCL, INDCL, CNOTE, ATA10 and
    ''' the rest); the transaction is neither committed nor rolled back here.
    ''' </summary>
    Private Function Torravex_ImportazioneClientiASPW_Modifica(ByRef DBAS400 As OdbcConnection,
                                                               ByRef DBData As OdbcConnection,
                                                               ByRef DBDataTran As OdbcTransaction,
                                                               ByRef dbDataRead As OdbcConnection,
                                                               ByRef DBRead As IDataReader,
                                                               ByVal HashNazioni As Hashtable,
                                                               ByVal ChiaveTask As Integer,
                                                               ByVal CodiceTask As String,
                                                               ByVal ImportIndirizziAlt As Boolean) As Boolean
        ' Each check below throws a coded exception instead of returning early, so all failures,
        ' including errors raised by the called helpers, end in the single Catch at the bottom.
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim Condizione As String = ""
            Dim cmdMyCommand As Odbc.OdbcCommand = Nothing

            '------------------------------------------------------------------------------
            ' Nazione
            Dim codiceNazione As Integer = 82
            ' The country code keeps its default of 82 unless the trimmed CDNAZ value is a key of
            ' HashNazioni, in which case that entry's Codice is used. Concatenating the field with
            ' "" turns a DBNull into an empty string before trimming, a pattern repeated for every
            ' DBRead field in this method.
            If HashNazioni.ContainsKey(CStr(DBRead("CDNAZ") & "").ToString.Trim) Then
                codiceNazione = HashNazioni(CStr(DBRead("CDNAZ") & "").ToString.Trim).Codice
            End If
            ' A returned Codice of zero or less is treated as "country not found" and aborts with
            ' a code that carries the country number; otherwise the country also supplies the
            ' language code.
            Dim Nazione As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(dbDataRead, codiceNazione)
            If Nazione.Codice <= 0 Then
                Throw New Exception("er_RecuperaNazione_" & codiceNazione)
            End If
            Dim CodiceLingua As String = Nazione.CodiceLingua

            '------------------------------------------------------------------------------
            Dim CodiceAS400 As String = CStr(DBRead("CDCLI") & "").trim

            '------------------------------------------------------------------------------

            Dim TipoCliente As String = ""
            Dim dem02 As String = ""
            Dim dem01 As String = ""
            Dim dem03 As String = ""

            ' Reads four extra values for the same customer from a second AS400 table. If no row
            ' matches, all four strings stay empty; if several rows match, the loop leaves the
            ' values of the last one.
            Condizione = "SELECT TIPCL,PEC,CODUN,POSAS FROM COMVIP_DAT.ANCDA00F WHERE CDCLI=?"
            Dim adpAS400 As New Odbc.OdbcDataAdapter(Condizione, DBAS400)
            adpAS400.SelectCommand.Parameters.AddWithValue("@CDCLI", CodiceAS400)
            Dim dtbDati As New DataTable
            adpAS400.Fill(dtbDati)
            For Each dtrDati As DataRow In dtbDati.Rows
                TipoCliente = dtrDati("TIPCL")
                dem02 = dtrDati("PEC")
                dem01 = dtrDati("CODUN")
                dem03 = dtrDati("POSAS")
            Next

            '------------------------------------------------------------------------------
            Dim Valuta As String = CStr(Torravex_CalcolaValuta(dbDataRead, Nothing, CStr(DBRead("CDVAL") & "").ToString.Trim, ChiaveTask, CodiceTask))

            '------------------------------------------------------------------------------
            If Not FunzioniElementi.ModificaElemento(DBData, DBDataTran, CodiceAS400, "CLIENTE", CStr(DBRead("RASCL") & "").ToString.Trim, DirectCast(DBRead("CPAIV") & "", String).trim, DirectCast(DBRead("CDFIS") & "", String).trim, DirectCast(DBRead("PEFIG") & "", String).trim, CodiceLingua, codiceNazione, DirectCast(DBRead("CZONA") & "", String).trim, Valuta, TipoCliente, "", "", "") Then
                ' The element update is keyed by the AS400 customer code and uses the currency and
                ' customer type resolved above; a False result aborts the import.
                Throw New Exception("er_ModificaElemento")
            End If

            ' Financial parameters are replaced rather than edited: any existing record (Codice >
            ' 0) is deleted here and a fresh one is inserted further down. Both steps run in the
            ' same transaction, so the customer is not left without parameters once the caller
            ' commits.
            Dim ParFin As FunzioniElementi.ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, CodiceAS400)
            If ParFin.Codice > 0 Then
                If Not FunzioniElementi.EliminaParametroFinanziario(DBData, DBDataTran, ParFin.Codice) Then
                    Throw New Exception("er_EliminaParametroFinanziario")
                End If
            End If

            '------------------------------------------------------------------------------
            Condizione = "SELECT CIBAN FROM ACG_DATV3.GCBP200F WHERE CLIFO=? AND FCLFO='C'"
            ' Bank coordinates are taken first from CIBAN for the customer ('C') entries of the
            ' AS400 bank table. When no row matches, ExecuteScalar returns Nothing, and & "" turns
            ' it into an empty string.
            cmdMyCommand = New Odbc.OdbcCommand(Condizione, DBAS400)
            cmdMyCommand.Parameters.AddWithValue("@CLIFO", CodiceAS400)
            Dim CoordinateBancarie As String = cmdMyCommand.ExecuteScalar & ""
            ' Fallback when CIBAN is blank: CBAAP and CAGAP joined by a space, so "1234" and
            ' "5678" give "1234 5678".
            If ("" & CoordinateBancarie).Trim = "" Then
                CoordinateBancarie &= DirectCast(DBRead("CBAAP") & "", String).trim & " " & DirectCast(DBRead("CAGAP") & "", String).trim
            End If
            Dim BancaAppoggio As String = ""

            ' The supporting bank is looked up only when both CAGAP and CBAAP are non-blank. It
            ' matches CAB and ABI among banks with no company or with the current company. ODBC
            ' binds "?" markers by position, so the parameters must be added in this order; their
            ' names are ignored.
            If DirectCast(DBRead("CAGAP") & "", String).trim <> "" AndAlso DirectCast(DBRead("CBAAP") & "", String).trim <> "" Then
                Dim csql As String = "SELECT CODICE FROM an_banche WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CAB=? AND ABI=?"
                cmdMyCommand = New Odbc.OdbcCommand(csql, dbDataRead)
                cmdMyCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                cmdMyCommand.Parameters.AddWithValue("@CAB", CStr(DBRead("CAGAP") & ""))
                cmdMyCommand.Parameters.AddWithValue("@ABI", CStr(DBRead("CBAAP") & ""))
                BancaAppoggio = (cmdMyCommand.ExecuteScalar & "").ToString.Trim
            End If

            ' Fixed defaults for the parameter insert. One BloccoMovimento(0, 0) instance is
            ' passed for every movement-block argument, discounts are zero, and packaging and
            ' transport are empty.
            Dim AttivaPromo As Boolean = False
            Dim toBloMagAcquisto As New FunzioniElementi.BloccoMovimento(0, 0)
            Dim ScoBen As Decimal = 0
            Dim ScoCa As Decimal = 0
            Dim TipoImballo As String = ""
            Dim TipoTrasporto As String = ""
            Dim TipoConsegna As String = ""

            Dim BloccoCliente As String = DBRead("BLCON").ToString.Trim
            Dim DestinServ As String = DirectCast(DBRead("CBAAP") & "", String).ToString.Trim
            ' CDFOC gets an "F" prefix when it is non-blank, so "123" becomes "F123"; a blank
            ' value gives "".
            Dim Codice As String = If((DirectCast(DBRead("CDFOC") & "", String)).ToString.Trim <> "", "F" & DirectCast(DBRead("CDFOC") & "", String).ToString.Trim, "")
            Dim LiquidProvv As FunzioniElementi.TipoLiquidazioniProvv = FunzioniElementi.TipoLiquidazioniProvv.Nessuno
            ' LQPRV "P" maps to Pagato and "F" maps to Fatturato; any other value, blank included,
            ' keeps Nessuno.
            If (DirectCast(DBRead("LQPRV") & "", String).ToString.Trim) = ("P") Then
                LiquidProvv = FunzioniElementi.TipoLiquidazioniProvv.Pagato
            ElseIf (DirectCast(DBRead("LQPRV") & "", String).ToString.Trim) = ("F") Then
                LiquidProvv = FunzioniElementi.TipoLiquidazioniProvv.Fatturato
            End If
            Dim CodCo As String = DirectCast(DBRead("CCOCL") & "", String).ToString.Trim
            Dim Ritenuta As Integer = 0
            Dim Nota1 As String = ""

            ' Inserts the replacement financial parameters. The arguments are positional, so their
            ' order must match the callee's signature exactly. A returned key of zero or less
            ' counts as failure.
            If FunzioniElementi.InserisciParametroFinanziario(DBData, DBDataTran, "CLIENTE", CodiceAS400, DirectCast(DBRead("COPAG") & "", String).trim, FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, DirectCast(DBRead("MODSP") & "", String).trim, DirectCast(DBRead("MODCO") & "", String).trim, DirectCast(DBRead("CCDVT") & "", String).trim, -1, CoordinateBancarie, BancaAppoggio, DirectCast(DBRead("CAESE") & "", String).trim, DirectCast(DBRead("CTSCO") & "", String).trim, DirectCast(DBRead("CDLIS") & "", String).trim, "", "", DirectCast(DBRead("PPCPZ") & "", String).trim, False, DirectCast(DBRead("PROVG") & "", String).trim, False, 0, False, "", "", "", False, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, toBloMagAcquisto, ScoBen, ScoCa, TipoImballo, TipoTrasporto, "", DestinServ, FunzioniElementi.FattCentralizzata.NonCentralizzata, dem03, 0, Codice, Ritenuta, LiquidProvv, "", "", "", "", "", "", "", "", "", "", "", "", "", "", CodCo, False, False, FunzioniElementi.PaPr.SoggettoPrivato, dem01, dem02, "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", 0, "", False, "", "", "", "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", False) <= 0 Then
                Throw New Exception("er_InserisciParametroFinanziario")
            End If

            ' CLIFA is passed twice to the linked-elements update, while category,
            ' merchandise-group destination and fiscal-category values are sent empty.
            Dim CliFat As String = DirectCast(DBRead("CLIFA") & "", String).trim
            Dim Agente As String = DirectCast(DBRead("CDAGE") & "", String).trim
            Dim Capoconto As String = DirectCast(DBRead("CDCPZ") & "", String).trim
            Dim AttenzioneDi As String = DirectCast(DBRead("CATFI") & "", String).trim
            Dim CategoriaCliente As String = ""
            Dim DestinazioneGruppoMerceologico As String = ""
            Dim CatRegFisc As String = ""

            If Not FunzioniElementi.ModificaElemento_ElementiCollegati(DBData, DBDataTran, CodiceAS400, "CLIENTE", CliFat, CliFat, Capoconto, Agente, AttenzioneDi, CategoriaCliente, DestinazioneGruppoMerceologico, CatRegFisc, False) Then
                Throw New Exception("er_ModificaElemento_ElementiCollegati")
            End If

            '------------------------------------------------------------------------------
            ' Indirizzo
            Dim CodiceIndirizzo As Integer = 0
            ' Finds the element's default address (PREDEFINITO='S') in the current company. The
            ' query runs inside the transaction, so it sees the writes made above. Because
            ' ExecuteScalar reads only the first row, ORDER BY CODICE makes the lowest code win
            ' when several defaults exist.
            Condizione = "SELECT CODICE FROM an_enti_indi WHERE DITTA='" & Login.Azienda & "' AND ELEMENTO='" & Utility.ValidateString(CodiceAS400, MatchType.Generico) & "' AND PREDEFINITO='S'"
            Condizione &= " ORDER BY CODICE"
            cmdMyCommand = New Odbc.OdbcCommand(Condizione, DBData, DBDataTran)
            Dim ris As Object = cmdMyCommand.ExecuteScalar
            ' A missing row or a NULL leaves CodiceIndirizzo at 0, which selects the insert branch
            ' below.
            If ris IsNot Nothing AndAlso ris IsNot DBNull.Value Then
                CodiceIndirizzo = Integer.Parse(ris)
            End If
            ' The update path keeps the existing address description and CodAS400 and refreshes
            ' everything else from the AS400 row.
            If CodiceIndirizzo > 0 Then
                'Update
                Dim Indi As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, DBDataTran, CodiceIndirizzo)
                If Indi.Codice <= 0 Then
                    Throw New Exception("er_PrelevaIndirizzo_" & CodiceIndirizzo)
                End If
                Dim Indirizzo As String = ""
                Dim Civico As String = ""
                Torravex_CalcolaIndirizzoCivico(DirectCast(DBRead("INDCL") & "", String).trim, Indirizzo, Civico, ChiaveTask, CodiceTask)
                If Not FunzioniElementi.ModificaIndirizzo(DBData, DBDataTran, Indi.Codice, Indi.Descrizione, Indirizzo, Civico, DirectCast(DBRead("LOCCL") & "", String).trim, DirectCast(DBRead("PROCL") & "", String).trim, DirectCast(DBRead("CAPCL") & "", String).trim, codiceNazione, DirectCast(DBRead("NTECL") & "", String).trim, "", "", "", "", TipoConsegna, Indi.CodAS400, "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "", "an_enti_indi", Nothing, Nothing, Nothing) Then
                    Throw New Exception("er_ModificaIndirizzo")
                End If
            Else
                'Insert
                Dim Indirizzo As String = ""
                Dim Civico As String = ""
                Torravex_CalcolaIndirizzoCivico(DirectCast(DBRead("INDCL") & "", String).trim, Indirizzo, Civico, ChiaveTask, CodiceTask)
                ' When no default address exists, one is created. A returned key of zero or less
                ' aborts with the error code shown.
                If FunzioniElementi.InserisciIndirizzo(DBData, DBDataTran, CodiceAS400, "", Indirizzo, Civico, DirectCast(DBRead("LOCCL") & "", String).trim, DirectCast(DBRead("PROCL") & "", String).trim, DirectCast(DBRead("CAPCL") & "", String).trim, codiceNazione, DirectCast(DBRead("NTECL") & "", String).trim, "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") <= 0 Then
                    Throw New Exception("er_Importa_ANCL2WEF")
                End If
            End If
            ' Note
            Dim lstNote As ArrayList = FunzioniElementi.RecuperaNote(DBData, DBDataTran, CodiceAS400, FunzioniCommenti.NoteDaRecuperare.Commerciali, FunzioniCommenti.ModalitaRestituzioneNota.Html, Nothing)
            ' Every existing commercial note is deleted first, then CNOTE is added back only if it
            ' is non-blank. As a result, each run leaves the notes matching the AS400 value, and a
            ' blank CNOTE leaves none.
            If lstNote IsNot Nothing AndAlso lstNote IsNot DBNull.Value AndAlso lstNote.Count > 0 Then
                For Each nota As FunzioniCommenti.Nota In lstNote
                    If Not FunzioniElementi.EliminaNota(DBData, DBDataTran, nota.Chiave, False) Then
                        Throw New Exception("ER_EliminaNota_" & nota.Chiave)
                    End If
                Next
            End If
            If DirectCast(DBRead("CNOTE") & "", String).trim <> "" Then
                If FunzioniElementi.InserisciNota(DBData, DBDataTran, CodiceAS400, DirectCast(DBRead("CNOTE") & "", String).trim, "ALLESTIMENTOVENDITA", False, "", 0, Nothing, FunzioniCommenti.TipoNota.Commerciale) <= 0 Then
                    Throw New Exception("er_InserisciNota_" & CodiceAS400)
                End If
            End If
            '------------------------------------------------------------------------------
            If DirectCast(DBRead("ATA10") & "", String).trim = "" Then
                ' A blank ATA10 restores the element; any other value cancels it. The cancelled
                ' state is therefore reset from AS400 on every run, in either direction.
                If Not FunzioniElementi.RipristinaElemento(DBData, DBDataTran, CodiceAS400, "CLIENTE") Then
                    Throw New Exception("er_RipristinaElemento")
                End If
            Else
                If Not FunzioniElementi.AnnullaElemento(DBData, DBDataTran, CodiceAS400, "CLIENTE") Then
                    Throw New Exception("er_AnnullaElemento")
                End If
            End If
            ' Alternative addresses are handled only when requested. The cancel step runs before
            ' the update step, and a False from either aborts with the customer code in the
            ' message.
            If ImportIndirizziAlt Then
                If Not Torravex_ImportazioneClientiASPW_AnnullaIndirizziAlternativi(DBAS400, DBData, DBDataTran, HashNazioni, CodiceAS400, ChiaveTask, CodiceTask) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_AnnullaIndirizziAlternativi_" & CodiceAS400)
                If Not Torravex_ImportazioneClientiASPW_AggiornaIndirizziAlternativi(DBAS400, DBData, DBDataTran, HashNazioni, CodiceAS400, ChiaveTask, CodiceTask) Then Throw New Exception("er_Torravex_ImportazioneClientiASPW_AggiornaIndirizziAlternativi_" & CodiceAS400)
            End If

            Return True
        Catch ex As Exception
            ' The error is logged under the task code and printed. When ChiaveTask is 0, the
            ' method then waits for a console line before returning False.
            Me.Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function

#End Region

#End Region

#End Region

#End Region

End Class
