Partial Public Class RUser
    ''' <summary>
    ''' The user filters that a chat server's own users carry (Details field 14).
    ''' </summary>
    Public Class FilterTypes
        Public Const AL As String = "AL"
        Public Const AU As String = "AU"
        Public Const AG As String = "AG"
    End Class
End Class
