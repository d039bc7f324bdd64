' Base of the stand-ins in stubs/: a TCP server on 127.0.0.1 that serves each connection on a thread
' of its own.

Public MustInherit Class ServidorTcp
    Implements IDisposable

    Private ReadOnly Escucha As TcpListener

    ''' <summary>
    ''' Starts listening on 127.0.0.1 at Puerto; 0 takes a free port.
    ''' </summary>
    Protected Sub New(ByVal Puerto As Integer)
        Escucha = New TcpListener(IPAddress.Loopback, Puerto)
        Escucha.Start()
        Dim hilo As New Threading.Thread(AddressOf Aceptar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(Escucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Protected MustOverride Sub Atender(ByVal Cliente As TcpClient)

    Private Sub Aceptar()
        Try
            Do
                Dim cliente = Escucha.AcceptTcpClient()
                Dim hilo As New Threading.Thread(Sub()
                                                     Using cliente
                                                         Atender(cliente)
                                                     End Using
                                                 End Sub) With {.IsBackground = True}
                hilo.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Escucha.Stop()
    End Sub
End Class
