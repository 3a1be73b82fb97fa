' Changes and removes the in-progress sales-order lines stored in dt_ordven_tran: re-pricing an
' owner's lines, deleting a line with its notes and reference, rewriting a line's data or
' price-list key, and handing a session's anonymous lines to a customer. Each overload that takes
' no connection opens its own connection and transaction, calls the overload that takes DBdata and
' DBdataTran, commits only when that returns True, and otherwise rolls back. The transactional
' overloads never commit or roll back themselves. They log any exception and return False, so the
' caller must discard rows already written. Line edits go through
' ModificaRigaOrdineVenditaInTransito, which reads the stored line for its type before running the
' private UPDATE in ModificaRigaOrdineVenditaInTransito_Dati.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.IO
Imports PWKernel.FunzioniArticoli
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniModuli
Imports PWKernel.FunzioniPrimeNote
Imports System.Math

Partial Public Class FunzioniOrdiniVendita

#Region "RigheInTransito"


    ''' <summary>
    ''' Recomputes price, discounts and commissions for every line of the owner that has no
    ''' promotion, using the price tier valid today for the customer. It works inside the caller's
    ''' transaction. The first line that fails stops the loop and returns False, and lines already
    ''' rewritten stay written until the caller rolls back.
    ''' </summary>
    Public Function RimodulaPrezziDopoLogin(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal UtenteProprietario As String, ByVal Cliente As AnagraficaElementi) As Boolean

        Try

            Dim UltimoListino As String = ""

            Dim oFunzioniListini As New FunzioniListini(Login)


            ' The customer's own sale price list is passed to the tier lookup only when its
            ' financial attributes exist (Codice above zero) and the list code is not blank.
            ' Otherwise an empty list code is passed.
            If Cliente.AttributiFinanziari.Codice > 0 AndAlso (Cliente.AttributiFinanziari.ListinoVendita & "").Trim <> "" Then
                UltimoListino = Cliente.AttributiFinanziari.ListinoVendita
            End If

            ' A Nothing result makes Count raise below, so the method logs and returns False
            ' rather than treating it as no lines.
            Dim listaRigheInTransito = RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(DBdata, DBdataTran, UtenteProprietario, "")

            If listaRigheInTransito.Count > 0 Then

                For Each rigaInternaTransito As RigaOrdineInTransito In listaRigheInTransito


                    If rigaInternaTransito.Promozione = 0 Then 'non modificarli le promozioni bloccate

                        ' Today is passed as an eight-digit yyyyMMdd integer. The tier is looked
                        ' up with the line's sale quantity, sale unit and stored price-list key,
                        ' together with the customer's type, codes, category, consortium and
                        ' association.
                        Dim ScaglionePrecedente As FunzioniListini.Scaglione = oFunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran,
                                                                                                                            rigaInternaTransito.Prodotto, Integer.Parse(Date.Now().ToString("yyyyMMdd")), rigaInternaTransito.QuantitaVendita,
                                                                                                                             rigaInternaTransito.Valuta, Cliente.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, Cliente.Codice, Cliente.ClienteFatturazione, Cliente.CategoriaAppartenenza,
                                                                                                                             Cliente.Consorzio, Cliente.Associazione, "", False, UltimoListino, "", rigaInternaTransito.UMVendita, rigaInternaTransito.ChiaveListino)


                        Dim provvigioneCapoZona As String = ""
                        Dim provvigioneAgente As String = ""
                        Dim provvigioneNegozio As String = ""

                        Dim ProvvigioneCapoZonaIstruzioneVendita As Decimal = 0
                        Dim ProvvigioneAgenteIstruzioneVendita As Decimal = 0
                        Dim ProvvigioneNegozioIstruzioneVendita As Decimal = 0


                        ' Lines with a coupon keep their stored nine discounts and shop
                        ' commission. They get the tier unit price as both price and sale price,
                        ' and the area-manager and agent codes and commissions are cleared.
                        ' ScontoNC, references, reference date and the net list price are written
                        ' as zero or empty, and the gift flag as False.
                        If rigaInternaTransito.Coupon <> 0 Then
                            If Not ModificaRigaOrdineVenditaInTransito(DBdata, DBdataTran, rigaInternaTransito.Chiave, rigaInternaTransito.Prodotto, rigaInternaTransito.DataConsegnaRichiesta,
                                                                       rigaInternaTransito.DataConsegnaConfermata, rigaInternaTransito.UnitaMisura, rigaInternaTransito.Quantita,
                                                                       ScaglionePrecedente.PrezzoUnitario, rigaInternaTransito.Sconto1, rigaInternaTransito.Sconto2,
                                                                       rigaInternaTransito.Sconto3, rigaInternaTransito.Sconto4, rigaInternaTransito.Sconto5, rigaInternaTransito.Sconto6, rigaInternaTransito.Sconto7, rigaInternaTransito.Sconto8, rigaInternaTransito.Sconto9,
                                                                       0, rigaInternaTransito.CodiceIva, "", 0, "", 0, "", 0, rigaInternaTransito.Negozio, rigaInternaTransito.ProvvigioneNegozio,
                                                                       rigaInternaTransito.Coupon, rigaInternaTransito.Commessa, rigaInternaTransito.GruppoImballi, False, rigaInternaTransito.DescrizioneProdotto,
                                                                       rigaInternaTransito.Promozione, rigaInternaTransito.UMVendita, rigaInternaTransito.QuantitaVendita, ScaglionePrecedente.PrezzoUnitario, rigaInternaTransito.ChiaveListino, 0) Then
                                Throw New Exception("impossibile modificare riga in transito")
                            End If
                        Else
                            ' For lines without a coupon, the three commission codes and rates are
                            ' filled in through the ByRef arguments from the tier and the
                            ' customer's financial attributes before the line is rewritten.
                            If Not oFunzioniListini.CalcolaProvvigioni(DBdata, DBdataTran, ScaglionePrecedente, Cliente, Cliente.AttributiFinanziari, provvigioneCapoZona, ProvvigioneCapoZonaIstruzioneVendita, provvigioneAgente, ProvvigioneAgenteIstruzioneVendita, provvigioneNegozio, ProvvigioneNegozioIstruzioneVendita) Then
                                Throw New Exception("er_CalcolaProvvigioni")
                            End If

                            ' The tier's discounts fill the nine slots in a fixed order: Sconto1
                            ' to Sconto3, then ScontoCateProd1 to 3, then ScontoIncondizionato1 to
                            ' 3. The line's own discounts are replaced, and references are cleared
                            ' as in the coupon branch.
                            If Not ModificaRigaOrdineVenditaInTransito(DBdata, DBdataTran, rigaInternaTransito.Chiave, rigaInternaTransito.Prodotto, rigaInternaTransito.DataConsegnaRichiesta,
                                                                       rigaInternaTransito.DataConsegnaConfermata, rigaInternaTransito.UnitaMisura, rigaInternaTransito.Quantita,
                                                                       ScaglionePrecedente.PrezzoUnitario, ScaglionePrecedente.Sconto1, ScaglionePrecedente.Sconto2,
                                                                       ScaglionePrecedente.Sconto3, ScaglionePrecedente.ScontoCateProd1, ScaglionePrecedente.ScontoCateProd2, ScaglionePrecedente.ScontoCateProd3,
                                                                       ScaglionePrecedente.ScontoIncondizionato1, ScaglionePrecedente.ScontoIncondizionato2, ScaglionePrecedente.ScontoIncondizionato3, 0,
                                                                       rigaInternaTransito.CodiceIva, "", 0, provvigioneCapoZona, ProvvigioneCapoZonaIstruzioneVendita, provvigioneAgente, ProvvigioneAgenteIstruzioneVendita,
                                                                       provvigioneNegozio, ProvvigioneNegozioIstruzioneVendita, rigaInternaTransito.Coupon, rigaInternaTransito.Commessa, rigaInternaTransito.GruppoImballi, False,
                                                                       rigaInternaTransito.DescrizioneProdotto, rigaInternaTransito.Promozione, rigaInternaTransito.UMVendita, rigaInternaTransito.QuantitaVendita, ScaglionePrecedente.PrezzoUnitario, rigaInternaTransito.ChiaveListino, 0) Then
                                Throw New Exception("impossibile modificare riga in transito")
                            End If
                        End If


                    End If


                Next

            End If

            ' An owner with no lines, or with only promotion lines, also returns True with nothing
            ' changed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Deletes one line in a transaction of its own. Either the notes, the reference and the line
    ''' are all removed, or none of them are.
    ''' </summary>
    Public Function EliminaRigaOrdineVenditaInTransito(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction

            If Not EliminaRigaOrdineVenditaInTransito(DBData, DBdataTran, Chiave) Then
                Throw New Exception("er_EliminaRigaOrdineVenditaInTransito_" & Chiave)
            End If

            DBdataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing when the connection failed to open, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the line with its notes, so that the object overload knows which note rows to delete.
    ''' </summary>
    Public Function EliminaRigaOrdineVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim oRiga = RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the line was not found, which is turned into a failure
            ' instead of a delete that would match nothing.
            If oRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito_" & ChiaveRiga)
            End If
            If Not EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, oRiga) Then
                Throw New Exception("er_EliminaRigaOrdineVenditaInTransito_" & ChiaveRiga)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the child rows before the line: first each note, then the reference row if there is
    ''' one, then the line itself. Any step that fails raises, so the rest is skipped.
    ''' </summary>
    Public Function EliminaRigaOrdineVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal RigaOrigine As RigaOrdineInTransito) As Boolean

        Try

            ' A line loaded without notes has ListaNote as Nothing, and then no note rows are
            ' deleted.
            If RigaOrigine.ListaNote IsNot Nothing Then
                ' rimuovo le note della riga
                For Each notaRiga As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, CInt(notaRiga.Chiave)) Then
                        Throw New Exception("er_EliminaNotaRigaInTransito_" & notaRiga.Chiave)
                    End If
                Next
            End If

            ' rimuovo eventuale articolazione della riga
            Dim oReferenza As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBdata, DBdataTran, RigaOrigine.Chiave)
            ' A reference key of zero or less means the line has none, so only a positive key
            ' leads to a delete.
            If oReferenza.Chiave > 0 AndAlso Not EliminaReferenzaRigaTransito(DBdata, DBdataTran, oReferenza.Chiave) Then
                Throw New Exception("er_EliminaReferenzaRigaTransito_" & RigaOrigine.Chiave)
            End If

            ' rimuovo la riga
            Dim SqlStr As New System.Collections.Specialized.StringCollection
            SqlStr.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' The delete must report exactly one row. Zero rows, for a key that no longer exists,
            ' counts as a failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_tran", SqlStr, True) <> 1 Then
                Throw New Exception("er_EliminaRigaOrdineVenditaInTransito")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Commits the update only if the transactional overload returns True, and rolls back on any
    ''' failure.
    ''' </summary>
    Public Function ModificaRigaOrdineVenditaInTransito(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal ChiaveCoupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction

            If Not ModificaRigaOrdineVenditaInTransito(DBData, DBdataTran, ChiaveRiga, CodiceProdotto, DataConsegnaRichiesta, DataConsegnaConfermata, UM, Quantita,
                                                  Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti,
                                                  Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, ChiaveCoupon, Commessa, GruppoImballi, Omaggio, DescProdotto,
                                                  Promozione, UMVendita, QuantitaVendita, PrezzoVendita, ChiaveListino, PrezzoNettoListino) Then

                Throw New Exception("er_ModificaRigaOrdineVenditaInTransito")
            End If

            DBdataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ModificaRigaOrdineVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal ChiaveCoupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Try
            ' The stored line is read first, since the line type is taken from the database and
            ' not from the caller.
            Dim oRigaOrd = RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A missing line fails here, before any UPDATE is attempted.
            If oRigaOrd.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito")
            End If
            ' modifico i dati della riga
            If Not ModificaRigaOrdineVenditaInTransito_Dati(DBdata, DBdataTran, ChiaveRiga, oRigaOrd.TipoRiga, CodiceProdotto, DataConsegnaRichiesta, DataConsegnaConfermata, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, ChiaveCoupon, Commessa, GruppoImballi, Omaggio, DescProdotto, Promozione, UMVendita, QuantitaVendita, PrezzoVendita, ChiaveListino, PrezzoNettoListino) Then
                Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito_Dati")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of one line with a single UPDATE and stamps PWDATA, PWUTENTE
    ''' and PWPROGRAMMA. SESSIONID, owner, customer and line type are not changed.
    ''' </summary>
    Private Function ModificaRigaOrdineVenditaInTransito_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal ChiaveCoupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Boolean
        Try
            ' Without a valid license, nothing is written and the method returns False.
            If Not Login.validLicense Then Throw New Exception("er_validlicense")

            ' Message and gift lines are always stored with quantity 1 whatever was passed. For
            ' example, 5 becomes 1. QTAVEN still receives QuantitaVendita unchanged.
            If TipoRiga = TipoRigaCicloAttivo.Messaggio OrElse TipoRiga = TipoRigaCicloAttivo.Omaggio Then
                Quantita = 1
            End If

            ' creo la query di modifica
            Dim SqlStr As String = "UPDATE dt_ordven_tran"
            SqlStr &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlStr &= " PWUTENTE='" & Login.Utente & "',"
            SqlStr &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SqlStr &= " DATACONSEGNARICHIESTA=" & DataConsegnaRichiesta & ","
            SqlStr &= " DATACONSEGNACONFERMATA=" & DataConsegnaConfermata & ","
            SqlStr &= " CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescProdotto & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " UM='" & Utility.ValidateString(UM & "", MatchType.WithoutQuote) & "',"
            ' Decimals are inlined as SQL literals: rounded to six places and any comma replaced
            ' by a dot, so a culture with a comma decimal separator still gives a valid number.
            ' For example, 1.23456789 is written as 1.234568.
            SqlStr &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(Riferimenti & "", MatchType.WithoutQuoteAndSpecialChars) & "',"
            ' CODICEIVA is the only value sent as a parameter. It is the single ? in the
            ' statement.
            SqlStr &= " CODICEIVA=?,"
            SqlStr &= " DATARIFERIMENTICLIENTE=" & DataRiferimenti & ","
            SqlStr &= " CAPOZONA='" & Utility.ValidateString(Capozona & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " AGENTE='" & Utility.ValidateString(Agente & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " NEGOZIO='" & Utility.ValidateString(Negozio & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " COUPON=" & ChiaveCoupon & ","
            SqlStr &= " COMMESSA='" & Utility.ValidateString(Commessa & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " GRUPPOIMBALLI='" & Utility.ValidateString(GruppoImballi & "", MatchType.WithoutQuote) & "',"
            SqlStr &= " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            SqlStr &= " PROMOZIONE=" & Promozione & ","
            SqlStr &= " UMVEN='" & Utility.ValidateString(UMVendita, MatchType.WithoutQuote) & "',"
            SqlStr &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SqlStr &= " CHIAVELISTINO=" & ChiaveListino & ","
            SqlStr &= " PRZNETTOLISTINO=" & Math.Round(PrezzoNettoListino, 6).ToString.Replace(",", ".")
            SqlStr &= " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As New OdbcCommand(SqlStr, DBdata, DBdataTran)
            ' ODBC binds by position, so the name given here has no effect. The value fills the
            ' single placeholder.
            DBCommand.Parameters.AddWithValue("@CODICEIVA", CodiceIva & "")
            ' Exactly one row must change. A missing key gives zero and fails.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaOrdineVenditaInTransito_Dati")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the same price-list key on every line listed in ChiaviRiga, a comma-separated list of
    ''' integer keys, inside the caller's transaction.
    ''' </summary>
    Public Function ModificaListinoOrdineVenditaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviRiga As String, ByVal ChiaveListino As Integer) As Boolean
        Try
            ' creo la query di modifica
            Dim SqlStr As String = "UPDATE dt_ordven_tran"
            SqlStr &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SqlStr &= " PWUTENTE='" & Login.Utente & "',"
            SqlStr &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SqlStr &= " CHIAVELISTINO=" & ChiaveListino
            Dim Chiavi As New System.Collections.Generic.List(Of Integer)
            Dim Segnaposti As New System.Collections.Generic.List(Of String)
            ' Each entry is trimmed and parsed. For example, "3, 7" gives keys 3 and 7 and the
            ' filter CHIAVE IN (?,?). A blank, Nothing or non-numeric entry makes Integer.Parse
            ' raise, and the method returns False without updating any line.
            For Each ParteChiave As String In (ChiaviRiga & "").Split(","c)
                Chiavi.Add(Integer.Parse(ParteChiave.Trim()))
                Segnaposti.Add("?")
            Next
            SqlStr &= " WHERE CHIAVE IN (" & String.Join(",", Segnaposti) & ")"
            Dim DBCommand As New OdbcCommand(SqlStr, DBdata, DBdataTran)
            For IndiceChiave As Integer = 0 To Chiavi.Count - 1
                ' The parameter names are ignored by ODBC. Values are bound in list order, which
                ' matches the order of the placeholders.
                DBCommand.Parameters.AddWithValue("@CHIAVE" & IndiceChiave, Chiavi(IndiceChiave))
            Next
            ' Only a negative count is treated as an error, so keys that match no line still
            ' return True.
            If DBCommand.ExecuteNonQuery() < 0 Then
                Throw New Exception("er_ModificalistinoOffertaVenditaInTransito_Dati_" & ChiaviRiga)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assigns the session's anonymous lines to the logged-in user's linked element in a
    ''' transaction of its own.
    ''' </summary>
    Public Function AssegnaElementoARigheInTransitoSenzaLogin(ByVal IDLoginOriginale As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction

            If Not AssegnaElementoARigheInTransitoSenzaLogin(DBData, DBdataTran, IDLoginOriginale) Then
                Throw New Exception("er_AssegnaElementoARigheInTransitoSenzaLogin")
            End If

            DBdataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs without a transaction. Nothing is passed for DBdataTran, so each statement commits on
    ''' its own.
    ''' </summary>
    Public Function AssegnaElementoARigheInTransitoSenzaLogin(ByRef DBdata As Odbc.OdbcConnection, ByVal IDLoginOriginale As String) As Boolean
        Try
            Return AssegnaElementoARigheInTransitoSenzaLogin(DBdata, Nothing, IDLoginOriginale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the element and the user from the current login.
    ''' </summary>
    Public Function AssegnaElementoARigheInTransitoSenzaLogin(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal IDLoginOriginale As String) As Boolean
        Try
            Return AssegnaElementoARigheInTransitoSenzaLogin(DBdata, DBdataTran, IDLoginOriginale, Login.ElementoCollegato, Login.Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the one-argument wrapper, but the element and user are given by the caller.
    ''' </summary>
    Public Function AssegnaElementoARigheInTransitoSenzaLogin(ByVal IDLoginOriginale As String, ByVal Elemento As String, ByVal Utente As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBdataTran = DBData.BeginTransaction

            If Not AssegnaElementoARigheInTransitoSenzaLogin(DBData, DBdataTran, IDLoginOriginale, Elemento, Utente) Then
                Throw New Exception("er_AssegnaElementoARigheInTransitoSenzaLogin")
            End If

            DBdataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the lines of session IDLoginOriginale that still have no owner and no element. It
    ''' reads their coupon and moves them to the customer, clearing SESSIONID so the lines then
    ''' belong to the owner, and then marks the coupon as used. All of this happens inside the
    ''' caller's transaction.
    ''' </summary>
    Public Function AssegnaElementoARigheInTransitoSenzaLogin(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal IDLoginOriginale As String, ByVal Elemento As String, ByVal Utente As String) As Boolean
        Try
            ' mi tengo il coupon
            Dim SqlStr = "SELECT COUPON FROM dt_ordven_tran WHERE UTENTEPROPRIETARIO='' AND ELEMENTO='' AND SESSIONID=?"
            Dim DBCom As OdbcCommand = New OdbcCommand(SqlStr, DBdata, DBdataTran)
            DBCom.Parameters.AddWithValue("@SESSIONID", IDLoginOriginale & "")
            ' ExecuteScalar returns only the first row's COUPON. With no matching line it returns
            ' Nothing, and appending "" turns that into "".
            Dim Valore As String = DBCom.ExecuteScalar() & ""

            ' aggiorno tutte le righe senza login
            SqlStr = "UPDATE dt_ordven_tran SET SESSIONID='',ELEMENTO=?,CLIENTEFATTURAZIONE=?,UTENTEPROPRIETARIO=? "
            Dim oFunzioniElementi As New FunzioniElementi(Login)
            ' recupero l'anagrafica del cliente
            Dim AnagraficaCliente = oFunzioniElementi.PrelevaAnagraficaElementi(Elemento, ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' The line VAT code is replaced with the customer's tax-liability code only when that
            ' code is not blank. Otherwise CODICEIVA is left as stored.
            If AnagraficaCliente.AttributiFinanziari.AssoggettamentoFiscale & "" <> "" Then
                SqlStr &= ",CODICEIVA=?"
            End If

            ' For this one company code, lines of a customer whose category is not PRIVATO also
            ' get causale V01.
            If Login.Azienda = "0000000015" AndAlso AnagraficaCliente.CategoriaAppartenenza <> "PRIVATO" Then
                SqlStr &= ",CAUSALE='V01' "
            End If

            SqlStr &= " WHERE UTENTEPROPRIETARIO='' AND ELEMENTO='' AND SESSIONID=?"

            ' The UPDATE is enlisted in the transaction only when one was passed.
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(SqlStr, DBdata)
            Else
                DBCom = New OdbcCommand(SqlStr, DBdata, DBdataTran)
            End If
            ' The values must follow the ? order in the statement: element, billing customer (the
            ' same element), owner, the optional VAT code, then session. The VAT condition repeats
            ' the one used when the SQL was built, so placeholders and values stay aligned.
            DBCom.Parameters.AddWithValue("@ELEMENTO", Elemento & "")
            DBCom.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", Elemento & "")
            DBCom.Parameters.AddWithValue("@UTENTEPROPRIETARIO", Utente & "")
            If AnagraficaCliente.AttributiFinanziari.AssoggettamentoFiscale & "" <> "" Then
                DBCom.Parameters.AddWithValue("@CODICEIVA", AnagraficaCliente.AttributiFinanziari.AssoggettamentoFiscale & "")
            End If
            DBCom.Parameters.AddWithValue("@SESSIONID", IDLoginOriginale & "")
            ' The number of rows updated is not checked, so a session with no anonymous lines
            ' still goes on to the coupon step.
            DBCom.ExecuteNonQuery()

            ' A coupon read as "" or "0" counts as none. Otherwise it is marked as used for the
            ' element, and a failure makes the whole method return False.
            If Valore <> "" AndAlso Valore <> "0" Then
                Dim oFunzioniCoupon As New FunzioniCoupon(Login)
                If Not oFunzioniCoupon.UtilizzaCoupon(DBdata, DBdataTran, Valore, Elemento, 0) Then
                    Throw New Exception("ER_UtilizzaCoupon")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


End Class
