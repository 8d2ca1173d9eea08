Imports System.ServiceProcess

''' <summary>
''' The Windows service VeldaLorLS that the manager installs; it runs from the program's folder.
''' </summary>
Public Class VeldaLorService
    Inherits ServiceBase

    Private ReadOnly _main As New main

    Public Sub New()
        ServiceName = "VeldaLorLS"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New VeldaLorService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        _main.Start()
    End Sub

    Protected Overrides Sub OnStop()
        _main.StopServer()
    End Sub
End Class
