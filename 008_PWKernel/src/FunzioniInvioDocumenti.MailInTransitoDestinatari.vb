Imports System.Data.Odbc

Partial Public Class FunzioniInvioDocumenti

#Region "Invio Mail"

    ''' <summary>
    ''' Funzione che ritorna l'elenco dei singoli clenti da mandare memorizzando le code dei passaggi dei fogli del modello excel
    ''' selezionato per creare il file excel. A differenza del excel reale questo andrà poi il file excel inviato ai singoli destinatari
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodiceIntestatario"></param>
    ''' <param name="TipoDoc"></param>
    ''' <returns>ritorna un array (lista intestatari) di array (destinatari)</returns>
    Public Function InsericiMailInTransito_CalcolaListaDestinatari(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceIntestatario As String, ByVal TipoDoc As String) As System.Collections.ArrayList
        ' Builds one five-item ArrayList per recipient: [0] always "" here, [1] element code, [2]
        ' contact CODICE, [3] EMAIL, [4] size limit. The duplicate check compares these by
        ' position, so every block must keep this order and length. The result is Nothing, not an
        ' empty list, when anything throws. It is an empty list when no contact or forwarding rule
        ' matches.
        Dim ListaDestinatari As System.Collections.ArrayList

        Try
            ' Every fallback limit in this method comes from this value; no per-rule limit is
            ' read.
            Dim DimMaxMail As Integer = DimMaxMailDefault  'vado sempre con quella di default

            '1)Creo l'elenco dei diversi destinatari della mail 
            ListaDestinatari = New System.Collections.ArrayList

            'creo l'istanza della classe che gestisce gli elementi (clienti, fornitori, agenti ecc)
            Dim myFunzioniElementi As New FunzioniElementi(Me.Login)

            'leggo la tabellina delle regole di invio
            Dim myRegoleInvio As FunzioniElementi.RegoleInvioDoc = myFunzioniElementi.RecuperaRegoleInvioDoc(DBdata, DBdataTran, CodiceIntestatario)

            Dim FlagProviene_an_clfo_cont As Boolean = True  ' servirà dopo per capire se provengo da an_enti_cont o  da an_clfo_cont

            '1) cerco se ha contatti con lo stesso CodiceIntestatario
            Dim s As String = "Select * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO='' AND ELEMENTO=?"
            s &= " AND DOCUMENTIASSEGNATI like ?"
            Dim cmd As New OdbcCommand(s, DBdata, DBdataTran)
            ' Rows with a blank DITTA are shared by every company and come back together with rows
            ' for Login.Azienda. "& """ turns Nothing into "", so a missing company matches only
            ' shared rows.
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", CodiceIntestatario & "")
            ' LIKE with % on both sides matches TipoDoc anywhere in DOCUMENTIASSEGNATI, including
            ' inside a longer code. Spaces around TipoDoc are trimmed before the pattern is built.
            cmd.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' The holder's own contacts go in first with no duplicate check. Later blocks compare
            ' against them, so on a clash the holder's entry is the one kept.
            If dt.Rows.Count > 0 Then
                Dim myEnum As System.Collections.IEnumerator = dt.Rows.GetEnumerator
                Do While myEnum.MoveNext
                    Dim NewDestinatario As New System.Collections.ArrayList
                    NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                    NewDestinatario.Add(CodiceIntestatario) 'CodiceElemento
                    NewDestinatario.Add(myEnum.Current.Item("CODICE"))  'CodiceContatto
                    NewDestinatario.Add(myEnum.Current.Item("EMAIL")) 'indirizzoMail
                    ' DBNull & "" gives "", so a null limit takes the Else branch. AndAlso keeps
                    ' the "> 0" comparison from ever seeing DBNull. A zero or negative limit also
                    ' falls back to DimMaxMail.
                    If (myEnum.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnum.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnum.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                        NewDestinatario.Add(myEnum.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                    Else
                        NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                    End If

                    'inserico nell'arraylist dei destinatari
                    ListaDestinatari.Add(NewDestinatario)
                Loop
            End If

            '2) clienteFatturazione di CodiceIntestatario
            '------------------------------------------------------------------------------
            If (myRegoleInvio.ClienteFatturazione & "").Trim <> "" Then
                ' The forwarding list is comma-separated. One comma is appended so the last code
                ' also ends in a comma. Example: "FT,DDT" becomes "FT,DDT,", and TipoDoc "DDT" is
                ' found as "DDT,". TipoDoc is used untrimmed here but trimmed in the LIKE pattern.
                If (myRegoleInvio.InoltroClienteFatturazione & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read Table elementi_cont 
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    ' Same query as for the holder, filtered on the billing customer's element
                    ' code instead.
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.ClienteFatturazione & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator
                        Do While myEnumLetCont.MoveNext

                            ' Each contact row becomes its own entry under the billing customer's
                            ' code, so one element can yield several recipients.
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.ClienteFatturazione) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari
                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ' The entry is added only when no identical one exists yet. This
                                ' covers a billing customer that is also the agent, where the same
                                ' contact is already listed.
                                ListaDestinatari.Add(NewDestinatario)
                            End If

                        Loop

                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        ' With no matching contact row the element is still listed. Contact code 0
                        ' and an empty address mark that no an_enti_cont row qualified, and the
                        ' default limit applies.
                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.ClienteFatturazione) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then 'aggiunto controllo per evitare inserimento eventuali duplicati, caso previsto : il cliente di fatturazione è anche agente
                            ' Placeholders for two roles that share an element code are identical,
                            ' so only the first survives the duplicate check.
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If

                End If

            End If

            '3) inserico l'AGENTE
            '------------------------------------------------------------------------------
            If (myRegoleInvio.Agente & "").Trim <> "" Then
                ' The agent, area manager, association, consortium and shop blocks repeat the
                ' billing customer block with their own code and forwarding list. A role is
                ' skipped when its code is blank or TipoDoc is not in its list.
                If (myRegoleInvio.InoltroAgente & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read Table elementi_cont 
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.Agente & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator

                        Do While myEnumLetCont.MoveNext
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.Agente) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari
                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ListaDestinatari.Add(NewDestinatario)
                            End If

                        Loop
                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.Agente) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If

                End If
            End If

            '4) inserico il CAPOZONA
            '------------------------------------------------------------------------------
            If (myRegoleInvio.Capozona & "").Trim <> "" Then
                If (myRegoleInvio.InoltroCapozona & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read Table elementi_cont 
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.Capozona & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator

                        Do While myEnumLetCont.MoveNext
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.Capozona) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari

                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ListaDestinatari.Add(NewDestinatario)
                            End If
                        Loop
                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.Capozona) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If
                End If
            End If

            '5) inserico l'ASSOCIAZIONE
            '------------------------------------------------------------------------------
            If (myRegoleInvio.Associazione & "").Trim <> "" Then
                If (myRegoleInvio.InoltroAssociazione & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read Table elementi_cont 
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.Associazione & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator

                        Do While myEnumLetCont.MoveNext
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.Associazione) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari
                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ListaDestinatari.Add(NewDestinatario)
                            End If
                        Loop
                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.Associazione) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If
                End If
            End If

            '6) inserico il CONSORZIO
            '------------------------------------------------------------------------------
            If (myRegoleInvio.Consorzio & "").Trim <> "" Then
                If (myRegoleInvio.InoltroConsorzio & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read table elementi_cont
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.Consorzio & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator

                        Do While myEnumLetCont.MoveNext
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.Consorzio) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari
                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ListaDestinatari.Add(NewDestinatario)
                            End If
                        Loop
                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.Consorzio) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If
                End If
            End If

            '7) inserico il NEGOZIO
            '------------------------------------------------------------------------------
            If (myRegoleInvio.Negozio & "").Trim <> "" Then
                If (myRegoleInvio.InoltroNegozio & ",").IndexOf(TipoDoc & ",") = -1 Then
                    ' NON CI VA LO STESSO TIPO DOCUMENTO
                Else
                    'Read Table elementi_cont 
                    Dim sLetCont As String = "SELECT * FROM an_enti_cont WHERE (DITTA='' OR DITTA=?) AND STATO=''  AND ELEMENTO=?"
                    sLetCont &= " AND DOCUMENTIASSEGNATI like ?"
                    Dim cmdLetCont As New OdbcCommand(sLetCont, DBdata, DBdataTran)
                    cmdLetCont.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdLetCont.Parameters.AddWithValue("@ELEMENTO", myRegoleInvio.Negozio & "")
                    cmdLetCont.Parameters.AddWithValue("@DOCUMENTIASSEGNATI", "%" & TipoDoc.ToString.Trim & "%")
                    Dim daLetCont As New OdbcDataAdapter(cmdLetCont)
                    Dim dtLetCont As New DataTable
                    daLetCont.Fill(dtLetCont)

                    If dtLetCont.Rows.Count > 0 Then
                        Dim myEnumLetCont As System.Collections.IEnumerator = dtLetCont.Rows.GetEnumerator

                        Do While myEnumLetCont.MoveNext
                            Dim NewDestinatario As New System.Collections.ArrayList

                            NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                            NewDestinatario.Add(myRegoleInvio.Negozio) 'CodiceElemento
                            NewDestinatario.Add(myEnumLetCont.Current.Item("CODICE"))  'CodiceContatto
                            NewDestinatario.Add(myEnumLetCont.Current.Item("EMAIL")) 'indirizzoMail

                            If (myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") & "").ToString.Trim <> "" AndAlso myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") > 0 Then 'NB myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL") è un INTEGER NON un STRING
                                NewDestinatario.Add(myEnumLetCont.Current.Item("DIMENSIONIMASSIMEMAIL"))  'dimension massima mail per il contatto
                            Else
                                NewDestinatario.Add(DimMaxMail)  'dimension massima mail per il contatto
                            End If

                            'inserico nell'arraylist dei destinatari
                            If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                                ListaDestinatari.Add(NewDestinatario)
                            End If
                        Loop
                    Else
                        'Non esiste memorizzato nella anagrafica della ditta il contatto (mailmanager) ma potrebbe esistere una mail memorizzata nell'anagrafica clienti/fornitori della ditta 

                        Dim NewDestinatario As New System.Collections.ArrayList

                        NewDestinatario.Add("") 'CampoDellenteCheMostraelElemento: "" significa il CodiceIntestatario, mentre "Capozona" ad esempio significa che è il capozona
                        NewDestinatario.Add(myRegoleInvio.Negozio) 'CodiceElemento
                        NewDestinatario.Add(0)  'CodiceContatto
                        NewDestinatario.Add("") 'indirizzoMail
                        NewDestinatario.Add(DimMaxMail)

                        'inserico nell'arraylist dei destinatari
                        If Not InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ListaDestinatari, NewDestinatario) Then
                            ListaDestinatari.Add(NewDestinatario)
                        End If
                    End If
                End If
            End If

            ' The order of entries follows the block order: holder, billing customer, agent, area
            ' manager, association, consortium, shop.
            Return ListaDestinatari
        Catch ex As Exception
            ' Failure is logged and Nothing is returned. The transaction passed in is left as it
            ' is, for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports whether ListaDestinatari already holds an entry equal to NewDestinatario, compared
    ''' item by item in position order. The first full match ends the search, and an empty list
    ''' gives False. The size limit is the fifth item, so the same contact with a different limit
    ''' counts as a new recipient. On any exception the error is logged and False is returned, so
    ''' the caller adds the entry anyway.
    ''' </summary>
    Private Function InsericiMailInTransito_CalcolaListaDestinatari_ContrDuplicato(ByVal ListaDestinatari As System.Collections.ArrayList, ByVal NewDestinatario As System.Collections.ArrayList) As Boolean
        Try
            Dim TrovatoDuplicato As Boolean = False
            For Each Destinatario As System.Collections.ArrayList In ListaDestinatari
                Dim j As Integer = 0
                For Each valoreOriginale As Object In Destinatario
                    ' The index follows the existing entry's items. Every entry built in this
                    ' class has five items, so the index stays within NewDestinatario.
                    If (valoreOriginale = NewDestinatario(j)) Then
                        TrovatoDuplicato = True
                    Else
                        ' One mismatch clears the flag and leaves this entry. The flag is
                        ' therefore True after the inner loop only when every position matched.
                        TrovatoDuplicato = False
                        Exit For
                    End If
                    j = j + 1
                Next

                If (TrovatoDuplicato = True) Then
                    Exit For
                End If
            Next

            Return TrovatoDuplicato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the mail header row into dt_arch_mailtr in the caller's transaction and returns its
    ''' CHIAVE. It returns -1 after logging on any failure, including an insert that does not affect
    ''' exactly one row. It returns 0 if MAX(CHIAVE) comes back null. Commit and rollback are left
    ''' to the caller.
    ''' </summary>
    Private Function InsericiMailInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SessionID As String, ByVal CodiceIntestatario As String, ByVal UtentePWNET As String, ByVal IndirizzoInvio As String, ByVal NomeModelloMail As String, ByVal Comunicazione As Integer, ByVal mailCC As String, ByVal mailCCN As String, ByVal ConfermaDiLettura As Boolean, ByVal FeedBack As Boolean, ByVal DescrizioneTipoDocumento As String) As Integer

        Try
            '1) Inseridco la mail in tabella in status Inpreparazione
            Dim s As String = "INSERT INTO dt_arch_mailtr (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            s &= "SESSIONID,TIPOINTESTATARIO,CODICEINTESTATARIO,UTENTEPWNET,INDIRIZZOINVIO,"
            s &= "MODELLOMAIL,COMUNICAZIONE,MAILCC,MAILCCN,CONFERMALETTURA,FEEDBACK,DESCRIZIONETIPODOCUMENTO)"
            ' INUSE 0, blank USERINUSE and PRGINUSE, STATO and TIPOINTESTATARIO are fixed
            ' literals. ODBC "?" markers are positional, so the parameters below must be added in
            ' exactly this column order; the names given to AddWithValue do not bind anything.
            s &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            s &= "?,"
            s &= "'',"
            s &= "?,?,?,?,?,?,?,?,?,?)"

            Dim cmd As New OdbcCommand(s, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@SESSIONID", SessionID & "")
            cmd.Parameters.AddWithValue("@CODICEINTESTATARIO", CodiceIntestatario & "")
            cmd.Parameters.AddWithValue("@UTENTEPWNET", UtentePWNET & "")
            cmd.Parameters.AddWithValue("@INDIRIZZOINVIO", IndirizzoInvio & "")
            cmd.Parameters.AddWithValue("@MODELLOMAIL", NomeModelloMail & "")
            cmd.Parameters.AddWithValue("@COMUNICAZIONE", Comunicazione)
            cmd.Parameters.AddWithValue("@MAILCC", mailCC & "")
            cmd.Parameters.AddWithValue("@MAILCCN", mailCCN & "")
            ' The two flags are stored as the text "true" or "false", not as bit values.
            cmd.Parameters.AddWithValue("@CONFERMALETTURA", ConfermaDiLettura.ToString.ToLower)
            cmd.Parameters.AddWithValue("@FEEDBACK", FeedBack.ToString.ToLower)
            cmd.Parameters.AddWithValue("@DESCRIZIONETIPODOCUMENTO", DescrizioneTipoDocumento & "")
            Dim Ris As Integer = cmd.ExecuteNonQuery()
            If Ris <> 1 Then
                Throw New Exception("er_InsericiMailDaInviare_Dati")
            End If

            Dim ChiaveMailTransito As Integer = 0
            ' The key is read back as the highest CHIAVE for this session and user inside the same
            ' transaction, so the row just inserted is visible to this read.
            s = "SELECT MAX(CHIAVE) FROM dt_arch_mailtr WHERE SESSIONID=? AND PWUTENTE=?"
            cmd = New OdbcCommand(s, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@SESSIONID", SessionID & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Dim MyObj As Object = cmd.ExecuteScalar
            If MyObj IsNot Nothing AndAlso (MyObj Is DBNull.Value) = False Then
                ' MyObj goes through a string conversion before parsing. A key outside Integer
                ' range throws, and the method then returns -1.
                ChiaveMailTransito = Integer.Parse(MyObj)
            End If

            Return ChiaveMailTransito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        End Try

    End Function

    ''' <summary>
    ''' Inserisce un destinatario della mail e ne restituisce la chiave
    ''' </summary>
    ''' <returns>chiave del destinatario inserito, (0) negli altri casi</returns>
    ''' <remarks></remarks>
    Public Function InsericiMailInTransito_Destinatari(ByVal ChiaveMail As Integer, ByVal TipoDestinatario As String, ByVal CodiceDestinatario As String, ByVal CodiceContattoDestinatario As Integer, ByVal IndirizzoDestinatario As String) As Integer

        ' This overload opens its own connection on Login.DBAziendaString and runs the insert in a
        ' fresh transaction. It commits only when a positive key comes back; otherwise it rolls
        ' back and returns 0. Finally closes the connection whatever happened.
        Dim DBaziendale As New OdbcConnection
        Dim DBaziendaleTran As OdbcTransaction = Nothing
        Try
            DBaziendale.ConnectionString = Login.DBAziendaString
            DBaziendale.Open()
            DBaziendaleTran = DBaziendale.BeginTransaction()

            Dim ris As Integer = InsericiMailInTransito_Destinatari(DBaziendale, DBaziendaleTran, ChiaveMail, TipoDestinatario, CodiceDestinatario, CodiceContattoDestinatario, IndirizzoDestinatario, 5138022)

            ' The inner overload returns -1 on failure and 0 when no key was read. Both count as
            ' failure here and lead to the rollback.
            If ris <= 0 Then
                Throw New Exception("er_InsericiMailInTransito_Destinatari")
            Else
                DBaziendaleTran.Commit()
                DBaziendale.Close()
                Return (ris)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBaziendaleTran Is Nothing Then
                ' Rollback runs only once BeginTransaction has succeeded. If Open fails, the
                ' transaction is still Nothing and only the connection is closed.
                DBaziendaleTran.Rollback()
            End If

            Return (0)
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then
                DBaziendale.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts one recipient row, linked to the header through CHIAVEMAIL, in the caller's
    ''' transaction and returns its CHIAVE. It returns 0 if no key is read and -1 after logging on
    ''' failure. It never commits or rolls back.
    ''' </summary>
    Public Function InsericiMailInTransito_Destinatari(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMail As Integer, ByVal TipoDestinatario As String, ByVal CodiceDestinatario As String, ByVal CodiceContattoDestinatario As Integer, ByVal IndirizzoDestinatario As String, ByVal DimensioniMassimeMail As Integer) As Integer
        Try


            Dim s As String = "INSERT INTO dt_arch_mailatr_des (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            s &= "CHIAVEMAIL,TIPODESTINATARIO,CODICEDESTINATARIO,CODICECONTATTODEST,INDIRIZZODESTINATARIO,DIMENSIONIMASSIMEMAIL)"
            s &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The six markers bind by position to CHIAVEMAIL through DIMENSIONIMASSIMEMAIL. The
            ' parameters must be added in that order after the three audit values.
            s &= "?,?,?,?,?,?)"
            Dim cmd As New OdbcCommand(s, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmd.Parameters.AddWithValue("@CHIAVEMAIL", ChiaveMail)
            cmd.Parameters.AddWithValue("@TIPODESTINATARIO", TipoDestinatario & "")
            cmd.Parameters.AddWithValue("@CODICEDESTINATARIO", CodiceDestinatario & "")
            cmd.Parameters.AddWithValue("@CODICECONTATTODEST", CodiceContattoDestinatario)
            cmd.Parameters.AddWithValue("@INDIRIZZODESTINATARIO", IndirizzoDestinatario & "")
            cmd.Parameters.AddWithValue("@DIMENSIONIMASSIMEMAIL", DimensioniMassimeMail)
            Dim Ris As Integer = cmd.ExecuteNonQuery()
            If Ris <> 1 Then
                Throw New Exception("er_InsericiMailInTransito_Destinatari")
            End If

            Dim ChiaveEvento As Integer = 0
            ' As in the header insert, the highest CHIAVE of this mail's recipients is read inside
            ' the caller's transaction, so the row just added is visible to this read.
            s = "SELECT MAX(CHIAVE) FROM dt_arch_mailatr_des WHERE CHIAVEMAIL=?"
            cmd = New OdbcCommand(s, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CHIAVEMAIL", ChiaveMail)
            Dim MyObj As Object = cmd.ExecuteScalar

            If MyObj IsNot Nothing AndAlso (MyObj Is DBNull.Value) = False Then
                ChiaveEvento = Integer.Parse(MyObj)
            End If

            Return ChiaveEvento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)
        End Try

    End Function

#End Region

End Class
