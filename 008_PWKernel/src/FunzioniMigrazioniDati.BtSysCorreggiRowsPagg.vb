' Three corrections each overwrite one staging record with values the caller supplies: a rows
' record and a pagg record keyed by KTESTATA, and an incoming ddt head keyed by CHIAVE. Each
' builds one UPDATE statement by appending "column=value," pieces. Text passes through
' Utility.ValidateString inside quotes, decimals are rounded to six places with a dot separator,
' and integers go in bare. The outcome note is the only value bound as a parameter, and it also
' decides the ESITO code. After the update, BTSYS_AggiornaHeadEsito runs on the same connection
' and transaction, and any failure is logged and reported as False.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMigrazioniDati

#Region "BTSIS -- migrazione rows"


    ''' <summary>
    ''' Overwrites every listed column of the rows record for KTESTATA in one UPDATE: the formula
    ''' fields, five product groups (cd/nm/un/tp/ps) and four additive groups. Each argument
    ''' replaces its column outright; nothing is merged with the stored values, so the caller must
    ''' pass every field, including the unchanged ones. The caller's transaction is used but never
    ''' committed or rolled back here. The caller decides that from the returned Boolean: True only
    ''' when the update touched at least one row and the head refresh succeeded.
    ''' </summary>
    Public Function BTSYS_CorreggiRows(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction,
                                             ByVal KTESTATA As Integer,
                                             ByVal nome_frm As String,
                                             ByVal desc_frm As String,
                                             ByVal cod_fatt As String,
                                             ByVal um_frm As String,
                                             ByVal tipo_frm As String,
                                             ByVal m3 As Decimal,
                                             ByVal cd_prd01 As String,
                                             ByVal nm_prd01 As String,
                                             ByVal un_prd01 As String,
                                             ByVal tp_prd01 As String,
                                             ByVal ps_prd01 As Decimal,
                                             ByVal cd_prd02 As String,
                                             ByVal nm_prd02 As String,
                                             ByVal un_prd02 As String,
                                             ByVal tp_prd02 As String,
                                             ByVal ps_prd02 As Decimal,
                                             ByVal cd_prd03 As String,
                                             ByVal nm_prd03 As String,
                                             ByVal un_prd03 As String,
                                             ByVal tp_prd03 As String,
                                             ByVal ps_prd03 As Decimal,
                                             ByVal cd_prd04 As String,
                                             ByVal nm_prd04 As String,
                                             ByVal un_prd04 As String,
                                             ByVal tp_prd04 As String,
                                             ByVal ps_prd04 As Decimal,
                                             ByVal cd_prd05 As String,
                                             ByVal nm_prd05 As String,
                                             ByVal un_prd05 As String,
                                             ByVal tp_prd05 As String,
                                             ByVal ps_prd05 As Decimal,
                                             ByVal add_01 As String,
                                             ByVal nmadd_01 As String,
                                             ByVal a_perc01 As Decimal,
                                             ByVal a_pes_01 As Decimal,
                                             ByVal add_um01 As String,
                                             ByVal add_02 As String,
                                             ByVal nmadd_02 As String,
                                             ByVal a_perc02 As Decimal,
                                             ByVal a_pes_02 As Decimal,
                                             ByVal add_um02 As String,
                                             ByVal add_03 As String,
                                             ByVal nmadd_03 As String,
                                             ByVal a_perc03 As Decimal,
                                             ByVal a_pes_03 As Decimal,
                                             ByVal add_um03 As String,
                                             ByVal add_04 As String,
                                             ByVal nmadd_04 As String,
                                             ByVal a_perc04 As Decimal,
                                             ByVal a_pes_04 As Decimal,
                                             ByVal add_um04 As String,
                                             ByVal NOTAESITO As String) As Boolean

        ' Any exception below, including the ones raised on purpose for zero rows or a failed head
        ' refresh, lands in the single Catch, which turns it into a False result.
        Try
            ' The statement opens with "SET" and no trailing space, so every appended piece must
            ' start with a space or follow a comma to keep the SQL valid.
            Dim COMANDO As String = "UPDATE garrorel_alldati_btsis_rows SET"
            ' The command is built only after the full text is known, because the text decides
            ' whether a parameter is needed.
            Dim cmdMyCommand As Data.Odbc.OdbcCommand = Nothing

            ' Each text piece closes with "'," so the next column can follow straight on. The last
            ' column before NOTAESITO still carries its comma, and the NOTAESITO branch supplies
            ' what follows it.
            COMANDO += " nome_frm='" & Utility.ValidateString(nome_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " desc_frm='" & Utility.ValidateString(desc_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cod_fatt='" & Utility.ValidateString(cod_fatt, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " um_frm='" & Utility.ValidateString(um_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tipo_frm='" & Utility.ValidateString(tipo_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The decimal is rounded to six places and then converted with the current culture, so
            ' the comma is replaced with a dot for SQL. For example, 1.23456789 rounds to
            ' 1.234568. Under a culture that prints "1,234568", it is written as 1.234568.
            COMANDO += " m3=" & Math.Round(m3, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cd_prd01='" & Utility.ValidateString(cd_prd01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nm_prd01='" & Utility.ValidateString(nm_prd01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " un_prd01='" & Utility.ValidateString(un_prd01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tp_prd01='" & Utility.ValidateString(tp_prd01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The same round-and-dot conversion is used for each product's ps value, so all
            ' numeric columns reach the database with at most six decimals.
            COMANDO += " ps_prd01=" & Math.Round(ps_prd01, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cd_prd02='" & Utility.ValidateString(cd_prd02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nm_prd02='" & Utility.ValidateString(nm_prd02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The missing leading space is harmless here, because the previous piece ends with a
            ' comma and SQL accepts "',un_prd02=".
            COMANDO += "un_prd02='" & Utility.ValidateString(un_prd02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tp_prd02='" & Utility.ValidateString(tp_prd02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " ps_prd02=" & Math.Round(ps_prd02, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cd_prd03='" & Utility.ValidateString(cd_prd03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nm_prd03='" & Utility.ValidateString(nm_prd03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " un_prd03='" & Utility.ValidateString(un_prd03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tp_prd03='" & Utility.ValidateString(tp_prd03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " ps_prd03=" & Math.Round(ps_prd03, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cd_prd04='" & Utility.ValidateString(cd_prd04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nm_prd04='" & Utility.ValidateString(nm_prd04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " un_prd04='" & Utility.ValidateString(un_prd04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tp_prd04='" & Utility.ValidateString(tp_prd04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " ps_prd04=" & Math.Round(ps_prd04, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cd_prd05='" & Utility.ValidateString(cd_prd05, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nm_prd05='" & Utility.ValidateString(nm_prd05, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " un_prd05='" & Utility.ValidateString(un_prd05, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tp_prd05='" & Utility.ValidateString(tp_prd05, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " ps_prd05=" & Math.Round(ps_prd05, 6).ToString.Replace(",", ".") & ","
            COMANDO += " add_01='" & Utility.ValidateString(add_01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "nmadd_01='" & Utility.ValidateString(nmadd_01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' Additive percentage and the a_pes value follow the same six-decimal, dot-separated
            ' format as the product values.
            COMANDO += " a_perc01=" & Math.Round(a_perc01, 6).ToString.Replace(",", ".") & ","
            COMANDO += " a_pes_01=" & Math.Round(a_pes_01, 6).ToString.Replace(",", ".") & ","
            COMANDO += "add_um01='" & Utility.ValidateString(add_um01, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "add_02='" & Utility.ValidateString(add_02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "nmadd_02='" & Utility.ValidateString(nmadd_02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " a_perc02=" & Math.Round(a_perc02, 6).ToString.Replace(",", ".") & ","
            COMANDO += " a_pes_02=" & Math.Round(a_pes_02, 6).ToString.Replace(",", ".") & ","
            COMANDO += "add_um02='" & Utility.ValidateString(add_um02, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "add_03='" & Utility.ValidateString(add_03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "nmadd_03='" & Utility.ValidateString(nmadd_03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " a_perc03=" & Math.Round(a_perc03, 6).ToString.Replace(",", ".") & ","
            COMANDO += " a_pes_03 =" & Math.Round(a_pes_03, 6).ToString.Replace(",", ".") & ","
            COMANDO += "add_um03='" & Utility.ValidateString(add_um03, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "add_04='" & Utility.ValidateString(add_04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "nmadd_04='" & Utility.ValidateString(nmadd_04, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " a_perc04=" & Math.Round(a_perc04, 6).ToString.Replace(",", ".") & ","
            COMANDO += " a_pes_04 =" & Math.Round(a_pes_04, 6).ToString.Replace(",", ".") & ","
            ' This is the last field piece, and it ends with a comma. The NOTAESITO branch below
            ' must always append a column, or the statement would end in ",".
            COMANDO += "add_um04='" & Utility.ValidateString(add_um04, MatchType.STR_TESTUALE_SINTETICO) & "',"

            ' If(NOTAESITO, "") keeps EndsWith from failing on Nothing. TrimEnd removes every
            ' trailing comma, not just one. For example, "qta,prezzo,," becomes "qta,prezzo",
            ' while ",," becomes "" and so falls into the ESITO=1 branch.
            If If(NOTAESITO, "").EndsWith(",") Then NOTAESITO = NOTAESITO.TrimEnd(","c)
            ' In VB string comparison Nothing equals "", so a Nothing note also takes the Else
            ' branch.
            If NOTAESITO <> "" Then
                ' A non-empty note is sent through the "?" placeholder and sets ESITO to 3. It is
                ' the only value in the statement that is not written into the SQL text.
                COMANDO += "NOTAESITO=?,ESITO=" & 3
            Else
                ' With no note, NOTAESITO is written as an empty literal and ESITO is set to 1, so
                ' there is no placeholder and no parameter must be added.
                COMANDO += "NOTAESITO='',ESITO=" & 1
            End If

            ' KTESTATA is an Integer, so it is written without quotes. Every row sharing this
            ' KTESTATA receives the same values.
            COMANDO += " WHERE KTESTATA=" & KTESTATA

            ' The command is tied to the caller's transaction, so this update commits or rolls
            ' back together with the rest of the caller's work.
            cmdMyCommand = New Data.Odbc.OdbcCommand(COMANDO, DBData, DBDataTran)
            ' ODBC parameters are positional. The name "@NOTAESITO" does not match anything, and
            ' this single value fills the single "?". This condition must stay identical to the
            ' one that wrote "?", or the placeholder and parameter counts will differ.
            If NOTAESITO <> "" Then cmdMyCommand.Parameters.AddWithValue("@NOTAESITO", NOTAESITO)

            ' Zero affected rows means no record has this KTESTATA. That case is raised as an
            ' error, so it cannot be reported as success.
            If cmdMyCommand.ExecuteNonQuery() < 1 Then
                ' The message carries the key so the log entry points to the record that was not
                ' found.
                Throw New Exception("er_BTSYS_CorreggiRows__" & KTESTATA)
            End If

            ' The head refresh runs only after the rows update succeeds, inside the same
            ' transaction, so it sees the corrected values. A False from it is turned into an
            ' exception so the whole call returns False.
            If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, KTESTATA, "garrorel_alldati_btsis") Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & KTESTATA)
            End If

            ' This is reached only when the update touched at least one row and the head refresh
            ' returned True.
            BTSYS_CorreggiRows = True

        Catch EX As Exception
            ' The exception is logged with Login.Utente and not rethrown. Callers learn of the
            ' failure only through the False result, and the transaction is left for them to roll
            ' back.
            Utility.LogRecord(EX, Login.Utente)
            BTSYS_CorreggiRows = False
        End Try
    End Function
#End Region

#Region "BTSIS -- migrazione pagg"


    ''' <summary>
    ''' Overwrites the pagg record for KTESTATA with cycle, plant, carrier, timing, mix and quantity
    ''' values in one UPDATE. It follows the same pattern as the rows correction: every column is
    ''' replaced, the note sets ESITO to 3 or 1, and the shared head refresh follows. Integer
    ''' arguments are written as plain numbers; text times and dt_ values are quoted as passed, with
    ''' no parsing here.
    ''' </summary>
    Public Function BTSYS_CorreggiPagg(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction,
                                               ByVal KTESTATA As Integer,
                                               ByVal nr_ciclo As Integer,
                                               ByVal cod_frm As String,
                                               ByVal _cod_frm As String,
                                               ByVal cic_frm As String,
                                               ByVal id_imp As String,
                                               ByVal cic_m3 As Decimal,
                                               ByVal t_amb As Integer,
                                               ByVal tamb_plc As String,
                                               ByVal meteo As String,
                                               ByVal t_notte As Integer,
                                               ByVal tnot_plc As String,
                                               ByVal opera1 As String,
                                               ByVal opera2 As String,
                                               ByVal societa As String,
                                               ByVal area As String,
                                               ByVal impianto As String,
                                               ByVal annofisc As Integer,
                                               ByVal radiale As Integer,
                                               ByVal cod_bet As String,
                                               ByVal tar_bet As String,
                                               ByVal aut_bet As String,
                                               ByVal nome_bet As String,
                                               ByVal d_ritiro As Integer,
                                               ByVal h_ritiro As String,
                                               ByVal cod_pom As String,
                                               ByVal tar_pom As String,
                                               ByVal aut_pom As String,
                                               ByVal nome_pom As String,
                                               ByVal cod_vetp As String,
                                               ByVal nm_vetp As String,
                                               ByVal i1_vetp As String,
                                               ByVal i2_vetp As String,
                                               ByVal piva_vetp As String,
                                               ByVal tel_vetp As String,
                                               ByVal fax_vetp As String,
                                               ByVal mail_vetp As String,
                                               ByVal albo_vetp As String,
                                               ByVal pomp_on As Integer,
                                               ByVal m3_pomp As Decimal,
                                               ByVal ine_cli As Integer,
                                               ByVal cem_cli As Integer,
                                               ByVal add_cli As Integer,
                                               ByVal fin_get As Integer,
                                               ByVal fuori_or As Integer,
                                               ByVal extra As Integer,
                                               ByVal ecc_km As Integer,
                                               ByVal man_car As Integer,
                                               ByVal harrcant As String,
                                               ByVal h_st_sca As String,
                                               ByVal h_ed_sca As String,
                                               ByVal h_st_can As String,
                                               ByVal harrcent As String,
                                               ByVal dt_0001 As String,
                                               ByVal dt_0002 As String,
                                               ByVal dt_0003 As String,
                                               ByVal dt_0004 As String,
                                               ByVal dt_0005 As String,
                                               ByVal tsca_max As Integer,
                                               ByVal tsca_tot As Integer,
                                               ByVal calc_sos As Integer,
                                               ByVal km_perc As Integer,
                                               ByVal h2o_agg As Integer,
                                               ByVal sosta As Integer,
                                               ByVal m3_resi As Decimal,
                                               ByVal cls_res As String,
                                               ByVal cls_esp As String,
                                               ByVal consist As String,
                                               ByVal mas_vol As Decimal,
                                               ByVal diam_ine As Decimal,
                                               ByVal cls_cem As String,
                                               ByVal tipo_cem As String,
                                               ByVal dos_cem As Integer,
                                               ByVal rapp_hc As Decimal,
                                               ByVal aggiunte As String,
                                               ByVal slump As String,
                                               ByVal utilizzo As String,
                                               ByVal speciale As String,
                                               ByVal spec_01 As Integer,
                                               ByVal spec_ps1 As Decimal,
                                               ByVal spec_02 As Integer,
                                               ByVal spec_ps2 As Decimal,
                                               ByVal m3mancar As Decimal,
                                               ByVal m3o_ord As Decimal,
                                               ByVal m3o_cons As Decimal,
                                               ByVal m3o_left As Decimal,
                                               ByVal tipo_bo As Integer,
                                               ByVal var_int_2 As String,
                                               ByVal Dst_Cig As String,
                                               ByVal Dst_Cup As String,
                                               ByVal NOTAESITO As String) As Boolean

        ' As in the rows correction, one Catch turns every failure, intended or not, into a logged
        ' False.
        Try
            Dim COMANDO As String = "UPDATE garrorel_alldati_btsis_pagg SET"
            Dim cmdMyCommand As Data.Odbc.OdbcCommand = Nothing

            ' nr_ciclo is an Integer, written with no quotes or rounding; the other Integer
            ' columns below work the same way.
            COMANDO += "  nr_ciclo=" & nr_ciclo & ","
            COMANDO += " cod_frm='" & Utility.ValidateString(cod_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' cod_frm and _cod_frm are separate columns filled from separate arguments, so the
            ' caller must supply both.
            COMANDO += " _cod_frm='" & Utility.ValidateString(_cod_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  cic_frm='" & Utility.ValidateString(cic_frm, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  id_imp='" & Utility.ValidateString(id_imp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The space before "=" does not change the SQL. The value follows the six-decimal,
            ' dot-separated format used for every Decimal column.
            COMANDO += "  cic_m3 =" & Math.Round(cic_m3, 6).ToString.Replace(",", ".") & ","
            COMANDO += "  t_amb=" & t_amb & ","
            COMANDO += " tamb_plc='" & Utility.ValidateString(tamb_plc, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " meteo='" & Utility.ValidateString(meteo, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " t_notte=" & t_notte & ","
            COMANDO += " tnot_plc='" & Utility.ValidateString(tnot_plc, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " opera1='" & Utility.ValidateString(opera1, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  opera2='" & Utility.ValidateString(opera2, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  societa='" & Utility.ValidateString(societa, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " area='" & Utility.ValidateString(area, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " impianto='" & Utility.ValidateString(impianto, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  annofisc=" & annofisc & ","
            COMANDO += "  radiale=" & radiale & ","
            COMANDO += "  cod_bet='" & Utility.ValidateString(cod_bet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  tar_bet='" & Utility.ValidateString(tar_bet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  aut_bet='" & Utility.ValidateString(aut_bet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  nome_bet='" & Utility.ValidateString(nome_bet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  d_ritiro=" & d_ritiro & ","
            COMANDO += "  h_ritiro='" & Utility.ValidateString(h_ritiro, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  cod_pom='" & Utility.ValidateString(cod_pom, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  tar_pom='" & Utility.ValidateString(tar_pom, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  aut_pom='" & Utility.ValidateString(aut_pom, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  nome_pom='" & Utility.ValidateString(nome_pom, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  cod_vetp='" & Utility.ValidateString(cod_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  nm_vetp='" & Utility.ValidateString(nm_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  i1_vetp='" & Utility.ValidateString(i1_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  i2_vetp='" & Utility.ValidateString(i2_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  piva_vetp='" & Utility.ValidateString(piva_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " tel_vetp='" & Utility.ValidateString(tel_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " fax_vetp='" & Utility.ValidateString(fax_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  mail_vetp='" & Utility.ValidateString(mail_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  albo_vetp='" & Utility.ValidateString(albo_vetp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  pomp_on=" & pomp_on & ","
            ' m3_pomp is a Decimal, so it is rounded and dot-converted, while the pomp_on integer
            ' just before it is written as is.
            COMANDO += "  m3_pomp =" & Math.Round(m3_pomp, 6).ToString.Replace(",", ".") & ","
            COMANDO += "  ine_cli=" & ine_cli & ","
            COMANDO += "  cem_cli=" & cem_cli & ","
            COMANDO += "  add_cli=" & add_cli & ","
            COMANDO += " fin_get=" & fin_get & ","
            COMANDO += "  fuori_or=" & fuori_or & ","
            COMANDO += "  extra =" & extra & ","
            COMANDO += " ecc_km =" & ecc_km & ","
            COMANDO += "  man_car =" & man_car & ","
            COMANDO += "  harrcant='" & Utility.ValidateString(harrcant, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  h_st_sca='" & Utility.ValidateString(h_st_sca, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  h_ed_sca='" & Utility.ValidateString(h_ed_sca, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  h_st_can='" & Utility.ValidateString(h_st_can, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " harrcent='" & Utility.ValidateString(harrcent, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The dt_ columns are received as strings and quoted, so their format is whatever the
            ' caller passes through ValidateString.
            COMANDO += "  dt_0001='" & Utility.ValidateString(dt_0001, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  dt_0002='" & Utility.ValidateString(dt_0002, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  dt_0003='" & Utility.ValidateString(dt_0003, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " dt_0004='" & Utility.ValidateString(dt_0004, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  dt_0005='" & Utility.ValidateString(dt_0005, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  tsca_max=" & tsca_max & ","
            COMANDO += " tsca_tot =" & tsca_tot & ","
            COMANDO += "  calc_sos=" & calc_sos & ","
            COMANDO += " km_perc =" & km_perc & ","
            COMANDO += " h2o_agg=" & h2o_agg & ","
            COMANDO += " sosta =" & sosta & ","
            COMANDO += " m3_resi=" & Math.Round(m3_resi, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cls_res='" & Utility.ValidateString(cls_res, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cls_esp='" & Utility.ValidateString(cls_esp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " consist='" & Utility.ValidateString(consist, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " mas_vol=" & Math.Round(mas_vol, 6).ToString.Replace(",", ".") & ","
            COMANDO += " diam_ine=" & Math.Round(diam_ine, 6).ToString.Replace(",", ".") & ","
            COMANDO += " cls_cem='" & Utility.ValidateString(cls_cem, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  tipo_cem='" & Utility.ValidateString(tipo_cem, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " dos_cem=" & dos_cem & ","
            COMANDO += " rapp_hc=" & Math.Round(rapp_hc, 6).ToString.Replace(",", ".") & ","
            COMANDO += " aggiunte='" & Utility.ValidateString(aggiunte, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " slump='" & Utility.ValidateString(slump, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += "  utilizzo='" & Utility.ValidateString(utilizzo, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " speciale='" & Utility.ValidateString(speciale, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " spec_01 =" & spec_01 & ","
            COMANDO += "  spec_ps1=" & Math.Round(spec_ps1, 6).ToString.Replace(",", ".") & ","
            COMANDO += "  spec_02 =" & spec_02 & ","
            COMANDO += " spec_ps2=" & Math.Round(spec_ps2, 6).ToString.Replace(",", ".") & ","
            COMANDO += "  m3mancar=" & Math.Round(m3mancar, 6).ToString.Replace(",", ".") & ","
            COMANDO += " m3o_ord=" & Math.Round(m3o_ord, 6).ToString.Replace(",", ".") & ","
            COMANDO += " m3o_cons=" & Math.Round(m3o_cons, 6).ToString.Replace(",", ".") & ","
            COMANDO += " m3o_left=" & Math.Round(m3o_left, 6).ToString.Replace(",", ".") & ","
            COMANDO += "  tipo_bo=" & tipo_bo & ","
            COMANDO += " var_int_2='" & Utility.ValidateString(var_int_2, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' The Dst_Cig and Dst_Cup arguments fill the lower-case dst_cig and dst_cup columns.
            ' This is the last piece, and its trailing comma is closed by the NOTAESITO branch.
            COMANDO += " dst_cig='" & Utility.ValidateString(Dst_Cig, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " dst_cup='" & Utility.ValidateString(Dst_Cup, MatchType.STR_TESTUALE_SINTETICO) & "',"

            ' This repeats the null-tolerant trimming from the rows correction: all trailing
            ' commas are removed, and a note made only of commas becomes empty and yields ESITO=1.
            If If(NOTAESITO, "").EndsWith(",") Then NOTAESITO = NOTAESITO.TrimEnd(","c)
            ' A non-empty note adds "?" with ESITO 3; otherwise an empty literal with ESITO 1 is
            ' written. The parameter below depends on this same test.
            If NOTAESITO <> "" Then
                COMANDO += "NOTAESITO=?,ESITO=" & 3
            Else
                COMANDO += "NOTAESITO='',ESITO=" & 1
            End If

            ' Every pagg row with this KTESTATA is updated, and the check below only requires at
            ' least one.
            COMANDO += " WHERE KTESTATA=" & KTESTATA

            ' Bound to the caller's connection and transaction, as in the rows correction.
            cmdMyCommand = New Data.Odbc.OdbcCommand(COMANDO, DBData, DBDataTran)
            ' This adds the one positional value for "?" only when the placeholder was written.
            If NOTAESITO <> "" Then cmdMyCommand.Parameters.AddWithValue("@NOTAESITO", NOTAESITO)

            ' No matching KTESTATA means zero rows affected, which is raised so the method returns
            ' False.
            If cmdMyCommand.ExecuteNonQuery() < 1 Then
                Throw New Exception("er_BTSYS_CorreggiPagg__" & KTESTATA)
            End If

            ' The header refreshed is "garrorel_alldati_btsis", the same one the rows correction uses,
            ' so both kinds of correction update one shared header outcome.
            If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, KTESTATA, "garrorel_alldati_btsis") Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & KTESTATA)
            End If

            ' True only after both the pagg update and the head refresh have succeeded.
            BTSYS_CorreggiPagg = True

        Catch EX As Exception
            ' The error is logged with the current user and swallowed; rollback is left to the
            ' caller.
            Utility.LogRecord(EX, Login.Utente)
            BTSYS_CorreggiPagg = False
        End Try
    End Function
#End Region


#Region "BTSIS -- correzione head ddt ingresso"

    ''' <summary>
    ''' aggiorna l'head del ddt di ingresso
    ''' </summary>
    Public Function BTSYS_CorreggiHeadIng(ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction,
                                          ByVal Chiave As Integer, ByVal nr_bolla As String, ByVal data As Integer, ByVal causale As String,
                                          ByVal cod_for As String, ByVal nome_for As String, ByVal cod_vet As String, ByVal nome_vet As String,
                                          ByVal cod_pag As String, ByVal trasport As String, ByVal cartrasp As String, ByVal nota As String,
                                          ByVal NOTAESITO As String) _
        As Boolean
        ' Both the intended exceptions and any other error land in the Catch below and give False.
        Try

            ' Unlike the two methods above, this one targets the ddt head table and matches on
            ' CHIAVE, not KTESTATA.
            Dim COMANDO As String = "UPDATE garrorel_ddtfor_btsis_head SET"
            Dim cmdMyCommand As Data.Odbc.OdbcCommand = Nothing

            ' Each head field is overwritten from its argument in the same quoted,
            ' comma-terminated form as the other corrections.
            COMANDO += " nr_bolla='" & Utility.ValidateString(nr_bolla, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' data is an Integer, so it is written unquoted, exactly as received.
            COMANDO += " data=" & data & ","
            ' The causale argument is written to the causaleacq column.
            COMANDO += " causaleacq='" & Utility.ValidateString(causale, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cod_for='" & Utility.ValidateString(cod_for, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nome_for='" & Utility.ValidateString(nome_for, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cod_vet='" & Utility.ValidateString(cod_vet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " nome_vet='" & Utility.ValidateString(nome_vet, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cod_pag='" & Utility.ValidateString(cod_pag, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " trasport='" & Utility.ValidateString(trasport, MatchType.STR_TESTUALE_SINTETICO) & "',"
            COMANDO += " cartrasp='" & Utility.ValidateString(cartrasp, MatchType.STR_TESTUALE_SINTETICO) & "',"
            ' nota is the last field piece. Its trailing comma is closed by the NOTAESITO branch
            ' below.
            COMANDO += " nota='" & Utility.ValidateString(nota, MatchType.STR_TESTUALE_SINTETICO) & "',"

            ' There is no If(..., "") guard here. A Nothing NOTAESITO throws on EndsWith, goes to
            ' the Catch, and the method returns False without running any update. All trailing
            ' commas are removed.
            If NOTAESITO.EndsWith(",") Then NOTAESITO = NOTAESITO.TrimEnd(","c)

            ' A non-empty note adds a "?" and ESITO 3; an empty note writes '' and ESITO 1.
            If NOTAESITO <> "" Then
                COMANDO += "NOTAESITO=?,ESITO=" & 3
            Else
                COMANDO += "NOTAESITO='',ESITO=" & 1
            End If

            ' Chiave is an Integer and selects the head record by its CHIAVE column.
            COMANDO += " WHERE CHIAVE=" & Chiave

            ' Tied to the caller's transaction, so the head update commits or rolls back with the
            ' caller's other work.
            cmdMyCommand = New Data.Odbc.OdbcCommand(COMANDO, DBData, DBDataTran)
            ' This is the single positional value for "?", added under the same test that wrote
            ' the placeholder.
            If NOTAESITO <> "" Then cmdMyCommand.Parameters.AddWithValue("@NOTAESITO", NOTAESITO)

            ' Zero rows means no head has this Chiave, which is turned into an error and a False
            ' result.
            If cmdMyCommand.ExecuteNonQuery() < 1 Then
                Throw New Exception("er_BTSYS_CorreggiHeadIng__" & Chiave)
            End If

            ' The refresh uses the same Chiave with the base name "garrorel_ddtfor_btsis". It runs
            ' after the update so it sees the corrected outcome.
            If Not BTSYS_AggiornaHeadEsito(DBData, DBDataTran, Chiave, "garrorel_ddtfor_btsis") Then
                Throw New Exception("er_BTSYS_AggiornaHeadEsito_" & Chiave)
            End If


            ' This is reached only when the head update matched a row and the refresh returned
            ' True.
            BTSYS_CorreggiHeadIng = True

        Catch EX As Exception

            ' The error is logged with Login.Utente and not rethrown; the caller must react to
            ' False and handle the transaction.
            Utility.LogRecord(EX, Login.Utente)
            BTSYS_CorreggiHeadIng = False
        End Try

    End Function

#End Region


End Class
