' Starts and stops the server by delegating to MainListener.
Imports BELREDOR.OMSockets

Public Class main

    Sub Start()

        MainListener.Start()
    End Sub

    Sub StopServer()
        MainListener.EndListen()
    End Sub

End Class
