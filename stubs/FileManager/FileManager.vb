' Stand-in for the vendor's FileManager library (namespace FileManager): loads a document (file, bytes or stream, with the
' user who owns its key), encrypts it with AES to a file or stream and decrypts it back; builds the links that open a
' document; holds the record states. The login and CryptDocument (TelnoVan types) are read late-bound, so this needs no TelnoVan.
Imports System.IO
Imports System.Security.Cryptography

Namespace FileManager

    Public Class FileManager

        Public Enum TipoFirma
            NonFirmato = 0
        End Enum

        Private Content As Byte()
        Private Owner As String = ""

        ''' <summary>The login (TelnoVan StrutturaLogin) is not used; the key comes from the document's owner.</summary>
        Public Sub New(login As Object)
        End Sub

        ''' <summary>The file at doc.PercorsoFile, keyed to doc.UtenteProprietario (a TelnoVan CryptDocument).</summary>
        Public Sub Load(doc As Object)
            Load(File.ReadAllBytes(CStr(doc.PercorsoFile)), doc)
        End Sub

        Public Sub Load(content As Byte(), doc As Object)
            Me.Content = content
            Owner = If(CStr(doc.UtenteProprietario), "")
        End Sub

        Public Sub Load(stream As Stream, doc As Object)
            Using ms As New MemoryStream
                stream.CopyTo(ms)
                Load(ms.ToArray(), doc)
            End Using
        End Sub

        Public Sub Load(path As String, owner As String)
            Content = File.ReadAllBytes(path)
            Me.Owner = If(owner, "")
        End Sub

        ''' <summary>Writes the encrypted content to path; False when nothing is loaded or the write fails.</summary>
        Public Function CryptToFile(path As String, firma As TipoFirma) As Boolean
            Try
                File.WriteAllBytes(path, Transform(True))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function CryptToStream(firma As TipoFirma) As MemoryStream
            Return New MemoryStream(Transform(True))
        End Function

        Public Function DecryptToStream() As MemoryStream
            Return New MemoryStream(Transform(False))
        End Function

        ''' <summary>AES-256-CBC; the key is derived from the owner's name, the random IV leads the encrypted bytes.</summary>
        Private Function Transform(encrypt As Boolean) As Byte()
            If Content Is Nothing Then Throw New InvalidOperationException("FileManager: no document loaded")
            Using kdf As New Rfc2898DeriveBytes(Owner, Text.Encoding.UTF8.GetBytes("FileManager.CryptDocument"), 10000), alg = Aes.Create()
                alg.Key = kdf.GetBytes(32)
                If encrypt Then
                    alg.GenerateIV()
                    Using enc = alg.CreateEncryptor()
                        Return alg.IV.Concat(enc.TransformFinalBlock(Content, 0, Content.Length)).ToArray()
                    End Using
                End If
                alg.IV = Content.Take(16).ToArray()
                Using dec = alg.CreateDecryptor()
                    Return dec.TransformFinalBlock(Content, 16, Content.Length - 16)
                End Using
            End Using
        End Function

        ''' <summary>Link that opens document Codice through the documents application.</summary>
        Public Shared Function GetDocumentOpenUrl(login As Object, sessionID As String, codice As Integer) As String
            Return "ExecuteAjax.aspx?app=GestioneDocumentale&azione=ApriDocumento&documento=" & codice & "&sessione=" & Uri.EscapeDataString(If(sessionID, ""))
        End Function

        Public Shared Function GetDocumentOpenScript(login As Object, sessionID As String, codice As Integer) As String
            Return "window.open('" & GetDocumentOpenUrl(login, sessionID, codice) & "', '_blank');"
        End Function
    End Class

    Public NotInheritable Class FileDictionary
        ''' <summary>Values of a record's STATO column: '' active, 'A' cancelled.</summary>
        Public NotInheritable Class Stati
            Public Const Attivo As String = ""
            Public Const Annullato As String = "A"
        End Class
    End Class

End Namespace
