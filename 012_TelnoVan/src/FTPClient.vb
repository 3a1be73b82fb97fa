' Performs FTP operations on one remote folder through FtpWebRequest and WebClient, authenticating
' each request with the stored user and password. The constructor normalises the folder URL to end
' with a slash, and file operations build their URLs by appending a file name to it. ChangePath
' switches the folder used by later calls. Errors are logged through TelnoVan.LogRecord and become
' False, Nothing or an empty string rather than exceptions, so callers must check results.
Imports System.Net
Imports System.IO

Public Class FTPClient
    Implements IDisposable
  Dim FTPpath As String
  Dim FTPuser As String
  Dim FTPpswd As String
  Private Login As StrutturaLogin
  ''' <summary>
  ''' Built from Login in the constructor; used for error logging and for locating the local
  ''' temporary folder in DownloadFile.
  ''' </summary>
  Private Utility As TelnoVan

  Public Sub New(_Login As StrutturaLogin, Path As String, User As String, Password As String)
    Login = _Login
    Utility = New TelnoVan(Login)
    FTPpath = Path
    If Not FTPpath.EndsWith("/") Then FTPpath &= "/"
    FTPuser = User
    FTPpswd = Password
  End Sub

  ''' <summary>
  ''' No connection is held between calls, since each request opens and closes its own.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub

  Public Function ListFile() As List(Of String)
    Try
      Dim ftpUriRequest As FtpWebRequest = WebRequest.Create(FTPpath)
      ' Set the ftp credentials
      ftpUriRequest.Credentials = New NetworkCredential(FTPuser, FTPpswd)
      ' ListDirectory returns bare names, one per line, with no sizes or dates.
      ftpUriRequest.Method = WebRequestMethods.Ftp.ListDirectory
      Using response As WebResponse = ftpUriRequest.GetResponse()
      Using responseStream As Stream = response.GetResponseStream
      Using reader As New StreamReader(responseStream)

      Dim Result As New List(Of String)
      While Not reader.EndOfStream()
        Result.Add(reader.ReadLine.ToString.Trim)
      End While

      Return Result
      End Using
      End Using
      End Using
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      ' Callers get Nothing rather than an empty list on failure.
      Return Nothing
    End Try
  End Function

  Public Function CheckFileExistsOnServer(FileName As String) As Boolean
    Try
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function CheckFileExtentionExistsOnServer(ext As String) As Boolean
    Try
      ' Adding the dot means "pdf" matches "a.PDF" but not "a.xpdf". The ToUpper comparison
      ' ignores case.
      If Not ext.StartsWith(".") Then ext = "." & ext
      ' If ListFile failed and returned Nothing, Where throws, and the Catch below turns that into
      ' False.
      Return ListFile.Where(Function(name) name.ToUpper.EndsWith(ext.ToUpper)).Count > 0
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function ChangePath(NewFTPPath As String) As Boolean
    Try
      ' Unlike the constructor, this adds no trailing slash, so the new path must already end with
      ' one.
      FTPpath = NewFTPPath
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function UploadFile(FilePath As String, FileName As String) As Boolean
    Try
      Dim request As FtpWebRequest = WebRequest.Create(FTPpath & FileName)
      request.Credentials = New NetworkCredential(FTPuser, FTPpswd)
      request.Method = WebRequestMethods.Ftp.UploadFile
      ' The whole local file is read into memory before the upload stream is opened.
      Dim TestContent As Byte() = File.ReadAllBytes(FilePath)
      Dim s As Stream = request.GetRequestStream()

      s.Write(TestContent, 0, TestContent.Length)
      ' Closing the request stream completes the transfer. True is returned without reading the
      ' server's response.
      s.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function DownloadFile(FileName As String) As String
    Try
      ' The file is saved under its remote name in the temporary folder from CreatePath.
      ' File.Create overwrites any file already there.
      Dim Path = Utility.CreatePath(TypePath.Temporary, "GENERIC", "", "", 0, "") & FileName

      Using client As WebClient = New WebClient()
        client.Credentials = New NetworkCredential(FTPuser, FTPpswd)
        ' The whole remote file is held in memory before being written to disk.
        Dim contents = client.DownloadData(FTPpath & FileName)
        Using stream As FileStream = File.Create(Path)
          stream.Write(contents, 0, contents.Length)
          stream.Close()
        End Using
      End Using

      Return Path
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return ""
    End Try
  End Function

  Public Function RenameFile(OldFileName As String, NewFileName As String) As Boolean
    Try
      'FTP rename only work with original path and file name
      Dim ftpUriRequest As FtpWebRequest = WebRequest.Create(FTPpath & OldFileName)
      ' Set the ftp credentials
      ftpUriRequest.Credentials = New NetworkCredential(FTPuser, FTPpswd)

      ftpUriRequest.Method = WebRequestMethods.Ftp.Rename
      ftpUriRequest.RenameTo = NewFileName

      Dim response As FtpWebResponse = ftpUriRequest.GetResponse
      Dim rStream As String = response.StatusDescription
      Dim Codice = response.StatusCode
      response.Close()
      ' Any status other than 250 (FileActionOK) becomes an exception carrying the code and server
      ' text, which the Catch logs and turns into False.
      If Codice <> FtpStatusCode.FileActionOK Then Throw New Exception("er_RenameFile_" & Codice & ": " & rStream)
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function MoveFile(FileName As String, NewPath As String) As Boolean
    Try
      If Not NewPath.EndsWith("/") Then NewPath &= "/"

      'Create the Path if not exists
      Try
        ' Errors such as the folder already existing are ignored so the move can go on.
        Dim request As FtpWebRequest = WebRequest.Create(NewPath.TrimEnd("/"c))
        request.Credentials = New NetworkCredential(FTPuser, FTPpswd)
        request.Method = WebRequestMethods.Ftp.MakeDirectory
        Dim response As FtpWebResponse = request.GetResponse
        Dim responseStream As Stream = response.GetResponseStream()
        responseStream.Close()
        response.Close()
      Catch ex As Exception 'if exists fail
      End Try

      Dim source As New Uri(FTPpath & FileName)
      Dim target As New Uri(NewPath & FileName)
      ' Moving a file onto its own location returns True without contacting the server.
      If source.AbsolutePath = target.AbsolutePath Then Return True
      Dim targourlrelative = source.MakeRelativeUri(target)

      Dim request1 As FtpWebRequest = WebRequest.Create(source)
      request1.Credentials = New NetworkCredential(FTPuser, FTPpswd)
      request1.Method = WebRequestMethods.Ftp.Rename
      ' Uri escapes characters such as spaces, so "a b.txt" would travel as "a%20b.txt".
      ' Unescaping sends the real name.
      request1.RenameTo = Uri.UnescapeDataString(targourlrelative.OriginalString)
      Dim response1 As FtpWebResponse = request1.GetResponse
      response1.Close()

      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function

  Public Function DeleteFile(FileName As String) As Boolean
    Try
      Dim request As FtpWebRequest = WebRequest.Create(FTPpath & FileName)
      request.Credentials = New NetworkCredential(FTPuser, FTPpswd)
      request.Method = WebRequestMethods.Ftp.DeleteFile
      Dim response As FtpWebResponse = request.GetResponse
      response.Close()
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, "FTPClient")
      Return False
    End Try
  End Function
End Class
