Imports System.Runtime.InteropServices

''' <summary>
''' Server-wide state that MainListener, LSActions and CSConnection share.
''' </summary>
Public Module modCommon
    ''' <summary>
    ''' Taken from the current directory once, when the module's fields are initialized, not at each
    ''' use; OnStart sets the current directory to the program's folder before starting the server,
    ''' so this holds that folder only if the module is first touched after that.
    ''' </summary>
    Public gOFFLINEPATH As String = Environment.CurrentDirectory
    Public gPack As BELREDOR.OMCommon.Packet
    Public gMyPack As BELREDOR.OMCommon.Packet
    Public gSTANDALONESERVER As Boolean
    Public gCSLINK As Boolean
    Public gCSCONNECTED As Boolean
    Public gCSCon As CSConnection
    Public gLINKSERVERID As Long
    Public gCOMPANYID As Long
    ''' <summary>
    ''' These strings start as String.Empty rather than Nothing, so instance members such as Trim or
    ''' Length can be called on them before any setting is loaded.
    ''' </summary>
    Public gNETWORKADDR As String = String.Empty
    Public gCOMPANYNAME As String = String.Empty
    Public gOMREGID As String = String.Empty
    Public gCHATLOG As Boolean
    Public gCHATLOGPATH As String = String.Empty
    Public gUSERID As Integer
    Public gTrace As Boolean

    ' Windows named pipes for the manager's status requests (MainListener.PipeServer).
    Public Declare Ansi Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As Integer
    ''' <summary>
    ''' Handles are passed as Integer, as CreateNamedPipe returns them; a 0 for lpOverlapped passes
    ''' no OVERLAPPED structure.
    ''' </summary>
    Public Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Integer, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' On a pipe, FlushFileBuffers waits until the client has read what was written, and
    ''' DisconnectNamedPipe discards unread data, so a reply must be flushed before disconnecting.
    ''' </summary>
    Public Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    Public Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer
End Module

Public Class Constants
    Public Const LINK_SERVER_PORT As Integer = 14221
    Public Const CHAT_SERVER_PORT As Integer = 14220
End Class

''' <summary>
''' The chat-server link settings that MainListener reads from ls.cfg and the login answer changes.
''' </summary>
Public Module LSConfigure
    Public Server As String = String.Empty
    Public LicenseKey As String = String.Empty
    Public EncryptType As String = String.Empty
    Public CustomEncryptKey As String = String.Empty
    Public UseProxy As Boolean
    Public ProxyServer As String = String.Empty
    Public ProxyPort As Integer
    Public ProxyUname As String = String.Empty
    Public ProxyPwd As String = String.Empty

    ''' <summary>
    ''' Relayed data is encrypted with gMyPack while an encryption type is set.
    ''' </summary>
    Public ReadOnly Property NeedEncrypt As Boolean
        Get
            ' AndAlso keeps Trim from being called on Nothing; a blank or whitespace-only type
            ' such as "  " counts as no encryption.
            Return EncryptType IsNot Nothing AndAlso EncryptType.Trim <> ""
        End Get
    End Property
End Module
