Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' Holds one impersonation context at a time; a second successful Impersonator call replaces
''' newUser with the new context.
''' </summary>
Public Class ClsAuthenticator
    ' restituisce il token che gestisce login utente...
    Public Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As [String],
                                     ByVal lpszDomain As [String], ByVal lpszPassword As [String],
                                     ByVal dwLogonType As LogonType, ByVal dwLogonProvider As LogonProvider,
                                     ByRef phToken As System.IntPtr) As Integer
    Public Declare Function CloseHandle Lib "kernel32.dll" (ByVal handle As System.IntPtr) As Boolean
    <System.Runtime.InteropServices.DllImport("advapi32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Public Shared Function DuplicateToken(ByVal ExistingTokenHandle As IntPtr,
                                           ByVal SECURITY_IMPERSONATION_LEVEL As Short,
                                           ByRef DuplicateTokenHandle As IntPtr) _
                                           As Boolean
    End Function

    ''' <summary>
    ''' Values match the Win32 LOGON32_PROVIDER constants passed straight to LogonUser.
    ''' </summary>
    Public Enum LogonProvider
        LOGON32_PROVIDER_DEFAULT = 0
        LOGON32_PROVIDER_WINNT35 = 1
        LOGON32_PROVIDER_WINNT40 = 2
        LOGON32_PROVIDER_WINNT50 = 3
    End Enum
    ' https://msdn.microsoft.com/cs-cz/library/windows/desktop/aa378184(v=vs.85).aspx#security_impersonation_level_constants
    Public Enum SECURITY_IMPERSONATION_LEVEL
        ''' <summary>
        ''' Values match the Win32 SECURITY_IMPERSONATION_LEVEL constants, so they must not be
        ''' renumbered.
        ''' </summary>
        SecurityAnonymous = 0
        SecurityIdentification = 1
        SecurityImpersonation = 2
        SecurityDelegation = 3
    End Enum
    Public Enum LogonType
        'This logon type is intended for users who will be interactively using the computer, such as a user being logged on by a terminal server, remote shell, or similar process.
        'This logon type has the additional expense of caching logon information for disconnected operations; therefore, it is inappropriate for some client/server applications,
        'such as a mail server.
        LOGON32_LOGON_INTERACTIVE = 2
        'This logon type is intended for high performance servers to authenticate plaintext passwords.

        'The LogonUser function does not cache credentials for this logon type.
        LOGON32_LOGON_NETWORK = 3
        'This logon type is intended for batch servers, where processes may be executing on behalf of a user without their direct intervention. This type is also for higher performance servers that process many plaintext authentication attempts at a time, such as mail or Web servers.
        LOGON32_LOGON_BATCH = 4
        'Indicates a service-type logon. The account provided must have the service privilege enabled.
        LOGON32_LOGON_SERVICE = 5
        'This logon type is intended for GINA DLLs logging on users who will be interactively using the computer.
        'This logon type can generate a unique audit record that shows when the workstation was unlocked.
        LOGON32_LOGON_UNLOCK = 7
        'This logon type preserves the name and password in the authentication package, which allows the server to make connections to other network servers while impersonating the client.
        'A server can accept plaintext credentials from a client, call LogonUser, verify that the user can access the system across the network, and still communicate with other servers.
        '(Windows NT:  This value is not supported.)
        LOGON32_LOGON_NETWORK_CLEARTEXT = 8
        'This logon type allows the caller to clone its current token and specify new credentials for outbound connections.
        'The new logon session has the same local identifier but uses different credentials for other network connections.
        '(Windows NT:  This value is not supported.)
        LOGON32_LOGON_NEW_CREDENTIALS = 9
    End Enum


    Private newUser As System.Security.Principal.WindowsImpersonationContext
    ''' <summary>
    ''' Starts True because no impersonation is active until Impersonator succeeds.
    ''' </summary>
    Private _undone As Boolean = True
    ' Validate the specified login credentials and establish impersonation
    Public Function Impersonator(ByVal sDomain As String, ByVal sUsername As String, ByVal sPassword As String) As Boolean
        ' Handles start at zero so the Finally block closes only the handles actually obtained.
        Dim hToken As New IntPtr(0)
        Dim hDupedToken As New IntPtr(0)
        ' Any failure inside, including the thrown error codes, ends in the Catch and comes back
        ' only as False.
        Try

            ' effettua il login dell'utente con i parametri specificati
            ' simula Dominio username/password ed ottieni token
            Dim returnValue As Boolean = LogonUser(sUsername, sDomain, sPassword,
                                     LogonType.LOGON32_LOGON_NEW_CREDENTIALS,
                                     LogonProvider.LOGON32_PROVIDER_DEFAULT,
                                     hToken)
            ' LogonUser returns an Integer; any nonzero result converts to True, and zero means
            ' failure.
            If False = returnValue Then
                Dim ret As Integer = Marshal.GetLastWin32Error()
                Throw New ApplicationException("LogonUser() failed with error code: " & ret.ToString())
            End If
            ' duplica il token simulato...
            returnValue = DuplicateToken(hToken, 2, hDupedToken)
            ' The literal 2 passed to DuplicateToken equals SecurityImpersonation; it does not
            ' follow the enum, so renumbering the enum leaves the call unchanged.
            If False = returnValue Then
                ' Read the error code before CloseHandle runs, since another API call can
                ' overwrite the thread's last Win32 error.
                Dim ret As Int32 = Marshal.GetLastWin32Error()
                CloseHandle(hToken)
                hToken = IntPtr.Zero
                Throw New ApplicationException("DuplicateToken() failed with error code: " & ret)
            End If

            ' collega al token duplicato (finchè non esci dal using dell'impersonate 
            ' assume le caratteristiche utente collegato...
            Using dupId As New System.Security.Principal.WindowsIdentity(hDupedToken)
                Dim newId As Security.Principal.WindowsImpersonationContext = dupId.Impersonate()
                ' newUser and _undone change only after Impersonate has succeeded, so a failed attempt
                ' leaves Undone True.
                newUser = newId
                _undone = False
            End Using
            Return True

        Catch ex As Exception
            ' fallimento tentativo impersonate diventare... windowsUser (incluso se l'utente non ha i privilegi necessari)
            Return False
        Finally
            ' rilascia l'oggetto token e duplicated token ricevuto come parametro token
            If hToken <> IntPtr.Zero Then
                CloseHandle(hToken)
            End If
            If hDupedToken <> IntPtr.Zero Then
                CloseHandle(hDupedToken)
            End If
        End Try
    End Function



    ' verifica se l'autenticazione Impersonata è stata ripristinata all'utente originale
    Public ReadOnly Property Undone() As Boolean
        Get
            ' True before any successful impersonation and again after Undo.
            Return _undone
        End Get
    End Property

    ''' <summary>
    ''' Call only after Impersonator has returned True; before that newUser is Nothing.
    ''' </summary>
    Public Sub Undo()
        ' ripristina utente windows originale (non piu simulato)
        newUser.Undo()
        _undone = True
    End Sub

End Class
