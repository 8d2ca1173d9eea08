' Extends User with plain per-user fields exposed as read/write properties: names, email, host,
' group, a file flag, a file table, a target socket object, filter settings and details. The
' receive, disconnect and send overrides have empty bodies. The only logic is the private
' SplitData, which logs a semicolon-separated string and keeps part of it in an internal buffer.
' No property touches another, so they can be set in any order.
Imports BELREDOR.OMSockets
Imports BELREDOR.OMCommon
Imports BELREDOR.OMLS
Imports BELREDOR.OMUser

Imports System.Text
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Messaging
Imports System.Data.SqlClient


Public Class RUser
    Inherits User

    Private _userName As String
    Private _email As String
    Private _hostName As String
    Private _displayName As String
    Private _groupName As String
    Private _bolFile As Boolean
    ''' <summary>
    ''' Starts as an empty table, so Files is non-null on a new instance, though the setter can
    ''' replace it with Nothing.
    ''' </summary>
    Private _files As Hashtable = New Hashtable
    ''' <summary>
    ''' Typed as Object, so any value is accepted and readers must cast it themselves.
    ''' </summary>
    Private _toUserSocket As Object


    Private _filterType As String
    Private _filterUsers As String

    Private _details As String
    ''' <summary>
    ''' Only SplitData writes this buffer, and nothing in this class reads it.
    ''' </summary>
    Private _receivedData As New StringBuilder


    Public Property User_Name() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

    Public Property Host_Name() As String
        Get
            Return _hostName
        End Get
        Set(ByVal Value As String)
            _hostName = Value
        End Set
    End Property

    Public Property Display_Name() As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property

    Public Property Group_Name() As String
        Get
            Return _groupName
        End Get
        Set(ByVal Value As String)
            _groupName = Value
        End Set
    End Property

    Public Property bolFile() As Boolean
        Get
            Return _bolFile
        End Get
        Set(ByVal Value As Boolean)
            _bolFile = Value
        End Set
    End Property


    Public Property Files() As Hashtable
        Get
            Return _files
        End Get
        Set(ByVal Value As Hashtable)
            _files = Value
        End Set
    End Property

    Public Property ToUserSocket() As Object
        Get
            Return _toUserSocket
        End Get
        Set(ByVal Value As Object)
            _toUserSocket = Value
        End Set
    End Property

    Public Property FilterType() As String
        Get
            Return _filterType
        End Get
        Set(ByVal Value As String)
            _filterType = Value
        End Set
    End Property

    Public Property FilterUsers() As String
        Get
            Return _filterUsers
        End Get
        Set(ByVal Value As String)
            _filterUsers = Value
        End Set
    End Property

    Public Property Details() As String
        Get
            Return _details
        End Get
        Set(ByVal Value As String)
            _details = Value
        End Set
    End Property

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
    End Sub

    Private Sub SplitData(ByVal strData As String)
        Try
            Func.AppendFile(strData + vbCrLf)
            ' Splitting on ';' gives one more element than there are separators, and the loop
            ' below runs UBound times, so it only runs when the string holds at least one ';'.
            Dim args() As String = Split(strData, ";")
            Dim i As Integer
            For i = 0 To UBound(args) - 1
                _receivedData = New StringBuilder
            Next
            ' After the loop i equals UBound(args), so only the last field is appended: for
            ' "a;b;c" the buffer is reset twice and ends holding "c". With no ';' the loop never
            ' runs, i stays 0, and the whole string is added to whatever the buffer already held.
            _receivedData.Append(args(i))
        Catch ex As Exception
            Func.AppendFile("*** Error in Split_Data: " + ex.Message)
        End Try
    End Sub
End Class
