Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module DBSelectionExtensions

        ''' <summary>Compila una stringa da una DBSelection</summary>
        ''' <param name="value">La Dbselectino da convertire</param>
        ''' <returns>Una stringa contenente il valore in formato corretto</returns>
        <Extension>
        Public Function DBSelectionToString(value As DBSelection) As String
            ' The names returned here must stay accepted by DBSelectionFromString so that a value
            ' survives a round trip. Values outside the five come back as their enum name or
            ' number.
            Select Case value
                Case DBSelection.DBData : Return "PWDBFACTORY"
                Case DBSelection.DBSys : Return "PWDB"
                Case DBSelection.DBArchivio : Return "PWDBARCH"
                Case DBSelection.DBData2 : Return "PWDBFACTORY2"
                Case DBSelection.DBGlobal : Return "PWGLOBAL"
                Case Else : Return value.ToString
            End Select
        End Function

        ''' <summary>Trasforma una stringa ad enum</summary>
        ''' <param name="value">La stringa contenente il valore da convertire</param>
        ''' <returns>Il DBSelection associato al valore in stringa</returns>
        <Extension>
        Public Function DBSelectionFromString(ByRef value As String) As DBSelection

            'Leggo la tabella a cui accedere
            Select Case value.ToUpper
                ' Matching is case-insensitive through ToUpper, and each target accepts its
                ' connection name and a short alias. A null value throws.
                Case "PWDBFACTORY", "DBDATA" : Return DBSelection.DBData
                Case "PWDB", "DBSYS" : Return DBSelection.DBSys
                ' The enum name "DBArchivio" is not an alias; only "PWDBARCH" and "DBARCH" map
                ' here.
                Case "PWDBARCH", "DBARCH" : Return DBSelection.DBArchivio
                Case "PWDBFACTORY2", "DBDATA2" : Return DBSelection.DBData2
                Case "PWGLOBAL", "DBGLOBAL" : Return DBSelection.DBGlobal
                ' Any unknown string, including "", selects DBData without an error.
                Case Else : Return DBSelection.DBData
            End Select
        End Function

        ''' <summary>Restituisce il valore della connectionstring identificata dalla stringa specificata</summary>
        ''' <param name="Login">Il valore del login da gestire</param>
        ''' <param name="StrSelection">Il valore della connection string da compilare</param>
        ''' <returns>Il valore della connectionstring richiesta</returns>
        <Extension>
        Public Function ConnectionStringFromDBSelection(ByRef Login As StrutturaLogin,
                                                        ByRef StrSelection As String) As String
            ' Because unknown strings map to DBData, this overload never reaches the exception in
            ' the enum overload.
            Dim DBAccess As DBSelection = DBSelectionFromString(StrSelection)
            Return ConnectionStringFromDBSelection(Login, DBAccess)
        End Function

        ''' <summary>Restituisce il valore della connectionstring identificata dalla selezione specificata</summary>
        ''' <param name="Login">Il valore di login da trattare</param>
        ''' <param name="Selection">Il valore della connectionst ring da compilare</param>
        ''' <returns>Il valore della connectionstring richiesta</returns>
        <Extension>
        Public Function ConnectionStringFromDBSelection(ByRef Login As StrutturaLogin,
                                                        Selection As DBSelection) As String

            'Effettuo la selezione sulla base della scelta dell'utente
            Select Case Selection
                Case DBSelection.DBData : Return Login.DBAziendaString
                Case DBSelection.DBSys : Return Login.DBString
                Case DBSelection.DBArchivio : Return Login.DBArchivioString
                Case DBSelection.DBData2 : Return Login.DBAzienda2String
                Case DBSelection.DBGlobal : Return Login.DBGlobalString
                ' The message is a key built from the value: an undefined value of 99 gives
                ' "er_DBSelection_99_Invalid".
                Case Else : Throw New Exception("er_DBSelection_" & Selection.ToString & "_Invalid")
            End Select
        End Function

    End Module
End Namespace
