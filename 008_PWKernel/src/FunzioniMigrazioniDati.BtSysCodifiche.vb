' Translates cell values from imported data into the application's own codes for units of measure,
' delivery and shipping modes, document reasons and product types, and computes a chargeable wait
' from two clock times. Each translator appends an empty string before trimming, so Nothing is
' treated like an empty cell, and returns an empty string or a default code for unmatched values.
' BTSYS_ConvertiUM rescales a row's quantity into a product's unit. BTSYS_ConfermaSingolaBolla
' wraps the confirmation of one delivery note in its own connections and transaction.
Imports System.Data.Odbc

Partial Public Class FunzioniMigrazioniDati

    ''' <summary>
    ''' Only codes 2, 3, 4 and 7 are recognised, so for example "1" or "KG" yields an empty string.
    ''' </summary>
    Public Function DE_CodificaUM(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString.ToUpper
                Case "2"
                    Return "LT"
                Case "3"
                    Return "KG"
                Case "4"
                    Return "T"
                Case "7"
                    Return "MC"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses a different code table: here 1 is KG and 2 is L. The text codes MTQ, KM and PZ are also
    ''' accepted after upper-casing, so "pz" gives NR.
    ''' </summary>
    Public Function BTWIN_CodificaUM(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString.ToUpper
                Case "1"
                    Return "KG"
                Case "2"
                    Return "L"
                Case "3", "7"
                    Return "MC"
                Case "4"
                    Return "T"
                Case "5"
                    Return "NR"
                Case "6"
                    Return "%"
                Case "8"
                    Return "M"
                Case "9"
                    Return "H"
                Case "10"
                    Return "Q"
                Case "MTQ"
                    Return "MC"
                Case "KM"
                    Return "KM"
                Case "PZ"
                    Return "NR"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same table as BTWIN_CodificaUM except that 4 and 5 are swapped: 4 gives NR and 5 gives T.
    ''' </summary>
    Public Function BTSYS_CodificaUM(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString.ToUpper
                Case "1"
                    Return "KG"
                Case "2"
                    Return "L"
                Case "3", "7"
                    Return "MC"
                Case "4"
                    Return "NR"
                Case "5"
                    Return "T"
                Case "6"
                    Return "%"
                Case "8"
                    Return "M"
                Case "9"
                    Return "H"
                Case "10"
                    Return "Q"
                Case "MTQ"
                    Return "MC"
                Case "KM"
                    Return "KM"
                Case "PZ"
                    Return "NR"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Only 0 and 1 are mapped; every other value, including an empty cell, gives an empty string.
    ''' </summary>
    Public Function BTSYS_CodificaModCons(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString
                Case "0"
                    Return "C01"
                Case "1"
                    Return "C02"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Accepts either the numeric code or the text label. Labels are compared case-sensitively
    ''' because there is no ToUpper, so "vettore" returns an empty string.
    ''' </summary>
    Public Function BTSYS_CodificaModSped(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString
                Case "0", "Vettore"
                    Return "S01"
                Case "1", "Destinatario"
                    Return "S02"
                Case "2", "Mittente"
                    Return "S03"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The result depends only on Impianto. Any plant not listed, including an empty one, gets
    ''' FD01; an empty string is returned only when an exception occurs.
    ''' </summary>
    Public Function BTSYS_CodificaCausale(ByVal ValoreCella As String, ByVal Impianto As String) As String
        Try
            Select Case (Impianto & "").Trim.ToString
                Case "1A", "1B"
                    Return "FDVE"
                Case "2A", "2B"
                    Return "FDGR"
                Case "3A", "3B", "MO"
                    Return "FDMO"
                Case "4"
                    Return "FDCH"
                Case "5"
                    Return "FDGA"
                Case "0000C189"
                    Return "FDVA"
                Case "IBL3"
                    Return "FDVS"
                Case "6"
                    Return "FDCM"
                Case Else
                    Return "FD01"
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Keyed on the same plant codes as BTSYS_CodificaCausale, but 6 gives ACI and there is no
    ''' entry for 0000C189 or IBL3, so those fall to A01.
    ''' </summary>
    Public Function BTSYS_CodificaCausaleAcq(ByVal ValoreCella As String, ByVal Impianto As String) As String
        Try
            Select Case (Impianto & "").Trim.ToString
                Case "1A", "1B"
                    Return "AVE"
                Case "2A", "2B"
                    Return "AGR"
                Case "3A", "3B", "MO"
                    Return "AMO"
                Case "4"
                    Return "ACH"
                Case "5"
                    Return "AGA"
                Case "6"
                    Return "ACI"
                Case Else
                    Return "A01"
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps product-type numbers 1 to 17 to short codes; anything else, such as 0 or 18, returns an
    ''' empty string.
    ''' </summary>
    Public Function BTSYS_CodificaTipoProd(ByVal ValoreCella As String) As String
        Try
            Select Case (ValoreCella & "").Trim.ToString
                Case "1"
                    Return "AGG"
                Case "2"
                    Return "CEM"
                Case "3"
                    Return "H2O"
                Case "4"
                    Return "ADD"
                Case "5"
                    Return "GH"
                Case "6"
                    Return "FIB"
                Case "7"
                    Return "PER"
                Case "8"
                    Return "ARG"
                Case "9"
                    Return "POL"
                Case "10"
                    Return "OSS"
                Case "11"
                    Return "CHT"
                Case "12"
                    Return "AC"
                Case "13"
                    Return "COL"
                Case "14"
                    Return "T14"
                Case "15"
                    Return "T15"
                Case "16"
                    Return "MAN"
                Case "17"
                    Return "SER"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns an error fragment ending in a comma, or an empty string on success, and reports the
    ''' chargeable wait in minutes through Sosta. If TimeSpan.Parse fails, the error text is
    ''' returned and Sosta keeps the value it had on entry.
    ''' </summary>
    Public Function BTSys_CalcolaSosta(ByVal OraFineScarico As String, ByVal OraArrivoCantiere As String, ByRef Sosta As Int32) As String
        Try
            Dim ArrivoCantiere As New TimeSpan
            Dim FineScarico As New TimeSpan

            ' 00:00:00 marks a missing time. The wait is computed only when both the arrival time
            ' and the unloading end time are present.
            If OraArrivoCantiere.Trim <> "00:00:00" Then
                ArrivoCantiere = TimeSpan.Parse(OraArrivoCantiere)
                If OraFineScarico.Trim <> "00:00:00" Then 'arrivo normale
                    FineScarico = TimeSpan.Parse(OraFineScarico)
                    ' Example: arrival 10:00:00 and end 11:30:00 give 90 minutes. CInt rounds
                    ' fractional minutes to a whole number.
                    Sosta = CInt(FineScarico.Subtract(ArrivoCantiere).TotalMinutes)
                Else 'arrivo ma non scarico->non ho comunque sosta
                    Sosta = 0
                    Return "sosta non valida,"
                End If
            Else
                ' Reached only when the arrival time is missing. If both times are missing there
                ' is no wait and no error, while an unloading time without an arrival time is an
                ' error.
                If OraArrivoCantiere.Trim = "00:00:00" AndAlso OraFineScarico.Trim = "00:00:00" Then 'non ho orario di arrivo in cantiere -> sosta 0
                    Sosta = 0
                Else 'non ho orario arrivo in cantiere ma ho quello fine scarico
                    Sosta = 0
                    Return "sosta non valida,"
                End If
            End If

            ' The first 60 minutes are free, so 90 becomes 30. Anything under 60, including a
            ' negative value when the end precedes the arrival, becomes 0.
            If Sosta >= 60 Then
                Sosta = Sosta - 60
            Else
                Sosta = 0
            End If
            Return ""
        Catch ex As Exception
            Return "sosta non valida,"
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the row already has the product's unit among kg, t and q, or when a
    ''' conversion was applied. It returns False when no rule matches, or when an error occurs,
    ''' which is logged.
    ''' </summary>
    Public Function BTSYS_ConvertiUM(ByRef ObjRiga As BTSYS_RigaDaIns, ByVal ObjProd As FunzioniProdotti.Prodotto) As Boolean
        Try
            Dim tmpQta As Decimal = ObjRiga.Quantita
            Dim UMConvert As Boolean = False

            ' Weight units are handled directly: 1 t = 10 q = 1000 kg. For example, 2500 kg for a
            ' product sold in t becomes 2.5 t. tmpQta holds the original quantity so that each
            ' branch scales the unchanged value.
            Select Case (ObjRiga.UM & "").Trim.ToLower
                Case "kg"
                    Select Case (ObjProd.UnitaMisura & "").Trim.ToLower
                        Case "kg"
                            Return True
                        Case "t"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta / 1000
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                        Case "q"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta / 100
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                    End Select
                Case "t"
                    Select Case (ObjProd.UnitaMisura & "").Trim.ToLower
                        Case "kg"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta * 1000
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                        Case "t"
                            Return True
                        Case "q"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta * 10
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                    End Select
                Case "q"
                    Select Case (ObjProd.UnitaMisura & "").Trim.ToLower
                        Case "kg"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta * 100
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                        Case "t"
                            UMConvert = True
                            ObjRiga.Quantita = tmpQta / 10
                            ObjRiga.UM = (ObjProd.UnitaMisura & "")
                        Case "q"
                            Return True
                    End Select
            End Select

            ' For other units, the quantity is converted only if the row's trimmed unit exactly
            ' matches the product's technical unit and a nonzero ratio is set. The quantity is
            ' then multiplied by RapportoUnitaMisura, so 4 with a ratio of 2.5 gives 10. A zero
            ' ratio leaves the row unchanged and returns False.
            If UMConvert = False AndAlso (ObjRiga.UM & "").Trim = ObjProd.UnitaMisuraTecnica AndAlso ObjProd.RapportoUnitaMisura <> 0 Then
                UMConvert = True
                ObjRiga.Quantita = Convert.ToDouble(tmpQta) * ObjProd.RapportoUnitaMisura
                ObjRiga.UM = (ObjProd.UnitaMisura & "").Trim
            End If

            Return UMConvert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Confirms one delivery note by its key and returns the result of the overload that takes
    ''' connections, or -1 on any failure.
    ''' </summary>
    Public Function BTSYS_ConfermaSingolaBolla(ByVal kTestata As String, ByVal ForzaBlkMov As Boolean) As Int32
        Dim DbConn As New OdbcConnection
        Dim DbTrans As OdbcTransaction = Nothing
        Dim DbConnTemp As New OdbcConnection

        Try
            DbConn.ConnectionString = Login.DBAziendaString
            DbConn.Open()

            'inizio transazione
            DbTrans = DbConn.BeginTransaction()

            ' This second connection is opened outside the transaction and passed to the overload
            ' alongside the transactional one.
            DbConnTemp.ConnectionString = Login.DBAziendaString
            DbConnTemp.Open()

            Dim res As Int32 = BTSYS_ConfermaSingolaBolla(DbConn, DbTrans, DbConnTemp, kTestata, ForzaBlkMov)

            ' A negative result is turned into an exception, so Commit is skipped and the failure
            ' is logged and reported as -1.
            If res < 0 Then
                Throw New Exception("er_ConfermaSingolaBolla_" & kTestata)
            End If

            'transazione ok
            DbTrans.Commit()

            'chiudo connessioni
            DbConn.Close()
            DbConnTemp.Close()

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes any connection still open, which covers paths where an exception was raised
            ' before the normal close.
            If DbConn.State <> ConnectionState.Closed Then
                DbConn.Close()
            End If
            If DbConnTemp.State <> ConnectionState.Closed Then
                DbConnTemp.Close()
            End If
        End Try
    End Function
End Class
