''' <summary>
''' Modulo contenente le classi, le enumerazioni, le routine e le costanti per l'utilizzo dei documenti crittografati all'interno di un'applicazione.
''' </summary>
Public Module Documents
    ''' <summary>
    ''' Il tipo di percorso in formato DfsPath da utilizzare nelle applicazioni ove richiesto.
    ''' </summary>
    Public Enum TipoPercorso
        ''' <summary>Indica che il percorso utilizzato è lo stesso del filer per cui si può accedere a questo senza problemi ad un file o ad una cartella.</summary>
        Assoluto = 0
        ''' <summary>Indica un percorso nel database (per esempio un qualcosa nel formato a-5890890) il quale indica un percorso definito nella tabella dbo.PathDfs.</summary>
        Relativo = 1
        ''' <summary>Indica un percorso nel database che esprime una casella postale. Il formato è ^...|...^.</summary>
        Arxivar = 2
        ''' <summary>Indica un documento salvato nel database.</summary>
        Database = 3
        ''' <summary>Indica che è un riferimento nella tabella PWArchivio.</summary>
        PWArchivio = 4
    End Enum

    ''' <summary>
    ''' Struttura per il passaggio dei documenti crittografabili.
    ''' </summary>
    Public Structure CryptDocument
        ''' <summary>Percorso file da utilizzare per il salvataggio del file in accodamento (devo passare un percorso con slash di DB).</summary>
        Public PercorsoFile As String

        ''' <summary>Tipo di percorso.</summary>
        Public Tipo As TipoPercorso

        ''' <summary>Chiave del documento, se esiste. Nel caso di inserimento di un contenuto storico bisogna passare sempre zero.</summary>
        Public ChiaveDocumento As Integer

        ''' <summary>Identificativo utente applicativo proprietario della chiave di crittografia.</summary>
        Public UtenteProprietario As String

        ''' <summary>
        ''' The parameter order (type, path, owner) differs from the field order. A
        ''' CryptDocument created without this constructor has Tipo Assoluto, PercorsoFile
        ''' Nothing and ChiaveDocumento 0.
        ''' </summary>
        Public Sub New(_type As TipoPercorso, _filePath As String, _owner As String, Optional _docKey As Integer = 0)
            Me.Tipo = _type
            Me.PercorsoFile = _filePath
            Me.UtenteProprietario = _owner

            ' _docKey defaults to 0, so callers storing historical content can simply omit it.
            Me.ChiaveDocumento = _docKey
        End Sub
    End Structure
End Module
