' Queries the dt_promo_dett promotion-detail table to find which campaign details apply to an
' element, to list the products under promotion, to check that a detail is unique within its
' campaign, and to work out the promotions for offers, offers in transit and orders. Most entry
' points come in layers: one opens and closes its own connection from Login.DBAziendaString, one
' takes an open OdbcConnection, and some also take an OdbcTransaction, with the simpler layers
' passing Nothing down to the fullest one. The detail queries share the company filter from
' Login.Azienda, an empty STATO, validity ranges, nation 0 or the given nation, and the targeting
' clause built by CreaWhereSqlDettaglio. Each method catches its own exceptions, logs them with
' Utility.LogRecord and returns Nothing or False, so callers detect failure by that value, and
' several of them turn it back into a thrown exception.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Math
Partial Public Class FunzioniCampagnePromozionali

#Region ""

#Region "Codice Vecchio"


    ''' <summary>
    ''' Returns one DettaglioCampagna per active detail row that targets the element, with its gift
    ''' items attached. It returns Nothing on any error, which the element-based overload below
    ''' checks for.
    ''' </summary>
    Function RecuperaPromozioniDisponibiliDettagli(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal ListeAppartenenza As String, _
                                                      ByVal CodiceElemento As String, ByVal ValiditaWeb As Boolean, ByVal Nazione As Integer, ByVal Validita As Integer, ByVal CodiceProdotto As String, ByVal Associazioni As String) As ArrayList
        Try

            ' ODBC binds "?" markers by position, and the "@P" names are ignored. Values must
            ' therefore be added here in the same order as their markers appear in StrSql: company
            ' first, then the optional product code.
            Dim MyParametri As New List(Of String)
            ' A detail counts as valid when Validita falls inside VALIDITADA..VALIDITAA inclusive.
            ' Rows with no company, or with the current company, both qualify.
            Dim StrSql As String = "SELECT * FROM dt_promo_dett WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) AND VALIDITADA<=" & Validita & " AND VALIDITAA>=" & Validita
            MyParametri.Add(If(Login.Azienda, ""))
            ' The web window is checked only on request, so a detail can be found here even when
            ' its web dates exclude Validita.
            If ValiditaWeb = True Then StrSql = StrSql & " AND VALIDITAWEBDA<=" & Validita & " AND VALIDITAWEBA>=" & Validita
            StrSql = StrSql & " AND (" & CreaWhereSqlDettaglio(TipoElemento, CodiceElemento, CategoriaElemento, ListeAppartenenza, Associazioni) & ")"
            ' A blank or Nothing product code adds no product filter, so every product for the
            ' element is returned.
            If If(CodiceProdotto, "").Trim <> "" Then
                StrSql &= " AND (CODICEPRODOTTO=?) "
                MyParametri.Add(CodiceProdotto)
            End If
            StrSql &= " AND (NAZIONE=0 OR NAZIONE=" & Nazione & ")"
            ' Within each detail key, the tiers are ordered with the largest quantity threshold
            ' first.
            StrSql &= " ORDER BY CHIAVEDETTAGLIO ASC,QUANTITASCAGLIONE DESC"
            Dim MyDa As New OdbcDataAdapter(StrSql, DBdata)
            For i As Integer = 0 To MyParametri.Count - 1
                MyDa.SelectCommand.Parameters.AddWithValue("@P" & i, MyParametri(i))
            Next
            Dim MyTab As New DataTable
            MyDa.Fill(MyTab)
            Dim MyEn As IEnumerator(Of DataRow) = MyTab.Rows.Cast(Of DataRow)().GetEnumerator()
            If MyEn Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)
            Dim MyArray As New ArrayList
            While MyEn.MoveNext
                ' Each row costs one extra query to load the gifts for its CHIAVE. Long result
                ' sets therefore mean one round trip per row.
                Dim MyArrayGadget As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, MyEn.Current("CHIAVE"))
                MyArray.Add(RiempiStrutturaDettaglioCampagna(MyEn, MyArrayGadget))
            End While
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Resolves the element's computed membership lists, then runs the query above for the given
    ''' date without the web window or a product filter. With SoloBase set, only first-tier details
    ''' are kept.
    ''' </summary>
    Function RecuperaPromozioniDisponibiliDettagli(ByRef DBdata As OdbcConnection, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, _
                         ByVal Data As Integer, Optional ByVal SoloBase As Boolean = False) As List(Of DettaglioCampagna)
        Try
            Dim MyArrayOneri As New List(Of FunzioniCampagnePromozionali.DettaglioCampagna)
            Dim Obj As New FunzioniElementi(Login)
            Dim MyArrayListe As ArrayList = Obj.RecuperaListeAppartenenzaCalcolate(DBdata, ObjElemento.Codice)
            ' A Nothing list result is treated as a failure here, while the offer methods below
            ' accept it and just use an empty list string.
            If MyArrayListe Is Nothing Then Throw New Exception("er_RecuperaListeAppartenenzaCalcolate_" & ObjElemento.Codice)
            ' Joining list ids such as 3 and 7 gives "3,7", the form CreaWhereSqlDettaglio
            ' receives for the membership clause.
            Dim ListeAppartenenza As String = String.Join(",", MyArrayListe.ToArray)

            Dim MyArray As ArrayList = RecuperaPromozioniDisponibiliDettagli(DBdata, ObjElemento.Tipo, ObjElemento.CategoriaAppartenenza, ListeAppartenenza, ObjElemento.Codice, False, ObjElemento.Nazione, Data, "", ObjElemento.Associazione)
            If MyArray Is Nothing Then Throw New Exception("er_RecuperaPromozioniDisponibiliDettagli_" & ObjElemento.Codice & "_" & Data)
            For Each MyCampagna As DettaglioCampagna In MyArray
                ' When SoloBase is False, every detail passes. Otherwise only those with
                ' NumeroScaglione = 1 are kept; for example, tiers 1, 2 and 3 of one detail reduce
                ' to tier 1.
                If SoloBase = False OrElse MyCampagna.NumeroScaglione = 1 Then MyArrayOneri.Add(MyCampagna)
            Next
            Return MyArrayOneri
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Opens a dedicated connection and runs the list query without a transaction. The Finally
    ''' block closes the connection if an exception left it open.
    ''' </summary>
    Function RecuperaListaProdottiConPromozioni(ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal ListeAppartenenza As String, ByVal CodiceElemento As String, ByVal Associazione As String, ByVal ValiditaWeb As Boolean, _
                                               ByVal Nazione As Integer, ByVal Validita As Integer, ByVal FiltraProdotti As String) As String
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            Dim MyRet As String = RecuperaListaProdottiConPromozioni(DBData, Nothing, TipoElemento, CategoriaElemento, ListeAppartenenza, CodiceElemento, Associazione, ValiditaWeb, Nazione, Validita, FiltraProdotti)
            ' Only Nothing signals a failure. An empty string is a valid result meaning no product
            ' matched.
            If MyRet Is Nothing Then Throw New Exception("er_RecuperaListaProdottiConPromozioni")
            DBData.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function




    ''' <summary>
    ''' This overload reuses the caller's open connection and passes Nothing as the transaction.
    ''' </summary>
    Function RecuperaListaProdottiConPromozioni(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CategoriaElemento As String, _
                                 ByVal ListeAppartenenza As String, ByVal CodiceElemento As String, ByVal Associazione As String, ByVal ValiditaWeb As Boolean, _
                                 ByVal Nazione As Integer, ByVal Validita As Integer, ByVal FiltraProdotti As String) As String
        Try
            Return RecuperaListaProdottiConPromozioni(DBdata, Nothing, TipoElemento, CategoriaElemento, ListeAppartenenza, CodiceElemento, Associazione, ValiditaWeb, Nazione, Validita, FiltraProdotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds a comma-separated list of the distinct product codes that have an active detail
    ''' targeting the element, optionally restricted to FiltraProdotti.
    ''' </summary>
    Function RecuperaListaProdottiConPromozioni(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal CategoriaElemento As String, _
                                   ByVal ListeAppartenenza As String, ByVal CodiceElemento As String, ByVal Associazione As String, ByVal ValiditaWeb As Boolean, _
                                   ByVal Nazione As Integer, ByVal Validita As Integer, ByVal FiltraProdotti As String) As String
        Try
            Dim MyCmd As New OdbcCommand("", DBdata, DBDataTran)
            Dim StrSql As String = "SELECT DISTINCT CODICEPRODOTTO FROM dt_promo_dett WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) AND VALIDITADA<=" & Validita & " AND VALIDITAA>=" & Validita
            ' The company value must be the first parameter, because its marker comes first in the
            ' SQL text. The product markers are appended later, after the targeting clause.
            MyCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If ValiditaWeb = True Then StrSql = StrSql & " AND VALIDITAWEBDA<=" & Validita & " AND VALIDITAWEBA>=" & Validita
            StrSql = StrSql & " AND (" & CreaWhereSqlDettaglio(TipoElemento, CodiceElemento, CategoriaElemento, ListeAppartenenza, Associazione) & ")"
            ' FiltraProdotti such as "P1,P2" becomes IN (?,?) with P1 and P2 bound in order. Codes
            ' are bound exactly as split, without trimming, so spaces around the commas would
            ' become part of the value.
            If If(FiltraProdotti, "").Trim <> "" Then
                Dim MyProdotti As String() = FiltraProdotti.Split(","c)
                For i As Integer = 0 To MyProdotti.Length - 1
                    MyCmd.Parameters.AddWithValue("@PRODOTTO" & i, MyProdotti(i))
                Next
                StrSql &= " AND (CODICEPRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", MyProdotti.Length)) & ")) "
            End If
            StrSql = StrSql & " AND (NAZIONE=0 OR NAZIONE=" & Nazione & ")"
            MyCmd.CommandText = StrSql
            Dim MyRet As String = ""
            Dim MyReadr As IDataReader = MyCmd.ExecuteReader
            ' Each code is appended with a trailing comma. Rows A and B give "A,B,", which TrimEnd
            ' reduces to "A,B"; with no rows the result stays "".
            While MyReadr.Read
                MyRet &= MyReadr("CODICEPRODOTTO") & ","
            End While
            MyReadr.Close()
            MyRet = MyRet.TrimEnd(",")
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no other active detail in the same campaign targets the same elements for
    ''' the same product. Because errors also return False, a failure reads the same as a duplicate.
    ''' </summary>
    Function ControllaUnivocitaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByVal Dettaglio As DettaglioCampagna) As Boolean
        Try
            Return ControllaUnivocitaDettaglioCampagna(DBdata, Nothing, Dettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    Function ControllaUnivocitaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal Dettaglio As DettaglioCampagna) As Boolean
        Try
            ' The detail's fields are mapped to the positional overload in this order: categories,
            ' lists (ListaElementi), entity codes, product, associations.
            Dim Ret As Boolean = ControllaUnivocitaDettaglioCampagna(DBdata, DBDataTran, Dettaglio.ChiaveCampagna, Dettaglio.TipoEntita, Dettaglio.StrCategorieElemento, Dettaglio.ListaElementi, Dettaglio.StrCodiciEntita, Dettaglio.CodiceProdotto, Dettaglio.StrAssociazioni)
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Function ControllaUnivocitaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByVal ChiaveCampagna As Integer, _
                                                 ByVal TipoElemento As String, ByVal CategorieElemento As String, ByVal ListeAppartenenza As String, ByVal CodiciElemento As String, ByVal CodiceProdotto As String, _
                                                 ByVal Associazione As String) As Boolean
        Try
            Return ControllaUnivocitaDettaglioCampagna(DBdata, Nothing, ChiaveCampagna, TipoElemento, CategorieElemento, ListeAppartenenza, CodiciElemento, CodiceProdotto, Associazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Counts active details of the campaign for the same company, targeting clause and product.
    ''' The check ignores validity dates and nation, so details with different periods still
    ''' collide.
    ''' </summary>
    Function ControllaUnivocitaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveCampagna As Integer, _
                                                ByVal TipoElemento As String, ByVal CategorieElemento As String, ByVal ListeAppartenenza As String, ByVal CodiciElemento As String, ByVal CodiceProdotto As String, _
                                                ByVal Associazione As String) As Boolean
        Try
            ' Parameter order matters again here: DITTA is bound first and CODICEPRODOTTO second,
            ' matching the order of their markers in the final text.
            Dim StrSql As String = "SELECT COUNT(*) FROM dt_promo_dett WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO='' OR STATO IS NULL) "
            StrSql = StrSql & " AND (" & CreaWhereSqlDettaglio(TipoElemento, CodiciElemento, CategorieElemento, ListeAppartenenza, Associazione) & ")"
            StrSql = StrSql & " AND CHIAVECAMPAGNA=" & ChiaveCampagna
            StrSql = StrSql & " AND CODICEPRODOTTO=? "
            Dim MyCmd As New OdbcCommand(StrSql, DBdata, DBDataTran)
            MyCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A Nothing product is bound as an empty string, so it only matches details whose
            ' CODICEPRODOTTO is empty.
            MyCmd.Parameters.AddWithValue("@CODICEPRODOTTO", If(CodiceProdotto, ""))
            ' A count of zero means the combination is free.
            Return MyCmd.ExecuteScalar = 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks one random active campaign that targets the element by type, code, category, list or
    ''' association, skipping the excluded campaigns, and returns it as a full CampagnaPromozionale.
    ''' </summary>
    <Obsolete("Sembra non usata")> _
    Function RecuperaPromozioniDisponibiliRandom(ByRef DBdata As OdbcConnection, ByVal TipoElemento As String, ByVal CategoriaElemento As String, ByVal ListeAppartenenza As String, _
                                                 ByVal CodiceElemento As String, ByVal CampagnaDaEscludere As String, ByVal ValiditaWeb As Boolean, ByVal Nazione As Integer, ByVal Associazione As String) As ArrayList
        Try
            Dim MyArrayCampagneCoinvolte As New ArrayList
            Dim Obj As New FunzioniElementi(Login)
            Dim MyParametri As New List(Of String)

            ' Validity is measured against today's date formatted as yyyyMMdd, the same form that
            ' the Validita parameters take elsewhere in this file.
            Dim StrSql As String = "SELECT * FROM dt_promo_dett WHERE (STATO='' OR STATO IS NULL) AND VALIDITADA<=" & DateTime.Now.ToString("yyyyMMdd") & " AND VALIDITAA >=" & DateTime.Now.ToString("yyyyMMdd")
            If ValiditaWeb = True Then StrSql = StrSql & " AND VALIDITAWEBDA<=" & DateTime.Now.ToString("yyyyMMdd") & " AND VALIDITAWEBA >=" & DateTime.Now.ToString("yyyyMMdd")
            ' The type-wide match applies only to details whose other targeting columns are all
            ' empty, so a detail aimed at a specific code, category, list or association is never
            ' picked up through the type alone.
            StrSql = StrSql & " AND ((TIPOENTITA =? AND CODICEENTITA='' AND CATEGORIAELEMENTO='' AND LISTAELEMENTI=0 AND ASSOCIAZIONI = '') "
            MyParametri.Add(If(TipoElemento, ""))

            ' Codes are matched inside comma-separated columns by wrapping both sides in commas.
            ' For example, CODICEENTITA "A1,B2" becomes ",A1,B2," and matches code "B2" through
            ' LIKE "%,B2,%", but not "B".
            If CodiceElemento <> "" Then
                StrSql = StrSql & " OR (TIPOENTITA ='' AND CONCAT(',',CODICEENTITA,',') LIKE CONCAT('%,',?,',%') AND CATEGORIAELEMENTO='' AND LISTAELEMENTI=0 AND ASSOCIAZIONI = '')"
                MyParametri.Add(CodiceElemento)
            End If
            If CategoriaElemento <> "" Then
                StrSql = StrSql & " OR (TIPOENTITA ='' AND CONCAT(',',CATEGORIAELEMENTO,',') LIKE CONCAT('%,',?,',%') AND CODICEENTITA='' AND LISTAELEMENTI=0 AND ASSOCIAZIONI = '')"
                MyParametri.Add(CategoriaElemento)
            End If
            ' List ids are written into the SQL as they are, so ListeAppartenenza must already be
            ' a comma-separated list of numbers.
            If ListeAppartenenza.Length > 0 Then StrSql = StrSql & " OR (TIPOENTITA='' AND CATEGORIAELEMENTO='' AND CODICEENTITA='' AND LISTAELEMENTI IN (" & ListeAppartenenza & ") AND ASSOCIAZIONI = '')"
            If Associazione <> "" Then
                StrSql = StrSql & " OR (TIPOENTITA ='' AND CATEGORIAELEMENTO = '' AND CODICEENTITA='' AND LISTAELEMENTI=0 AND CONCAT(',',ASSOCIAZIONI,',') LIKE CONCAT('%,',?,',%'))"
                MyParametri.Add(Associazione)
            End If

            StrSql = StrSql & ")"

            ' An empty CampagnaDaEscludere still splits into one element. That produces one NOT IN
            ' marker bound to an empty value.
            Dim MyCampagneEscluse As String() = CampagnaDaEscludere.Split(","c)
            StrSql = StrSql & " AND CHIAVECAMPAGNA NOT IN (" & String.Join(",", Enumerable.Repeat("?", MyCampagneEscluse.Length)) & ")"
            MyParametri.AddRange(MyCampagneEscluse)
            StrSql = StrSql & " AND (NAZIONE=0 OR NAZIONE=" & Nazione & ")"
            ' ORDER BY Rand() with LIMIT 0,1 is MySQL-style syntax and returns at most one row, so
            ' the result holds zero or one campaign.
            StrSql = StrSql & "  ORDER BY Rand() limit 0,1" 'prende solo la prima campagna
            Dim MyDa As New OdbcDataAdapter(StrSql, DBdata)
            For i As Integer = 0 To MyParametri.Count - 1
                MyDa.SelectCommand.Parameters.AddWithValue("@P" & i, MyParametri(i))
            Next
            Dim MyTab As New DataTable
            MyDa.Fill(MyTab)
            Dim MyReadr As IDataReader = MyTab.CreateDataReader
            While MyReadr.Read
                ' The Contains check keeps each CHIAVECAMPAGNA only once before the campaigns are
                ' loaded.
                If MyArrayCampagneCoinvolte.Contains(MyReadr("CHIAVECAMPAGNA")) = False Then MyArrayCampagneCoinvolte.Add(MyReadr("CHIAVECAMPAGNA"))
            End While
            Dim MyArray As New ArrayList
            For Each ChiaveCampagna As Integer In MyArrayCampagneCoinvolte
                Dim MyCampagna As CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, ChiaveCampagna, True)
                MyArray.Add(MyCampagna)
            Next
            MyReadr.Close()
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the connection-based overload and always closes
    ''' the connection, even on error.
    ''' </summary>
    Function RecuperaPromozioniSuOfferta(ByVal ChiaveOfferta As Integer) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyRet As ArrayList = RecuperaPromozioniSuOfferta(DBdata, ChiaveOfferta)
            DBdata.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the offer header, then gets the customer's campaigns using the offer's original holder
    ''' and the offer date, not today's date.
    ''' </summary>
    Function RecuperaPromozioniSuOfferta(ByRef DBdata As OdbcConnection, ByVal ChiaveOfferta As Integer) As ArrayList
        Try
            Dim Obj As New FunzioniOfferteVendita(Login)
            Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = Obj.RecuperaTestataOffertaVendita(DBdata, ChiaveOfferta)
            Dim MyArray As ArrayList = RecuperaCampagnePromozioniClienteAllaData(DBdata, Testata.IntestatarioOriginale, Testata.DataOfferta)
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    Function RecuperaPromozioniSuTransitoOfferte(ByVal CodiceCliente As String) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyRet As ArrayList = RecuperaPromozioniSuTransitoOfferte(DBdata, CodiceCliente)
            DBdata.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Offers in transit have no header date, so the campaigns are evaluated at today's date,
    ''' formatted as yyyyMMdd.
    ''' </summary>
    Function RecuperaPromozioniSuTransitoOfferte(ByRef DBdata As OdbcConnection, ByVal CodiceCliente As String) As ArrayList
        Try
            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, CodiceCliente, DateTime.Now.ToString("yyyyMMdd"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a dedicated connection for the offer-level evaluation. The two hashtables are passed
    ''' ByRef and filled by the inner call.
    ''' </summary>
    Function RecuperaPromozioniDaApplicareSuOfferta(ByVal ChiaveOfferta As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyRet As Boolean = RecuperaPromozioniDaApplicareSuOfferta(DBdata, ChiaveOfferta, HashDettagli, HashDettagliNonAppl)
            DBdata.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Loads the offer header, the customer's record and membership lists, then evaluates every
    ''' offer row against the customer's campaigns, collecting the results into HashDettagli and
    ''' HashDettagliNonAppl.
    ''' </summary>
    Function RecuperaPromozioniDaApplicareSuOfferta(ByRef DBdata As OdbcConnection, ByVal ChiaveOfferta As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim Obj As New FunzioniOfferteVendita(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = Obj.RecuperaTestataOffertaVendita(DBdata, ChiaveOfferta)
            Dim ObjCliente As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBdata, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            Dim ListeAppartenenza As String = ""
            Dim MyArrayListe As ArrayList = ObjFunzioniElementi.RecuperaListeAppartenenzaCalcolate(DBdata, ObjCliente.Codice)
            ' A missing list result leaves ListeAppartenenza empty instead of failing, so
            ' evaluation continues without list-based targeting.
            If MyArrayListe IsNot Nothing Then ListeAppartenenza = String.Join(",", MyArrayListe.ToArray)
            Dim MyArrayPromozioniDaApplicare As New ArrayList
            Dim MyArrayRighePromo As ArrayList = Obj.RecuperaRigheOffertaVendita(DBdata, ChiaveOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
            ' The same two hashtables are passed for every row, so their entries accumulate across
            ' the whole offer. If a later row fails, entries from earlier rows stay in them even
            ' though the method returns False.
            For Each MyRiga As FunzioniOfferteVendita.RigaOfferta In MyArrayRighePromo
                ' Only rows whose Promozione is 0 are evaluated.
                If MyRiga.Promozione <> 0 Then Continue For
                If RecuperaCampagnePromozioniDaApplicare(DBdata, ObjCliente, ListeAppartenenza, MyRiga, MyRiga.Quantita, MyRiga.Prodotto, HashDettagli, HashDettagliNonAppl) = False Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same flow as the offer version, for rows in transit: the rows are identified by customer,
    ''' sale reason and price list, not by an offer key.
    ''' </summary>
    Function RecuperaPromozioniDaApplicareSuTransitoOfferte(ByVal CodiceCliente As String, ByVal CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable, ByVal ChiaveListino As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyRet As Boolean = RecuperaPromozioniDaApplicareSuTransitoOfferte(DBdata, CodiceCliente, CausaleVendita, HashDettagli, HashDettagliNonAppl, ChiaveListino)
            DBdata.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' The customer code is used directly, with no offer header read, and the price list key
    ''' selects which rows in transit are loaded.
    ''' </summary>
    Function RecuperaPromozioniDaApplicareSuTransitoOfferte(ByRef DBdata As OdbcConnection, ByVal CodiceCliente As String, ByVal CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable, ByVal ChiaveListino As Integer) As Boolean
        Try
            Dim Obj As New FunzioniOfferteVendita(Login)
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjCliente As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBdata, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            Dim ListeAppartenenza As String = ""
            Dim MyArrayListe As ArrayList = ObjFunzioniElementi.RecuperaListeAppartenenzaCalcolate(DBdata, ObjCliente.Codice)
            If MyArrayListe IsNot Nothing Then ListeAppartenenza = String.Join(",", MyArrayListe.ToArray)
            Dim MyArrayPromozioniDaApplicare As New ArrayList
            Dim MyArrayRighePromo As ArrayList = Obj.RecuperaRigheOffertaVenditeInTransito(DBdata, CodiceCliente, CausaleVendita, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, ChiaveListino, 1)
            For Each MyRiga As FunzioniOfferteVendita.RigaOffertaInTransito In MyArrayRighePromo
                ' As with saved offers, rows with a nonzero Promozione are skipped, and one
                ' failing row aborts the whole evaluation with False.
                If MyRiga.Promozione <> 0 Then Continue For
                If RecuperaCampagnePromozioniDaApplicare(DBdata, ObjCliente, ListeAppartenenza, MyRiga, MyRiga.Quantita, MyRiga.Prodotto, HashDettagli, HashDettagliNonAppl) = False Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection, delegates to the connection-based order overload, and closes
    ''' the connection in Finally if an error left it open.
    ''' </summary>
    Function RecuperaPromozioniSuOrdine(ByVal ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Dim MyRet As ArrayList = RecuperaPromozioniSuOrdine(DBdata, ChiaveOrdine)
            DBdata.Close()
            Return MyRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region
End Class
