' Writes rows of the dt_coge_lg journal table inside a connection and transaction that the caller
' owns. Neither function commits or rolls back. Failures are logged and reported as -1 or False
' rather than thrown, so the caller must check the result and decide the fate of the transaction.
' The insert computes the new key inside its SQL and then reads it back by the session ID stored
' in USERINUSE.
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ' Inserts one dt_coge_lg row on the caller's transaction; returns its key, or -1 on error.
    Public Function InserisciRecordGiornale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SegnoRecord As SegnoRecord, ByVal MovProvv As Boolean, ByVal NumRegistrazione As Integer, ByVal NumRigaReg As Integer, ByVal CausCont As String, ByVal TipoRiga As String, ByVal DescRiga As String, ByVal Valuta As String, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal, ByVal Cambio As Decimal, ByVal CodConto As String, ByVal DataDoc As Integer, ByVal NumDoc As String, ByVal DataReg As Integer, ByVal DataCompetenza As Integer, ByVal CodModPag As String, ByVal KFatt As Integer, ByVal NumPrIva As String, ByVal NumSDI As String, ByVal CodIva As String, ByVal CodRegIva As String, ByVal TipoRegIva As String, ByVal ImponibileMov As Decimal, ByVal ImpostaMov As Decimal, ByVal ImponibileMovValAz As Decimal, ByVal ImpostaMovValAz As Decimal, ByVal StatoReg As String, ByVal PercIndetr As Integer, ByVal KregTestata As Integer, ByVal UsaRatRis As Boolean, ByVal SezRegistrazione As SezRegistrazione, ByVal DescConto As String, ByVal KConfRegAuto As Integer, ByVal CodContatoreProtocollo As String) As Integer
        Try
            ' A missing licence is handled like any other error: it is logged and the function
            ' returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' The order here must match the placeholders. The first four values fill USERINUSE,
            ' PWUTENTE, PWPROGRAMMA and DITTA, and the rest follow the column list from
            ' SEGNORECORD onwards. Integer division by 10000 keeps the year of a yyyyMMdd value,
            ' and a value that is not a date gives 0.
            Dim Valori As Object() = {Login.SessionID & "", Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", CInt(SegnoRecord), If(MovProvv, 1, 0), NumRegistrazione, NumRigaReg, CausCont & "", TipoRiga & "", DescRiga & "",
                Valuta & "", Math.Round(ImportoMov, 2), Math.Round(ImportoMovValAz, 2), Math.Round(Cambio, 6), CodConto & "", DescConto & "", DataDoc, NumDoc & "", If(Utility.IsDate(DataReg), DataReg \ 10000, 0), If(Utility.IsDate(DataCompetenza), DataCompetenza \ 10000, 0),
                DataReg, DataCompetenza, CodModPag & "", KFatt, NumPrIva & "", NumSDI & "", CodIva & "", CodRegIva & "", TipoRegIva & "", Math.Round(ImponibileMov, 2), Math.Round(ImpostaMov, 2), Math.Round(ImponibileMovValAz, 2), Math.Round(ImpostaMovValAz, 2),
                StatoReg & "", PercIndetr, KregTestata, If(UsaRatRis, 1, 0), CInt(SezRegistrazione), KConfRegAuto, Login.Utente & "", CInt(Date.Now.ToString("yyyyMMdd")), CodContatoreProtocollo & ""}
            Dim Sql As String = "INSERT INTO dt_coge_lg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,SEGNORECORD,MOVPROVVI,NUMREG,NUMRREG,CAUSCONT,TIPORIGA,DESCRIGA," &
                "VALUTA,IMPORTOMOV,IMPORTOMOVVALAZ,CAMBIO,CODCONTO,DESCCONTO,DATADOC,NUMDOC,ANNOGIORNALE,ANNOCOGE,DATAREGISTRAZIONE,DATACOMPETENZA,MODALITAPAGAMENTO,KFATT,NUMPRIVA,NUMSDI,CODICEIVA,CODREGIVA,TIPOREGISTRO," &
                "IMPONIBILEMOV,IMPOSTAMOV,IMPONIBILEMOVVALAZ,IMPOSTAMOVVALAZ,STATOREG,PERCINDETR,KREGTESTATA,USARATRIS,SEZREG,KCONFREGAUTO,PWINUSER,PWINDATE,CODICECONTNUMPROTO,NUMRIGAGIORNALEIVA) " &
                "VALUES (0,?,'',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_coge_lg AS NEWK)" & String.Concat(Enumerable.Repeat(",?", Valori.Length - 4)) & ",0)"
            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            For i As Integer = 0 To Valori.Length - 1
                ' ODBC binds parameters by position, so the names are ignored and only the order
                ' counts.
                Cmd.Parameters.AddWithValue("@P" & i, Valori(i))
            Next
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRecordGiornale")
            ' This returns the highest key stamped with this session, which is taken to be the row
            ' just written. If nothing is found it returns 0, not -1.
            Cmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_coge_lg WHERE USERINUSE=?", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim Letto As String = Cmd.ExecuteScalar() & ""
            Return If(Letto = "", 0, Integer.Parse(Letto))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ' Values of the DATACOMPIVACOGE parameter: which date the VAT of a sales invoice takes.
    Public Enum TipoDataCompetenzaIVA
        ''' <summary>
        ''' These numbers are the stored parameter values, so they must not be renumbered.
        ''' </summary>
        DataFineCompetenza = 0
        DataFattura = 1
        DataInizioCompetenza = 2
    End Enum

    ' Sets the amounts of one dt_coge_lg row (by its key) on the caller's transaction.
    Public Function ModificaRecord(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal ImportoMov As Decimal, ByVal ImportoMovValAz As Decimal) As Boolean
        Try
            Dim Cmd As New OdbcCommand("UPDATE dt_coge_lg SET PWUTENTE=?,PWDATA=CURRENT_TIMESTAMP,PWPROGRAMMA=?,IMPORTOMOV=?,IMPORTOMOVVALAZ=? WHERE CHIAVE=?", DBdata, DBdataTran)
            ' The values are in placeholder order, with Kreg last for the WHERE clause.
            For Each V As Object In {Login.Utente & "", Login.ApplicazioneDelTab & "", Math.Round(ImportoMov, 2), Math.Round(ImportoMovValAz, 2), Kreg}
                Cmd.Parameters.AddWithValue("?", V)
            Next
            ' A key that matches no row counts as a failure, so the function returns False.
            If Cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaRecord_" & Kreg)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
