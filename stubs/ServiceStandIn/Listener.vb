Imports System.Net.Sockets

''' <summary>A TCP listener on 127.0.0.1 that serves each client on a thread of its own.</summary>
Public MustInherit Class Listener
    Implements IDisposable

    Private ReadOnly listener As TcpListener

    Protected Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Listen()
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Protected MustOverride Sub Serve(client As TcpClient)

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
