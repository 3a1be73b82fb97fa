' Applies a quantity to one stock column of a warehouse/product row in dt_maga_gia, using the
' caller's connection and transaction. It first counts the rows for the company, warehouse and
' product. It then builds either an INSERT, with the quantity as the starting value, or an UPDATE
' that adds to the column or overwrites it. ODBC binds parameters by the position of the ?
' markers, so the shared date and key parameters are added after the branch, in the order each
' statement expects. Any failure is logged and returned as False, and rollback is left to the
' caller.
Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Adds Quantita to the dt_maga_gia column of TipoGiacenza (Scorta and reorderPoint are levels: set, not added),
    ''' creating the warehouse/product row when missing. Runs in the caller's transaction.
    ''' </summary>
    Public Function AggiornaGiacenzaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Prodotto As String, ByVal Quantita As Double, ByVal TipoGiacenza As TipologiaGiacenza, Optional ByVal AggiornaDataUltimaMovimentazione As Boolean = False, Optional ByVal DataMovimento As Integer = 0) As Boolean
        Try
            ' The enum's integer value indexes this array, so the names must follow the
            ' TipologiaGiacenza values in order. A value outside 0 to 14 throws, and the function
            ' returns False.
            Dim Colonna As String = {"QUANTITA", "QUANTITATRASPORTOINGRESSO", "QUANTITATRASPORTOUSCITA", "QUANTITAINALLESTIMENTO", "QUANTITAINLAVORAZIONE",
                "QUANTITAINORDINEACQUISTO", "QUANTITAINORDINECONTOLAVORO", "QUANTITAIMPEGNATAPERCONTOLAVORO", "QUANTITAIMPEGNATAPERPRODUZIONE",
                "QUANTITAIMPEGNATAPERORDINECLIENTE", "QUANTITASCORTA", "QTAIMPEGNATAPERPROGORDCLIE", "QTAINPROGORDACQUISTO", "QTAIMPEGNATAPEROFFVEN", "REORDERPOINT"}(CInt(TipoGiacenza))
            ' Scorta and reorderPoint replace the stored value. Every other type is added to it,
            ' with a null column counted as 0.
            Dim Imposta As Boolean = (TipoGiacenza = TipologiaGiacenza.Scorta OrElse TipoGiacenza = TipologiaGiacenza.reorderPoint)
            ' A missing or non-positive date becomes today as a yyyyMMdd integer.
            If DataMovimento <= 0 Then DataMovimento = CInt(Date.Today.ToString("yyyyMMdd"))
            Dim ColData As String = ""
            ' Only Reale movements with the flag set stamp a date. A zero quantity counts as
            ' incoming.
            If AggiornaDataUltimaMovimentazione AndAlso TipoGiacenza = TipologiaGiacenza.Reale Then ColData = If(Quantita >= 0, "DATAULTIMAMOVIMENTAZIONEINGRESSO", "DATAULTIMAMOVIMENTAZIONEUSCITA")

            Dim Cmd As New OdbcCommand("SELECT COUNT(*) FROM dt_maga_gia WHERE DITTA=? AND MAGAZZINO=? AND PRODOTTO=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
            Cmd.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            If CInt(Cmd.ExecuteScalar()) = 0 Then
                ' On a new row the quantity is stored as given, whether the type adds or sets.
                Cmd = New OdbcCommand("INSERT INTO dt_maga_gia (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,MAGAZZINO,PRODOTTO," & Colonna &
                                      If(ColData <> "", "," & ColData, "") & ") VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,'',?,?,?" & If(ColData <> "", ",?", "") & ")", DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
                Cmd.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
                ' Rounded to six decimals, so 1.23456789 is stored as 1.234568.
                Cmd.Parameters.AddWithValue("@QTA", Math.Round(Quantita, 6))
            Else
                Cmd = New OdbcCommand("UPDATE dt_maga_gia SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,PWPROGRAMMA=?," & Colonna & "=" &
                                      If(Imposta, "?", "COALESCE(" & Colonna & ",0)+?") & If(ColData <> "", "," & ColData & "=?", "") &
                                      " WHERE DITTA=? AND MAGAZZINO=? AND PRODOTTO=?", DBdata, DBdataTran)
                Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Cmd.Parameters.AddWithValue("@QTA", Math.Round(Quantita, 6))
            End If
            ' In both statements the date marker comes right after the quantity marker, so this
            ' single add fits either branch.
            If ColData <> "" Then Cmd.Parameters.AddWithValue("@DATA", DataMovimento)
            ' Only the UPDATE needs the key values here. The INSERT bound them before the
            ' quantity.
            If Cmd.CommandText.StartsWith("UPDATE") Then
                Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Cmd.Parameters.AddWithValue("@MAGAZZINO", Magazzino & "")
                Cmd.Parameters.AddWithValue("@PRODOTTO", Prodotto & "")
            End If
            ' Zero affected rows counts as a failure and is logged.
            If Cmd.ExecuteNonQuery() < 1 Then Throw New Exception("er_AggiornaGiacenzaProdotto_" & Prodotto & "_" & Magazzino)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
