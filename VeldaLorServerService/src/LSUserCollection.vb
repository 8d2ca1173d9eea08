' Keeps a process-wide registry of users in two shared dictionaries, local users keyed by integer
' and remote users keyed by string. Init must run before any other member, because both
' dictionaries are Nothing until then. Each add replaces any existing entry and raises its
' presence flag, and each removal recomputes the flag from the count. Dispose shuts every user
' down before emptying both dictionaries.
Imports BELREDOR.OMCommon

Public Class LSUserCollection
    Private Shared _users As SafeDictionary(Of Integer, BELREDOR.OMUser.User)
    Private Shared _rusers As SafeDictionary(Of String, BELREDOR.OMUser.User)

    ''' <summary>
    ''' These cached presence flags let callers test for users without touching the dictionaries.
    ''' </summary>
    Private Shared _hasUsers, _hasRUsers As Boolean
    Public Shared ReadOnly Property HasUsers As Boolean
        Get
            Return _hasUsers
        End Get
    End Property
    Public Shared ReadOnly Property HasRemoteUsers As Boolean
        Get
            Return _hasRUsers
        End Get
    End Property
    Public Shared Sub Init()
        _users = New SafeDictionary(Of Integer, BELREDOR.OMUser.User)()
        _rusers = New SafeDictionary(Of String, BELREDOR.OMUser.User)()
    End Sub
    Public Shared Sub Add(key As Integer, user As BELREDOR.OMUser.User)
        ' Removing first makes a repeated key replace the earlier user instead of failing the Add.
        If _users.ContainsKey(key) Then
            _users.Remove(key)
        End If
        _users.Add(key, user)
        _hasUsers = True
    End Sub
    Public Shared Sub Remove(key As Integer)
        _users.Remove(key)
        _hasUsers = _users.Count > 0
    End Sub
    Public Shared Function CheckUserExists(key As Integer) As Boolean
        Return _users.ContainsKey(key)
    End Function
    Public Shared Function GetUser(key As Integer) As BELREDOR.OMUser.User
        Dim ret As BELREDOR.OMUser.User = Nothing
        Try
            ' Any exception from the lookup is swallowed, so the caller gets Nothing instead.
            ret = _users(key)
        Catch ex As Exception

        End Try

        Return ret
    End Function
    Public Shared Function GetUsers() As BELREDOR.OMUser.User()
        ' The upper bound is Count - 1, so an empty registry gives a bound of -1, which makes a
        ' zero-length array.
        Dim ret(_users.Count - 1) As BELREDOR.OMUser.User
        _users.Values.CopyTo(ret, 0)
        Return ret
    End Function
    Public Shared Sub AddRemoteUser(key As String, user As BELREDOR.OMUser.User)
        If _rusers.ContainsKey(key) Then
            _rusers.Remove(key)
        End If
        _rusers.Add(key, user)
        _hasRUsers = True
    End Sub
    Public Shared Sub RemoveRemoteUser(key As String)
        _rusers.Remove(key)
        _hasRUsers = _rusers.Count > 0
    End Sub
    Public Shared Function CheckRemoteUserExists(key As String) As Boolean
        Return _rusers.ContainsKey(key)
    End Function
    Public Shared Function GetRemoteUser(key As String) As BELREDOR.OMUser.User
        ' Unlike GetUser, a failing lookup here reaches the caller.
        Return _rusers.Item(key)
    End Function
    Public Shared Function GetRemoteUsers() As BELREDOR.OMUser.User()
        Dim ret As BELREDOR.OMUser.User() = New BELREDOR.OMUser.User(_rusers.Count - 1) {}
        _rusers.Values.CopyTo(ret, 0)
        Return ret
    End Function
    Public Shared Sub RemoveAllRemoteUsers()
        _rusers.Clear()
        _hasRUsers = False
    End Sub
    Public Shared Sub Dispose()
        Try
            For Each u As BELREDOR.OMUser.User In _users.Copy()
                ' A Try around each user keeps one failing close from stopping the rest.
                Try
                    u.CloseConnection()
                Catch
                End Try
            Next
            For Each u As BELREDOR.OMUser.User In _rusers.Copy()
                Try
                    ' Remote users are disposed rather than just having their connection closed.
                    u.Dispose()
                Catch
                End Try
            Next
            _users.Clear()
            _rusers.Clear()
            _hasUsers = False
            _hasRUsers = False
        Catch ex As Exception
        End Try
    End Sub
End Class
