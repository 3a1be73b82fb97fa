' Manages quantity tiers of per-category discounts in dt_scoxcatpr and copies product price-list
' rows in dt_listin_rows. Most operations come as a pair of overloads. The outer overload opens a
' connection from Login.DBAziendaString, starts a transaction, calls the inner overload, and
' commits or rolls back. The inner overload logs its own exceptions and returns False, so the
' outer one turns that False into a throw to reach its rollback path. Tier quantities are checked
' against the other tiers that share the same list key, category and validity range, and the VAT
' lookups forward with a Nothing transaction.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan
Imports ConvalidateSerialKey

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Returns "" when the quantity is acceptable, "at_quantitascaglionenonvalida" when it is not
    ''' above the other tiers of the same group, and "er_controlloquantitascaglione" when the check
    ''' itself fails. A ChiaveScaglione of 0 means a new tier, whose group is taken from the
    ''' existing row ChiaveRiga. A non-zero value means the existing tier is being edited.
    ''' </summary>
    Public Function ControllaQuantitaScaglioneScontiCategorieProdotti(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                                      ByVal ChiaveRiga As Integer,
                                                                      ByVal QuantitaScaglione As Decimal,
                                                                      Optional ByVal ChiaveScaglione As Integer = 0) _
                                                                      As String
        Try
            ' Selects the row that defines the group. For example, ChiaveScaglione=0 and
            ' ChiaveRiga=42 loads row 42, while ChiaveScaglione=7 loads tier 7 itself.
            Dim ChiaveScaglioneGiusta As Integer = IIf(ChiaveScaglione <> 0, ChiaveScaglione, ChiaveRiga)
            Dim Scaglione As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBdata, ChiaveScaglioneGiusta)
            Dim DaEffettuareControlli As Boolean = True
            ' An edit that keeps the tier's stored quantity skips the query entirely and is
            ' accepted. For example, tier 7 stored at 50 and saved again at 50 returns "" even if
            ' another tier holds 80.
            If ChiaveScaglione <> 0 AndAlso Scaglione.QuantitaScaglione = QuantitaScaglione Then
                DaEffettuareControlli = False
            End If
            If DaEffettuareControlli Then
                ' The group is the set of rows with the same list key, product category and
                ' validity bounds as the loaded tier.
                Dim stringaSQL As String = "SELECT QUANTITASCAGLIONE FROM dt_scoxcatpr" &
                                           " WHERE CHIAVELISTINO=" & Scaglione.ChiaveListino
                ' ODBC binds "?" placeholders by position, so the parameter added below must stay
                ' in the same order as the placeholders. A Nothing category is sent as "".
                stringaSQL &= " AND CATEGORIEPRODOTTO=?"
                stringaSQL &= " AND VALIDITADA=" & Scaglione.ValiditaDa
                stringaSQL &= " AND VALIDITAA=" & Scaglione.ValiditaA

                ' When editing, the tier's own row is left out, so its old quantity cannot block
                ' the new one.
                If ChiaveScaglione <> 0 Then
                    stringaSQL &= " AND CHIAVE<>" & ChiaveScaglione
                End If

                stringaSQL &= " ORDER BY QUANTITASCAGLIONE DESC"
                Dim MyOdbcCommand As New OdbcCommand(stringaSQL, DBdata)
                MyOdbcCommand.Parameters.AddWithValue("@CATEGORIEPRODOTTO", If(Scaglione.CategorieProdotto, ""))
                ' The query is sorted descending, so the scalar is the highest quantity among the
                ' other tiers. With no other tier the scalar is Nothing, and any quantity is then
                ' accepted.
                Dim RisultatoMassimo As Object = MyOdbcCommand.ExecuteScalar()
                ' Decimal.MinValue acts as the "no other tier" sentinel, so the strict comparison
                ' below can never reject in that case.
                Dim QuantitaMassimaPrecedente As Decimal = If(RisultatoMassimo Is Nothing OrElse IsDBNull(RisultatoMassimo), Decimal.MinValue, CType(RisultatoMassimo, Decimal))

                ' The new quantity must be strictly above the highest existing one. For example,
                ' with a highest tier of 100, entering 100 or 50 returns the warning key, while
                ' 120 passes with an empty string.
                If QuantitaMassimaPrecedente >= QuantitaScaglione Then
                    Return "at_quantitascaglionenonvalida"
                End If
            Else
                Return ""
            End If
            Return ""
        Catch ex As Exception
            ' The exception is logged with the current user, and a separate error key is returned
            ' so the caller can tell a failed check from a rejected quantity.
            Call Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloquantitascaglione"
        End Try
    End Function

    ''' <summary>
    ''' Adds a new tier in its own transaction to the group of the existing row ChiaveRiga. The
    ''' inner overload reports failure only through False, so the whole insert is rolled back in
    ''' that case.
    ''' </summary>
    Public Function InserisciScaglioneScontiCategorieProdotti(ByVal ChiaveRiga As Integer,
                                                              ByVal QuantitaScaglione As Decimal,
                                                              ByVal Sconto1 As Decimal,
                                                              ByVal Sconto2 As Decimal,
                                                              ByVal Sconto3 As Decimal) As Boolean

        ' The connection is created outside the Try so that Finally can always inspect and close
        ' it.
        Dim DBData As New OdbcConnection
        ' Starting as Nothing lets the Catch roll back only when BeginTransaction was actually
        ' reached.
        Dim DbTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbTran = DBData.BeginTransaction()

            ' The inner overload swallows its own exceptions, so its Boolean is the only failure
            ' signal. Throwing here routes a False result to the rollback in the Catch.
            If Not InserisciScaglioneScontiCategorieProdotti(DBData, DbTran, ChiaveRiga, QuantitaScaglione,
                                                             Sconto1, Sconto2, Sconto3) Then Throw New Exception("er_InserisciScaglioneScontiCategorieProdotti_" & ChiaveRiga)

            DbTran.Commit()
            ' The Finally block checks the connection state, so this close and the one there never
            ' both run.
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the reference row, finds the highest NUMEROSCAGLIONE in its group for the current
    ''' company, and inserts the new tier with the next number. The list key, category and validity
    ''' are copied from the reference row, and only quantity and discounts come from the arguments.
    ''' No quantity check is made here, so that is left to
    ''' ControllaQuantitaScaglioneScontiCategorieProdotti.
    ''' </summary>
    Public Function InserisciScaglioneScontiCategorieProdotti(ByRef DBdata As OdbcConnection,
                                                              ByRef DBdataTran As OdbcTransaction,
                                                              ByVal ChiaveRiga As Integer,
                                                              ByVal QuantitaScaglione As Decimal,
                                                              ByVal Sconto1 As Decimal,
                                                              ByVal Sconto2 As Decimal,
                                                              ByVal Sconto3 As Decimal) As Boolean
        Try
            Dim RigaListino As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBdata, DBdataTran, ChiaveRiga)
            Dim stringaSQL As String = "SELECT MAX(NUMEROSCAGLIONE) FROM dt_scoxcatpr" &
                                       " WHERE DITTA=?" &
                                       " AND CATEGORIEPRODOTTO=?" &
                                       " AND CHIAVELISTINO=" & RigaListino.ChiaveListino
            stringaSQL &= " AND VALIDITADA=" & RigaListino.ValiditaDa & " AND VALIDITAA=" & RigaListino.ValiditaA
            Dim myOdbcCommand As OdbcCommand = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            ' These parameters are added in the same order as the DITTA and CATEGORIEPRODOTTO
            ' placeholders in the query.
            myOdbcCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            myOdbcCommand.Parameters.AddWithValue("@CATEGORIEPRODOTTO", If(RigaListino.CategorieProdotto, ""))

            ' MAX over an empty group yields NULL, and concatenating with "" turns it into an
            ' empty string.
            Dim MaxNumScaglione As String = myOdbcCommand.ExecuteScalar & ""
            ' Numbering starts at 1 for an empty group. For example, existing tier numbers 1, 2
            ' and 3 give "3", so the new tier gets 4.
            Dim NuovoNumeroScaglione As Integer = 1
            If MaxNumScaglione <> "" Then
                NuovoNumeroScaglione = Integer.Parse(MaxNumScaglione) + 1
            End If
            ' A result of zero or below is treated as a failed insert. Throwing lets the Catch log
            ' it and return False, which makes the outer overload roll back.
            If InserisciRigaScontiCategorieProdotti_Dati(DBdata,
                                                         DBdataTran,
                                                         RigaListino.ChiaveListino,
                                                         RigaListino.CategorieProdotto,
                                                         RigaListino.ValiditaDa,
                                                         RigaListino.ValiditaA,
                                                         NuovoNumeroScaglione,
                                                         QuantitaScaglione,
                                                         Sconto1,
                                                         Sconto2,
                                                         Sconto3) <= 0 Then Throw New Exception("er_InserisciRiga_Dati")


            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one tier in its own transaction and commits only when the inner update reports
    ''' success.
    ''' </summary>
    Public Function ModificaScaglioneScontiCategorieProdotti(ByVal ChiaveScaglione As Integer,
                                                             ByVal QuantitaScaglione As Decimal,
                                                             ByVal Sconto1 As Decimal,
                                                             ByVal Sconto2 As Decimal,
                                                             ByVal Sconto3 As Decimal) As Boolean

        Dim DBData As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbTran = DBData.BeginTransaction()

            If Not ModificaScaglioneScontiCategorieProdotti(DBData, DbTran, ChiaveScaglione, QuantitaScaglione,
                                                             Sconto1, Sconto2, Sconto3) Then Throw New Exception("er_ModificaScaglioneScontiCategorieProdotti_" & ChiaveScaglione)

            DbTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the quantity and three discounts of one tier by key, and stamps PWDATA, PWUTENTE
    ''' and PWPROGRAMMA as audit fields. No group or quantity validation is done here.
    ''' </summary>
    Public Function ModificaScaglioneScontiCategorieProdotti(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal ChiaveScaglione As Integer,
                                                             ByVal QuantitaScaglione As Decimal,
                                                             ByVal Sconto1 As Decimal,
                                                             ByVal Sconto2 As Decimal,
                                                             ByVal Sconto3 As Decimal) As Boolean
        Try
            'Aggiorna il Record
            Dim stringaSQL As String = "UPDATE dt_scoxcatpr "
            stringaSQL = stringaSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            ' PWUTENTE and PWPROGRAMMA are the only bound values, and they must be added in this
            ' placeholder order.
            stringaSQL = stringaSQL & " PWUTENTE=?,"
            stringaSQL = stringaSQL & " PWPROGRAMMA=?,"

            ' Each number is rounded to 6 decimals and any comma is turned into a dot, so the SQL
            ' literal uses a dot regardless of the culture's decimal separator. For example,
            ' 12.3456789 becomes 12.345679, and under a comma culture "12,345679" becomes
            ' "12.345679".
            stringaSQL = stringaSQL & " QUANTITASCAGLIONE=" & Math.Round(QuantitaScaglione, 6).ToString().Replace(",", ".") & ","
            stringaSQL = stringaSQL & " SCONTO1=" & Math.Round(Sconto1, 6).ToString().Replace(",", ".") & ","
            stringaSQL = stringaSQL & " SCONTO2=" & Math.Round(Sconto2, 6).ToString().Replace(",", ".") & ","
            stringaSQL = stringaSQL & " SCONTO3=" & Math.Round(Sconto3, 6).ToString().Replace(",", ".")

            stringaSQL = stringaSQL & " WHERE CHIAVE=" & ChiaveScaglione

            Dim myOdbcCommand As OdbcCommand = New OdbcCommand(stringaSQL, DBdata, DBdataTran)
            myOdbcCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            myOdbcCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must change. A missing key (0 rows) or any other count raises, so
            ' the outer overload rolls back.
            If myOdbcCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaScaglione")
            End If

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one tier in its own transaction and rolls back unless exactly one row was removed.
    ''' </summary>
    Public Function EliminaScaglioneScontiCategorieProdotti(ByVal ChiaveScaglione As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbTran = DBData.BeginTransaction()

            If Not EliminaScaglioneScontiCategorieProdotti(DBData, DbTran, ChiaveScaglione) Then Throw New Exception("er_EliminaScaglioneScontiCategorieProdotti_" & ChiaveScaglione)

            DbTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions as a StringCollection of company and key, then hands them to
    ''' Utility.DeleteRecord. Any count other than one row deleted is a failure.
    ''' </summary>
    Public Function EliminaScaglioneScontiCategorieProdotti(ByRef DBdata As OdbcConnection,
                                                            ByRef DBdataTran As OdbcTransaction,
                                                            ByVal ChiaveScaglione As Integer) As Boolean

        Try

            Dim stringaWhere As New StringCollection
            stringaWhere.Add("DITTA='" & Login.Azienda & "'")
            stringaWhere.Add("CHIAVE='" & ChiaveScaglione & "'")

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_scoxcatpr", stringaWhere, True) <> 1 Then Throw New Exception("er_EliminaRiga")
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the price-list rows of one product to another product code inside a single
    ''' transaction, so a failure on any row rolls back every row already copied.
    ''' </summary>
    Public Function CopiaLisitniProdotto(ByVal CodiceProdottoOrigine As String,
                                         ByVal NuovoCodiceProdotto As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbTran = DBData.BeginTransaction()

            If Not CopiaLisitniProdotto(DBData, DbTran, CodiceProdottoOrigine, NuovoCodiceProdotto) Then Throw New Exception("er_CopiaLisitniProdotto")

            DbTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the origin product's rows that have no STATO and belong to the current company or to
    ''' no company. Each row is re-created under the new code with the same list, validity, tier,
    ''' price, discounts and commissions. Row notes and alternative commissions are then attached to
    ''' the new row's key.
    ''' </summary>
    Public Function CopiaLisitniProdotto(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal CodiceProdottoOrigine As String,
                                         ByVal NuovoCodiceProdotto As String) As Boolean
        Try

            'prendo le righe con il prodotto origine
            Dim SQLstring As String = "SELECT * FROM dt_listin_rows" &
                                      " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" &
                                      " AND (STATO IS NULL OR STATO='')" &
                                      " AND PRODOTTO='" & Utility.ValidateString(CodiceProdottoOrigine, TelnoVan.TelnoVan.MatchType.UserCode) & "'"
            ' The single "?" placeholder is the DITTA comparison.
            Dim cmd As New OdbcCommand(SQLstring, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim oda As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            oda.Fill(dt)

            'creo gli stessi listini ma con il nuovo codice
            For Each riga In dt.Rows
                ' The returned key of the new row is needed below to attach notes and alternative
                ' commissions. Zero or below means the insert failed.
                Dim ChiaveListinoRiga As Integer = InserisciRiga_Dati(DBdata,
                                                                      DBdataTran,
                                                                      riga("CHIAVELISTINO"),
                                                                      NuovoCodiceProdotto,
                                                                      riga("VALIDITADA"),
                                                                      riga("VALIDITAA"),
                                                                      riga("UNITAMISURA"),
                                                                      riga("NUMEROSCAGLIONE"),
                                                                      riga("QUANTITASCAGLIONE"),
                                                                      riga("PREZZOUNITARIO"),
                                                                      riga("SCONTO1"),
                                                                      riga("SCONTO2"),
                                                                      riga("SCONTO3"),
                                                                      riga("PROVVIGIONEAGENTE"),
                                                                      riga("PROVVIGIONECAPOZONA"),
                                                                      riga("PROVVIGIONENEGOZIO"),
                                                                      riga("SCONTOINCONDIZIONATO"),
                                                                      riga("NONCONSIDERARESCONTOINCONDIZIONATO"))
                If ChiaveListinoRiga <= 0 Then Throw New Exception("er_InserisciRiga_Dati")

                'copio le note di riga
                Dim NoteRiga As ArrayList = RecuperaNoteRigaListino(DBdata, DBdataTran, riga("CHIAVE"), FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                For Each CommentoRecord As FunzioniCommenti.Nota In NoteRiga
                    If Not InserisciNotaRiga(DBdata, DBdataTran, ChiaveListinoRiga, CommentoRecord.pa) Then Throw New Exception("er_InserisciNotaRiga")
                Next

                'copio le provvigioni alternative
                Dim ListaProvvAlternative As ArrayList = RecuperaProvvigioniAlternative(DBdata, DBdataTran, riga("CHIAVE"))

                ' Each alternative commission keeps the source row's list key but is linked to the
                ' newly created row. A non-positive key aborts the copy.
                For Each Provv As ProvvigioneRiga In ListaProvvAlternative
                    Dim ChiaveProvv As Integer = InserisciProvvigioneRiga(DBdata, DBdataTran, riga("CHIAVELISTINO"), ChiaveListinoRiga, Provv.Sconto, Provv.ProvvigioneAgente, Provv.ProvvigioneCapozona, Provv.ProvvigioneNegozio)
                    If ChiaveProvv <= 0 Then Throw New Exception("er_InserisciProvvigioneRiga")
                Next

            Next
            ' A source product with no matching rows skips the loop and still returns True.
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the grid realignment for one product inside a single transaction, so all deletions and
    ''' reinsertions across the grid products commit or roll back together.
    ''' </summary>
    Public Function RiallineaListiniProdDaGriglia(ByVal CodiceProdotto As String) As Boolean


        Dim DBData As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DbTran = DBData.BeginTransaction()

            If Not RiallineaListiniProdDaGriglia(DBData, DbTran, CodiceProdotto) Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")

            DbTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DbTran IsNot Nothing Then DbTran.Rollback()
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the product, and if it has a grid code, gathers every product sharing its CodiceParte1
    ''' and CodiceParte2 and realigns their price lists to this product's rows. A product with a
    ''' blank grid code makes no changes and still returns True.
    ''' </summary>
    Public Function RiallineaListiniProdDaGriglia(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal CodiceProdotto As String) As Boolean
        Try

            'prendo l'articolo
            Dim ObjF As New FunzioniProdotti(Login)
            ' The trailing False, False arguments are passed as they stand to PrelevaProdotto.
            Dim Prodotto As FunzioniProdotti.Prodotto = ObjF.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

            ' A returned code that differs from the requested one is taken to mean the product was
            ' not found.
            If Prodotto.Codice <> CodiceProdotto Then Throw New Exception("er_PrelevaProdotto")

            ' Concatenating "" lets a Nothing grid code count as blank.
            If (Prodotto.CodiceGriglia & "").Trim <> "" Then

                'PROCEDIAMO A CLONARE I LISTINI
                'prendo tutti i prodotti figli
                Dim ListaProdottiDaGriglia As ArrayList = ObjF.RecuperaListaProdottiDaCodiceParte(DBdata,
                                                                                                  DBdataTran,
                                                                                                  Prodotto.CodiceParte1,
                                                                                                  Prodotto.CodiceParte2)

                ' The gathered list may include this product itself, which the list overload
                ' skips.
                If Not RiallineaListiniProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, ListaProdottiDaGriglia) Then Throw New Exception("er_RiallineaLisitniProdDaGriglia")

            End If
            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Takes a snapshot of every price-list row of the source product, with no company or status
    ''' filter. For each other product in the list, it deletes all its rows and re-creates copies of
    ''' the snapshot under that product's code. Notes and alternative commissions are not copied
    ''' here.
    ''' </summary>
    Public Function RiallineaListiniProdDaGriglia(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal CodiceProdotto As String,
                                                  ByVal ListaProdottiDaGriglia As ArrayList) As Boolean


        Try

            'prendo i listini dell'articolo indicato
            Dim SQLString As String = "SELECT * FROM dt_listin_rows" &
                                      " WHERE PRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.UserCode) & "'"
            ' The source rows are read into memory before any deletion, so every grid product
            ' receives the same set of rows.
            Dim oda As New OdbcDataAdapter(New OdbcCommand(SQLString, DBdata, DBdataTran))
            Dim dt As New DataTable
            oda.Fill(dt)

            'aggiorno tutti gli altri articoli presenti in griglia
            For Each riga As FunzioniProdotti.Prodotto In ListaProdottiDaGriglia

                ' Without this check, the source product's own rows would be deleted and
                ' re-created with new keys.
                If riga.Codice <> CodiceProdotto Then
                    'cancello tutti i listini dell'articolo di griglia estratto
                    SQLString = "DELETE FROM dt_listin_rows" &
                                " WHERE PRODOTTO='" & Utility.ValidateString(riga.Codice, TelnoVan.TelnoVan.MatchType.UserCode) & "'"
                    Dim lcmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
                    ' Deleting zero rows is normal for a product with no price lists, so only a
                    ' negative count is treated as failure.
                    If lcmd.ExecuteNonQuery < 0 Then Throw New Exception("er_CopiaListino")
                    'creo gli stessi listini ma con il codice del prodotto di griglia
                    For Each riga2 In dt.Rows
                        ' Each re-created row keeps the list key, validity, tier and values of the
                        ' snapshot row. Only the product code changes.
                        If InserisciRiga_Dati(DBdata,
                                             DBdataTran,
                                             riga2("CHIAVELISTINO"),
                                             riga.Codice,
                                             riga2("VALIDITADA"),
                                             riga2("VALIDITAA"),
                                             riga2("UNITAMISURA"),
                                             riga2("NUMEROSCAGLIONE"),
                                             riga2("QUANTITASCAGLIONE"),
                                             riga2("PREZZOUNITARIO"),
                                             riga2("SCONTO1"),
                                             riga2("SCONTO2"),
                                             riga2("SCONTO3"),
                                             riga2("PROVVIGIONEAGENTE"),
                                             riga2("PROVVIGIONECAPOZONA"),
                                             riga2("PROVVIGIONENEGOZIO"),
                                             riga2("SCONTOINCONDIZIONATO"),
                                             riga2("NONCONSIDERARESCONTOINCONDIZIONATO")) <= 0 Then Throw New Exception("er_InserisciRiga_Dati")
                    Next
                End If


            Next

            Return True


        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and forwards with Nothing in the transaction
    ''' position. Any failure is logged and returns Nothing, so callers must test for Nothing.
    ''' </summary>
    Public Function RecuperaAssoggettamentoIva(ByVal CodiceElemento As String,
                                               ByVal CodiceProdotto As String,
                                               ByVal VoceDiSpesa As String,
                                               ByVal CodiceEsenzione As Integer,
                                               ByVal rigaOmaggio As Boolean,
                                               ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As FunzioniAnagrafiche.AssoggettamentoFiscale

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim RW As FunzioniAnagrafiche.AssoggettamentoFiscale = RecuperaAssoggettamentoIva(DBData,
                                                                                              Nothing,
                                                                                              CodiceElemento,
                                                                                              CodiceProdotto,
                                                                                              VoceDiSpesa,
                                                                                              CodiceEsenzione,
                                                                                              rigaOmaggio,
                                                                                              Ciclo)

            DBData.Close()
            Return RW

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards on the caller's connection with Nothing as the transaction. The optional defaults
    ''' give a sale cycle with no product, expense item or exemption.
    ''' </summary>
    Public Function RecuperaAssoggettamentoIva(ByRef DBdata As OdbcConnection,
                                               ByVal CodiceElemento As String,
                                               Optional ByVal CodiceProdotto As String = "",
                                               Optional ByVal VoceDiSpesa As String = "",
                                               Optional ByVal CodiceEsenzione As Integer = 0,
                                               Optional ByVal rigaOmaggio As Boolean = False,
                                               Optional ByVal Ciclo As FunzioniAnagrafiche.TipoCausale = FunzioniAnagrafiche.TipoCausale.Vendita) As FunzioniAnagrafiche.AssoggettamentoFiscale
        Try
            Dim RW As FunzioniAnagrafiche.AssoggettamentoFiscale = RecuperaAssoggettamentoIva(DBdata,
                                                                                              Nothing,
                                                                                              CodiceElemento,
                                                                                              CodiceProdotto,
                                                                                              VoceDiSpesa,
                                                                                              CodiceEsenzione,
                                                                                              rigaOmaggio,
                                                                                              Ciclo)
            Return RW
        Catch
            Return Nothing
        End Try
    End Function

End Class
