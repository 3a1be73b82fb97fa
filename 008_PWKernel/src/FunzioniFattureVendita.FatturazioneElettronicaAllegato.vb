' Embeds the document linked to a sales invoice as an attachment in the invoice XML. The invoice
' key is looked up in the supplied table to get a document code, that document's file path is
' resolved, and its bytes are read and base64-encoded. The result goes out through the caller's
' open writer as an Allegati element holding the name, format and content. Nothing is written when
' the key has no positive code or the document code is not positive, so the caller must already
' have the writer positioned where the element belongs.
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Math
Imports System.Data.Odbc
Imports Ionic.Zip
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ServiceModel.Description
Imports Siberix.ReportWriter


Partial Public Class FunzioniFattureVendita

    Private Sub GeneraDocumentoFatturazioneElettronica_Ordinaria_Allegato(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef Writer As System.Xml.XmlTextWriter, ObjFatVen As TestataFatturaVendita,
                                                                     HashKFattKDoc As Hashtable)


        Dim NomeAllegato As String = ""
        Dim Stringa64 As String = ""
        Dim TipoDoc As String = ""


        ' The table maps invoice keys to document codes, and only positive codes are looked up.
        If HashKFattKDoc.ContainsKey(ObjFatVen.Chiave) AndAlso HashKFattKDoc(ObjFatVen.Chiave) > 0 Then

            Dim objDocument As New FunzioniDocumentale(Login)
            Dim objdoc As FunzioniDocumentale.DocumentProperty = objDocument.PrelevaDocumentoDaCodice(DBData, DBDataTran, HashKFattKDoc(ObjFatVen.Chiave))

            If objdoc.Codice > 0 Then

                ' A Nothing or blank path throws, with the document code in the message.
                Dim NewUrl As String = If(GeneraUrlFilePdf(DBDataRead, objdoc), "")

                If If(NewUrl, "").Trim = "" Then

                    Throw New Exception("er_GeneraUrlFilePdf_" & objdoc.Codice)

                End If


                Dim FileByte() As Byte = File.ReadAllBytes(NewUrl)                                            ' Indirizzo del file da caricare

                ' An empty file throws rather than producing an attachment with no content.
                If FileByte.Length <= 0 Then

                    Throw New Exception("er_ReadAllBytes_" & NewUrl)

                End If

                Stringa64 = Convert.ToBase64String(FileByte)


                ' Prendo solo il nome dell'allegato
                Dim SlashChar As String = "\"

                Dim CountSlash As Integer = NewUrl.Split(SlashChar).Count

                ' A backslash is tried first, and a forward slash is used only if there is none;
                ' "docs/x.pdf" splits into one part on "\" but two parts on "/".
                If CountSlash <= 1 Then

                    SlashChar = "/"

                    CountSlash = NewUrl.Split(SlashChar).Count

                End If

                ' Name and format come from the last path segment, split at the last dot: text before the
                ' last dot is the name and text after it is the format. For example, "a.b.pdf"
                ' gives "a.b" and "pdf". A name with no dot throws here.
                Dim NomeFile As String = NewUrl.Split(SlashChar)(CountSlash - 1)

                NomeAllegato = If(NomeFile.Substring(0, NomeFile.LastIndexOf(".")), "").Trim

                TipoDoc = If(NomeFile.Substring(NomeFile.LastIndexOf(".") + 1), "").Trim

            End If


        End If

        ' Empty content means no document was found, so the writer is left untouched.
        If If(Stringa64, "").Trim <> "" Then

            Writer.WriteStartElement("Allegati")

            Writer.WriteStartElement("NomeAttachment")
            ' Names longer than 60 characters keep only their first 60; the format below is cut
            ' the same way.
            If If(NomeAllegato, "").Trim.Length > 60 Then
                Writer.WriteString(If(NomeAllegato, "").Substring(0, 60).Trim)
            Else
                Writer.WriteString(If(NomeAllegato, "").Trim)
            End If
            Writer.WriteEndElement() ' NomeAttachment

            Writer.WriteStartElement("FormatoAttachment")
            If If(TipoDoc, "").Trim.Length > 60 Then
                Writer.WriteString(If(TipoDoc, "").Substring(0, 60).Trim)
            Else
                Writer.WriteString(If(TipoDoc, "").Trim)
            End If
            Writer.WriteEndElement() ' FormatoAttachment
            Writer.WriteStartElement("Attachment")
            ' Base64 output has only letters, digits, "+", "/" and "=", so it is written raw
            ' without escaping.
            Writer.WriteRaw(Stringa64)
            Writer.WriteEndElement() ' Attachment

            Writer.WriteEndElement() ' Allegati

        End If

    End Sub

End Class
