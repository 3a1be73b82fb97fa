' Declares the data shapes for supplier delivery notes, with enums for their states, and three
' operations on them. The shapes cover headers, rows, rows in transit, order-row wrappers,
' attachments, links to pre-delivery notes and TXT import rows. Each operation has a public
' wrapper that opens a connection from Login.DBAziendaString and, except for the warehouse lookup,
' a transaction. The wrapper calls the overload that receives the connection, then commits, or
' rolls back and logs. The inner overloads never throw: they log and return False or an empty
' string. The operations reset a note to invoiceable, update shipping data on every note sharing a
' shipment number, and find a warehouse in a given group starting from a reference warehouse,
' caching warehouse records in a caller-owned dictionary.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin

Partial Public Class FunzioniDDTFornitore

#Region "Variabili e proprietà"

#End Region

    Public Enum TipoImportTXT
        NoOrdine = 0
        RicezioneTerzista = 1
        RicezioneFornitore = 2
    End Enum

    Public Enum EsitoImportTXT
        Corretto = 0
        ProdottoQuantitaNonValidi = 1
        OrdineNonTrovato = 2
        LottoNonTrovato = 3
        QuantitaNonTrovata = 4
    End Enum

    ''' <summary>
    ''' One parsed line of a TXT import: Esito records the check result for the line and Tipo what
    ''' kind of receipt it was matched to, while the string fields hold related order and lot
    ''' references.
    ''' </summary>
    Public Structure RigaImportTXT
        Dim Chiave As Integer
        Dim NumeroDDT As String
        Dim CodiceFornitore As String
        Dim CodiceProdotto As String
        Dim UM As String
        Dim Quantita As Decimal
        Dim Utente As String
        Dim Esito As EsitoImportTXT
        Dim Tipo As TipoImportTXT
        Dim OrdineCollegato As String
        Dim ChiaveRigaOrdine As String
        Dim Lotti As String
        Dim ChiaviLotti As String
    End Structure

    ''' <summary>
    ''' Stored in MATERIALEINENTRATA: ModificaDatiSpedizione never touches headers with Normale (0),
    ''' and it changes the arrival date only for InArrivo (1).
    ''' </summary>
    Public Enum MaterialeInEntrata
        Normale = 0
        InArrivo = 1
        ArrivoConfermato = 2
        InAccettazione = 3
    End Enum

    Public Enum Triangolazione
        Nessuna = 0
        SenzaOrdine = 1
        ConOrdine = 2
    End Enum

    ''' <summary>
    ''' NonImpostato is -1 so it stays distinct from Nessuno (0); the enum declares no member with
    ''' value 1.
    ''' </summary>
    Public Enum StatoSegnalazioneConfronto
        NonImpostato = -1
        Nessuno = 0
        NotificaMancataRice = 2
        Ricevuto = 3
    End Enum

    ''' <summary>
    ''' Values match the NonFattForzato field below; RendiFatturabileDDT writes ControllaCausale
    ''' (0), which leaves invoiceability to the causale again.
    ''' </summary>
    Public Enum ForzaturaFatturabile
        ControllaCausale = 0
        NonFatturabile = 1
        Fatturabile = 2
    End Enum

    ''' <summary>
    ''' Header of a supplier delivery note; dates such as DataDDT, DataMovimenti and DataArrivo are
    ''' Integers, while DataCreazione is a Date.
    ''' </summary>
    Public Structure TestataDDTFornitore

        Dim Chiave As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim Fornitore As String
        Dim Causale As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim DataCreazione As Date

        Dim Totale As Double
        Dim Riferimenti As String
        Dim Stampato As Boolean

        Dim AvanzamentoFatturazione As AvanzamentoDDTFornitore
        Dim TotaleFatturato As Double

        Dim RiferimentiCommesse As String

        Dim Triangolazione As Triangolazione
        Dim ChiaveOrdineTriangolazione As Integer
        Dim AvanzamentoOrdineTriangolazione As FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro
        Dim CodiceFornitoreTriangolazione As String

        Dim DataMovimenti As Integer

        Dim RiferimentiNumeroOrdiniAcquisto As String
        Dim RiferimentiNumeroOrdiniContoLavoro As String

        Dim TotaleAMagazzino As Double

        Dim ModalitaPagamento As String

        Dim UtenteCreazione As String

        Dim Cig As String
        Dim Cup As String

        ''' <summary>
        ''' DataArrivo is the date ModificaDatiSpedizione may overwrite, and only while
        ''' DataArrivoEffettivo is still 0 on that header.
        ''' </summary>
        Dim DataArrivo As Integer
        Dim DataArrivoEffettivo As Integer
        Dim NotaSpedizione As String
        Dim MaterialeInEntrata As MaterialeInEntrata

        Dim modCons As String
        Dim modSped As String
        Dim magaArrivoMerce As String

        ''' <summary>
        ''' Chiave che rimanda alla tabella dt_listadistinta che identifica il percordo che il materiale in entrata deve seguire (listino revisionato)
        ''' </summary>
        Dim ChiaveListaMagaOri As Integer

        ''' <summary>
        ''' Flag per forzare la fatturabilità del DDT: 
        ''' 1 = non fatturablile
        ''' 2 = fatturabile
        ''' </summary>
        Dim NonFattForzato As Integer

        Dim DataAccettazione As Integer
        Dim MagaAccettazione As String

        Dim AvanzamentoPrelievo As FunzioniMagazzino.AvanzPrelievo

        ''' <summary>
        ''' Several headers can share one NumeroSpedizione; ModificaDatiSpedizione uses it to update
        ''' all of them in a single statement.
        ''' </summary>
        Dim NumeroSpedizione As String
        Dim IdTrasporto As String

        Dim Colli As Decimal
        Dim Pallet As Decimal
        Dim ColliSfusi As Decimal

        Dim StatoSegnalazioneConfronto As StatoSegnalazioneConfronto
    End Structure

    Public Enum AvanzamentoDDTFornitore
        NonIniziata = 0
        Parziale = 1
        Completata = 2
    End Enum

    ''' <summary>
    ''' Row of a posted supplier delivery note, linked to its header by ChiaveDDT and optionally to
    ''' an order row through ChiaveOrdine, TipoOrdine and ChiaveRigaOrdine.
    ''' </summary>
    Public Structure RigaDDT

        Dim Chiave As Integer
        Dim Fornitore As String
        Dim Causale As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim Prodotto As String
        Dim UnitaMisura As String
        Dim Quantita As Double
        Dim PrezzoInValutaDDT As Decimal
        Dim DataCreazione As Integer
        Dim NumeroRiga As Integer
        Dim TipoRiga As TipoRigaCicloAttivo

        Dim ChiaveDDT As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer


        Dim ChiaveOrdine As Integer
        Dim TipoOrdine As TipoOrdine
        Dim ChiaveRigaOrdine As Integer
        Dim SaldaRigaOrdine As Boolean

        Dim AvanzamentoFatturazione As AvanzamentoDDTFornitore
        Dim ValoreFatturato As Double

        Dim QuantitaEvasa As Double
        Dim CodiceCommessa As String

        Dim ChiaveLotto As Integer
        Dim ChiaveTestataLotto As Integer


        Dim Valuta As String
        Dim Cambio As Decimal
        Dim PrezzoInValutaAzienda As Decimal

        ''' <summary>
        ''' ArrayList is a reference type, so copying this structure copies only the reference and
        ''' both copies share one note list.
        ''' </summary>
        Dim ListaNote As ArrayList

        Dim DescProdotto As String
        Dim VoceDiCosto As String

        Dim ChiaveRigaReso As Integer
        Dim KKit As Integer

        Dim CentroDiCosto As String

        Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale

        Dim ChiavePrebolla As Integer
        Dim ChiaveRigaPrebolla As Integer

    End Structure

    ''' <summary>
    ''' Row of a note still in transit; unlike RigaDDT it carries the lot data itself (code, dates,
    ''' fictitious flag, type) as well as ChiaveLotto.
    ''' </summary>
    Public Structure RigaDDTInTransito

        Dim Chiave As Integer

        Dim NumeroDDT As String
        Dim DataDDT As Integer
        Dim Fornitore As String
        Dim Causale As String
        Dim MagazzinoOrigine As String
        Dim MagazzinoDestinazione As String
        Dim Prodotto As String
        Dim UnitaMisura As String
        Dim Quantita As Double
        Dim Prezzo As Decimal
        Dim Valuta As String
        Dim DataCreazione As Integer


        Dim ChiaveOrdine As Integer
        Dim TipoOrdine As TipoOrdine
        Dim ChiaveRigaOrdine As Integer
        Dim SaldaRigaOrdine As Boolean

        Dim CodiceCommessa As String

        Dim CodiceLotto As String
        Dim DataLotto As Integer
        Dim LottoFittizio As Boolean
        Dim DataScadenzaLotto As Integer

        Dim ChiaveLotto As Integer
        Dim TipoLotto As FunzioniControlloQualita.TipoLotto

        ''' <summary>
        ''' As in RigaDDT, copies of this structure share the same ArrayList instance.
        ''' </summary>
        Dim ListaNote As ArrayList

        Dim DescProdotto As String

        Dim TipoRiga As TipoRigaCicloAttivo

        Dim VoceDiCosto As String

        Dim CentroDiCosto As String

        Dim Kkit As Integer

        Dim DataConsegnaRichiesta As Integer
        Dim DataConsegnaConfermata As Integer
        Dim DataAPPR As Integer

        Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale

        Dim ChiaveStazione As Integer

        Dim CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa

        Dim ChiavePrebolla As Integer
        Dim ChiaveRigaPrebolla As Integer

    End Structure

    ''' <summary>
    ''' Holds a purchase-order row or a subcontracting-order row next to TipoOrdine; nothing in the
    ''' structure keeps the two row fields consistent with it.
    ''' </summary>
    Public Structure RigaOrdineFornitore

        Dim TipoOrdine As TipoOrdine
        Dim ObjRigaOrdAcq As FunzioniOrdiniAcquisto.RigaOrdineAcquisto
        Dim ObjRigaOrdTer As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro

    End Structure

    Public Structure AllegatoDDT

        Dim Chiave As Integer
        Dim ChiaveDDT As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String

    End Structure

    ''' <summary>
    ''' Records how much of a pre-delivery note was fulfilled by a fiscal delivery note, keyed by
    ''' both documents' key, number and date.
    ''' </summary>
    Public Structure CollegamentiPrebolleDDT
        ''' <summary>
        ''' Campi provenienti dalla riga della prebolla
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiavePrebolla As Integer
        Dim NumeroPrebolla As String
        Dim DataPrebolla As Integer

        ''' <summary>
        ''' Campi della riga del DDT fiscale
        ''' </summary>
        ''' <remarks></remarks>
        Dim ChiaveDDT As Integer
        Dim NumeroDDT As String
        Dim DataDDT As Integer

        ''' <summary>
        ''' Quantità evasa
        ''' </summary>
        ''' <remarks></remarks>
        Dim Quantita As Decimal
    End Structure

#Region "Metodi di interfaccia"


    ''' <summary>
    ''' Runs the reset in its own transaction; a False from the inner overload becomes an exception,
    ''' so the single catch rolls back, logs and returns False, and the method never throws.
    ''' </summary>
    Public Function RendiFatturabileDDT(ByVal ChiaveDDT As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Both updates of the inner overload run in this transaction, so the header and its
            ' rows change together or not at all.
            DBdataTran = DBData.BeginTransaction()

            If Not RendiFatturabileDDT(DBData, DBdataTran, ChiaveDDT) Then

                Throw New Exception("er_RendiNonFatturabileDDT_" & ChiaveDDT)

            End If

            DBdataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then

                DBdataTran.Rollback()

            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            ' Success already closed the connection; this closes it only after an exception.
            If DBData.State <> ConnectionState.Closed Then

                DBData.Close()


            End If

        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection and transaction without committing, so on False the caller must
    ''' roll back; the header update must hit exactly one row, so an unknown key (0 rows) fails.
    ''' </summary>
    Public Function RendiFatturabileDDT(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean

        Try

            Dim Stringa As String

            Stringa = "UPDATE dt_ddtfor_head"
            Stringa = Stringa & " SET PWDATA=CURRENT_TIMESTAMP,"
            Stringa = Stringa & " PWUTENTE=?,"
            Stringa = Stringa & " PWPROGRAMMA=?,"
            Stringa = Stringa & " AVANZAMENTOFATTURAZIONE='N',"
            ' The enum is concatenated as its number, giving NONFATTFORZATO=0.
            Stringa = Stringa & " NONFATTFORZATO=" & ForzaturaFatturabile.ControllaCausale
            Stringa = Stringa & " WHERE CHIAVE=" & ChiaveDDT

            Dim Comando As New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' OdbcCommand binds parameters by position, so these two must be added in the order of
            ' the ? marks; a Nothing user or program is sent as an empty string.
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            If Comando.ExecuteNonQuery <> 1 Then

                Throw New Exception("er_RendiFatturabileDDT_" & ChiaveDDT)

            End If

            ' The rows become invoiceable again, as RendiNonFatturabileDDT closed them.
            Stringa = "UPDATE dt_ddtfor_rows"
            ' The row count is not checked, so a note with no rows still succeeds.
            Stringa = Stringa & " SET AVANZAMETOFATTURAZIONE='N'"
            Stringa = Stringa & " WHERE CHIAVEDDT=" & ChiaveDDT
            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            Comando.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper: every header of the shipment is updated in one transaction, and any
    ''' failure rolls back all of them and returns False.
    ''' </summary>
    Public Function ModificaDatiSpedizione(ByVal CurrSpedizione As String, _
                                           ByVal CambiaNumSped As Boolean, ByVal NewNumSped As String, _
                                           ByVal CambiaDataArr As Boolean, ByVal NewDataArr As Integer, _
                                           ByVal CambiaNotaSped As Boolean, ByVal NewNotaSped As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaDatiSpedizione(DBdata, DBdataTran, CurrSpedizione, _
                                          CambiaNumSped, NewNumSped, CambiaDataArr, NewDataArr, _
                                          CambiaNotaSped, NewNotaSped) Then

                Throw New Exception("er_ModificaDatiSpedizione_" & CurrSpedizione)

            End If


            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then

                DBdataTran.Rollback()

            End If

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try


    End Function

    ''' <summary>
    ''' Builds a single UPDATE in which the audit columns are always set and each Cambia flag adds
    ''' one assignment; for example CambiaNumSped with " S2 " on shipment "S1" yields SET ...,
    ''' NUMEROSPEDIZIONE = 'S2' WHERE NUMEROSPEDIZIONE = 'S1' AND MATERIALEINENTRATA &lt;&gt; 0.
    ''' </summary>
    Public Function ModificaDatiSpedizione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CurrSpedizione As String, _
                                           ByVal CambiaNumSped As Boolean, ByVal NewNumSped As String, _
                                           ByVal CambiaDataArr As Boolean, ByVal NewDataArr As Integer, _
                                           ByVal CambiaNotaSped As Boolean, ByVal NewNotaSped As String) As Boolean

        Try

            Dim Stringa As String = "UPDATE dt_ddtfor_head"

            Stringa &= " SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?"

            If CambiaNumSped Then

                ' Text values are trimmed and passed through Utility.ValidateString with
                ' MatchType.SQL before being concatenated into the statement.
                Stringa &= ", NUMEROSPEDIZIONE = '" & Utility.ValidateString(Trim(NewNumSped), MatchType.SQL) & "'"

            End If

            If CambiaDataArr Then

                ' The condition is checked per header: with two headers on the same shipment, one
                ' InArrivo with DATAARRIVOEFFETTIVO 0 and one ArrivoConfermato, only the first
                ' gets NewDataArr, while the second still matches the WHERE and keeps its date.
                Stringa &= ", DATAARRIVO = (CASE WHEN DATAARRIVOEFFETTIVO = 0 AND MATERIALEINENTRATA = " & _
                                           FunzioniDDTFornitore.MaterialeInEntrata.InArrivo & " THEN " & NewDataArr & " ELSE DATAARRIVO END)"

            End If

            If CambiaNotaSped Then

                Stringa &= ", NOTASPEDIZIONE = '" & Utility.ValidateString(Trim(NewNotaSped), MatchType.SQL) & "'"

            End If

            Stringa &= " WHERE NUMEROSPEDIZIONE = '" & Utility.ValidateString(Trim(CurrSpedizione), MatchType.SQL) & "'"

            ' Only headers marked as incoming material are selected, so notes with Normale
            ' material keep their shipment data.
            Stringa &= " AND MATERIALEINENTRATA <> " & MaterialeInEntrata.Normale

            Dim Comando As New OdbcCommand(Stringa, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            Dim RigheInteressate As Integer = Comando.ExecuteNonQuery()

            ' A shipment number with no matching incoming header is an error; with all three flags
            ' False, matched headers only get their audit columns stamped and the call succeeds.
            If RigheInteressate <= 0 Then

                Throw New Exception("er_ModificaDatiSpedizione_" & CurrSpedizione)

            End If


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)


            Return False


        End Try

    End Function

#End Region

#Region "Utility"


    ''' <summary>
    ''' Opens a connection without a transaction and returns an empty string on any failure, the
    ''' same value as "no warehouse found".
    ''' </summary>
    Public Function CalcoloMagazzinoDaGruppo(ByVal MagazzinoRiferimento As String, ByVal CodiceGruppoMagazzino As String, _
                                             ByRef HashMagazzini As Dictionary(Of String, FunzioniMagazzino.Magazzino)) As String

        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim CodiceMagazzinoGruppo As String = CalcoloMagazzinoDaGruppo(DBData, Nothing, MagazzinoRiferimento, CodiceGruppoMagazzino, HashMagazzini)

            DBData.Close()

            Return CodiceMagazzinoGruppo

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection but passes no transaction, so reads run outside any
    ''' transaction the caller may hold.
    ''' </summary>
    Public Function CalcoloMagazzinoDaGruppo(ByRef DBData As OdbcConnection, _
                                             ByVal MagazzinoRiferimento As String, ByVal CodiceGruppoMagazzino As String, _
                                             ByRef HashMagazzini As Dictionary(Of String, FunzioniMagazzino.Magazzino)) As String

        Try

            Return CalcoloMagazzinoDaGruppo(DBData, Nothing, MagazzinoRiferimento, CodiceGruppoMagazzino, HashMagazzini)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Data una transazione e una connessione al data una coppia magazzino - gruppo magazzino, restituisce
    ''' il corrispondente magazzino che appartiene al gruppo.
    ''' Se l'MR stesso fosse all'interno del gruppo non verrà restituito l'MR, 
    ''' bensì verra controllato solo se esiste un antenato della famiglia del
    ''' magazzino di riferimento (MR) appartenente al grupppo.
    ''' Esempio, con linea di "discendenza" MR -> MR1 -> MR11 -> MR12:
    ''' se MR1 è nel gruppo verrà ritornato MR1, anche se MR è nel gruppo.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="MagazzinoRiferimento"></param>
    ''' <param name="CodiceGruppoMagazzino"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcoloMagazzinoDaGruppo(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                             ByVal MagazzinoRiferimento As String, ByVal CodiceGruppoMagazzino As String, _
                                             ByRef HashMagazzini As Dictionary(Of String, FunzioniMagazzino.Magazzino)) As String

        Try

            ' In this method, any failure is logged and returns an empty string, so callers cannot
            ' tell an error from a missing warehouse.
            Dim FunzMag As New FunzioniMagazzino(Login)

            Dim CodiceMagazzinoTrovato As String = ""

            Dim Errore As stResult

            Dim MagRif As FunzioniMagazzino.Magazzino

            ' HashMagazzini is a cache keyed by warehouse code; reusing the same dictionary across
            ' calls avoids reading the same warehouse again.
            If HashMagazzini.ContainsKey(MagazzinoRiferimento) Then

                MagRif = HashMagazzini(MagazzinoRiferimento)

            Else

                MagRif = FunzMag.RecuperaInformazioniMazzino(DBData, DBdataTran, MagazzinoRiferimento)

                ' A blank Codice is treated as "warehouse not found"; such records are never added
                ' to the cache.
                If Trim(MagRif.Codice) = "" Then

                    Throw New Exception("er_RecuperaInformazioniMazzino_" & MagazzinoRiferimento)

                End If

                ' Reached only after ContainsKey returned False, so Add cannot hit a duplicate key
                ' here.
                HashMagazzini.Add(MagazzinoRiferimento, MagRif)

            End If

            'Se l'mr è proprio il magazzino da gruppo
            If MagRif.CodiceGruppo = CodiceGruppoMagazzino Then

                ' The group comparison is exact, with no trimming; when the reference warehouse's
                ' own group matches, it is returned before any ancestor is checked.
                Return MagRif.Codice
            End If

            ' The search through MagazzinoLE runs only when it is set and gets the cache; a result
            ' other than Trovato or Errore falls through to the next search.
            If Trim(MagRif.MagazzinoLE) <> "" Then


                Errore = FunzMag.ControlloMagazzinoLE(DBData, DBdataTran, MagRif.MagazzinoLE, CodiceGruppoMagazzino, CodiceMagazzinoTrovato, HashMagazzini)

                Select Case Errore

                    Case stResult.Trovato
                        Return CodiceMagazzinoTrovato

                    Case stResult.Errore
                        Throw New Exception("er_ControlloMagazzinoLE_" & MagRif.Codice)

                End Select

            End If

            ' Second search, started from the reference warehouse's own code and without the
            ' cache; only Trovato gives a non-empty result, and any other non-error result returns
            ' an empty string.
            Errore = FunzMag.ControlloMagazzinoDaLE(DBData, DBdataTran, MagRif.Codice, CodiceGruppoMagazzino, CodiceMagazzinoTrovato)

            Select Case Errore

                Case stResult.Trovato
                    Return CodiceMagazzinoTrovato

                Case stResult.Errore
                    Throw New Exception("er_ControlloMagazzinoDaLE_" & MagRif.Codice)

                Case Else
                    Return ""

            End Select

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return ""

        End Try

    End Function


#End Region

End Class
