Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class ReportFileEDI

#Region "Proprieta"

#End Region 'Proprieta

#Region "Metodi"

#Region "File Metel"
#Region "Ordini Vendita"

    ''' <summary>
    ''' Writes one RC line per non-zero discount, Sconto1 to Sconto9 in that order, then one OMA
    ''' line if the row is a gift. It writes nothing when all discounts are zero and Omaggio is
    ''' false. The writer belongs to the caller and is never closed or flushed here.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_RC(ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef ObjRigaOrdVen As FunzioniOrdiniVendita.RigaOrdine, ByVal CodiceCliente As String,
                                           ByRef DocConErrore As String, ByRef OutPut As StreamWriter)
        Dim FileStream As FileStream = Nothing
        Try
            Dim Scarto As String = ""
            Dim NumeroRiga As String = ""
            Dim RigaFormatata As String = ""
            Dim Intero As Integer = 0
            Dim Decimali As String = ""

            'Se il valore percentuale dello sconto1 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto1 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto1 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto1))
                ' The decimals are the first five of the value, cut, not rounded.
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto1) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto1))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                ' Worked example, Sconto1 = 12.5: Intero 12 becomes "00012", Decimali "50000",
                ' and the field is "0001250000".
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto2 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto2 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto2 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto2))
                ' Same decimals and width as the Sconto1 field. Only the source discount
                ' differs.
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto2) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto2))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto3 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto3 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto3 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto3))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto3) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto3))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto4 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto4 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto4 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto4))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto4) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto4))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto5 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto5 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto5 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto5))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto5) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto5))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto6 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto6 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto6 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto6))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto6) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto6))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto7 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto7 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto7 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto7))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto7) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto7))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto8 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto8 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto8 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto8))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto8) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto8))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'Se il valore percentuale dello sconto9 è diverso da 0 allora stampo la riga
            If ObjRigaOrdVen.Sconto9 <> 0 Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'A  '
                RigaFormatata += "A  "
                'col 40-42 : 'TD '
                RigaFormatata += "TD "
                'col 43-53 : ObjRigaOrdVen.Sconto9 formattato con 5 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Sconto9))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Sconto9) - Math.Truncate(CDec(ObjRigaOrdVen.Sconto9))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(5, "0") & Decimali.ToString.PadRight(5, "0")
                'Spazio
                RigaFormatata += Scarto.ToString.PadRight(103, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If

            'In caso di articolo omaggio devo aggiungere un ulteriore riga di sconto secco al 100%
            If ObjRigaOrdVen.Omaggio Then
                'Devo scrivere sul file
                'RC
                RigaFormatata = "RC"
                'Codice cliente
                RigaFormatata += CodiceCliente
                'Numero ordine
                RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
                'Numero riga
                RigaFormatata += ObjRigaOrdVen.Ordinamento.ToString.PadLeft(6, "0")
                'Col 37-39 : 'N  '
                RigaFormatata += "N  "
                'col 40-42 : 'OMA'
                RigaFormatata += "OMA"
                'col 43-52 : 10 zeri
                RigaFormatata += Scarto.ToString.PadRight(10, "0")
                'col 53-67 : ObjRigaOrdVen.Prezzo formattato con 13 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Prezzo))
                ' The price field is 18 characters, 13 integer digits plus 5 decimals. Any
                ' Int32 integer part fits in 13 digits, and a price of 2147483648 or more
                ' makes ToInt32 throw.
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Prezzo) - Math.Truncate(CDec(ObjRigaOrdVen.Prezzo))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                ' PadLeft only adds zeros and never cuts, so a longer integer part would widen
                ' the line and shift the following columns.
                RigaFormatata += Intero.ToString.PadLeft(13, "0") & Decimali.ToString.PadRight(5, "0")
                'col 68-82 : ObjRigaOrdVen.Quantita formattato con 10 cifre intere e 5 decimali
                Intero = Convert.ToInt32(System.Math.Truncate(ObjRigaOrdVen.Quantita))
                Decimali = Math.Truncate(Math.Abs(CDec(ObjRigaOrdVen.Quantita) - Math.Truncate(CDec(ObjRigaOrdVen.Quantita))) * 100000D).ToString.PadLeft(5, "0")
                If Decimali.ToString.Length > 5 Then
                    Decimali = Decimali.ToString.Substring(0, 5)
                End If
                RigaFormatata += Intero.ToString.PadLeft(10, "0") & Decimali.ToString.PadRight(5, "0")
                'col 83-117 : 35 spazi
                RigaFormatata += Scarto.ToString.PadRight(35, " ")
                'col 118-152 : 35 spazi
                RigaFormatata += Scarto.ToString.PadRight(35, " ")
                'Scrivo la riga sul file di testo
                OutPut.WriteLine(RigaFormatata)
            End If
        Catch ex As Exception
            ' Exceptions are logged and not rethrown. Lines already written for earlier
            ' discounts of this row stay in OutPut, and the caller carries on. Logging needs
            ' Utility and Login to be set, or the handler itself throws.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If FileStream IsNot Nothing Then
                FileStream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Closing line for an order. It has no Try block, so, unlike the RC writer, any exception
    ''' here reaches the caller. With a 6-character code the line is 60 characters wide
    ''' (2+6+16+18+18), with no trailing spaces.
    ''' </summary>
    Private Sub GeneraFile_METEL_OrdVen_PT(ByVal ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, ByRef SommaQt As Decimal, ByRef ContaRighe As Integer, ByVal CodiceCliente As String,
                                           ByRef DocConErrore As String, ByRef OutPut As StreamWriter)
        Dim Scarto As String = ""
        Dim RigaFormatata As String = ""
        Dim Intero As Integer = 0
        Dim Decimali As String = ""

        'col 1-2 : 'PT'
        RigaFormatata = "PT"
        'col 3-8 : Codice cliente
        RigaFormatata += CodiceCliente
        'col 9-22 : numero ordine
        RigaFormatata += ObjOrdVen.NumeroOrdine.ToString.PadRight(16, " ")
        'col 23-37 : SommaQt formattato con 13 cifre intere e 5 decimali
        Intero = Convert.ToInt32(System.Math.Truncate(SommaQt))
        ' Same decimals as the discount fields.
        Decimali = Math.Truncate(Math.Abs(CDec(SommaQt) - Math.Truncate(CDec(SommaQt))) * 100000D).ToString.PadLeft(5, "0")
        If Decimali.ToString.Length > 5 Then
            Decimali = Decimali.ToString.Substring(0, 5)
        End If
        ' Example: SommaQt = 12.5 gives "000000000001250000", 18 characters for the 13-digit
        ' integer part plus 5 decimals.
        RigaFormatata += Intero.ToString.PadLeft(13, "0") & Decimali.ToString.PadRight(5, "0")
        'col 38-52 : ContaRighe formattato con 13 cifre intere e 5 decimali
        Intero = Convert.ToInt32(System.Math.Truncate(ContaRighe))
        ' For an Integer, "N" always shows zero decimals, so this field is the row count
        ' followed by five zeros. For example, ContaRighe = 7 gives "000000000000700000".
        Decimali = ContaRighe.ToString("N").Split(",")(1)
        If Decimali.ToString.Length > 5 Then
            Decimali = Decimali.ToString.Substring(0, 5)
        End If
        RigaFormatata += Intero.ToString.PadLeft(13, "0") & Decimali.ToString.PadRight(5, "0")
        'Devo sccrivere la riga sul file
        OutPut.WriteLine(RigaFormatata)
    End Sub

#End Region 'Ordini Vendita

#End Region 'File Metel

#End Region 'Metodi

End Class
