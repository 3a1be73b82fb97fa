Imports System.Runtime.Serialization

''' <summary>
''' Rappresenta la configurazione dell'app.
''' </summary>
<DataContract>
Public Class AppConfiguration
    ''' <summary>
    ''' Rappresenta la email del responsabile da contattare per aprire l'account se non configurato
    ''' </summary>
    <DataMember()>
    Public manager As String

    ''' <summary>
    ''' Rappresenta l'indirizzo delle API base del gestionale web
    ''' </summary>
    <DataMember()>
    Public api As String

    ''' <summary>
    ''' Rappresenta alcune informazioni dell'app mobile
    ''' </summary>
    <DataMember()>
    Public mobile As String


    ''' <summary>
    ''' Rappresenta il numero di caratteri da utilizzare in modo preciso durante tutta la procedura  di ricopertura del lotto si possono inserire solo quelli dichiarati
    ''' </summary>
    <DataMember()>
    Public lotLength As Integer

    ''' <summary>
    ''' Rappresenta se i caratteri da dichiarare per il lotto debbano essere inseriti  tra le lettere di A-Z, 0-9, oppure se  esso sia lasciato completamente libero
    ''' </summary>
    <DataMember()>
    Public lotAlpha As Boolean


    ''' <summary>
    ''' Rappresenta se il programma abbia un barcode noto ricavabile direttamente o meno , a tal caso  è possibile bypassare facilmente questo avviso che viene lanciato in fase di prelievo - inserimento 
    ''' </summary>
    <DataMember()>
    Public customBarcode As Boolean

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads RigheDati.Current, so the caller must already have called MoveNext onto the row. A
    ''' NULL in any column throws, since DBNull converts to neither String, Integer nor Boolean.
    ''' manager is filled here and, like the other DataMember fields, is sent to the app.
    ''' </summary>
    Public Sub New(RigheDati As IEnumerator(Of DataRow))
        manager = RigheDati.Current("RESPONSABILE")
        api = RigheDati.Current("APIURL")
        mobile = RigheDati.Current("MOBILEURL")

        lotLength = RigheDati.Current("LUNGHEZZALOTTO")
        lotAlpha = RigheDati.Current("LOTTOALFANUMERICO")
        customBarcode = RigheDati.Current("BARCODECUSTOM")


    End Sub
End Class
