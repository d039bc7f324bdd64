''' <summary>
''' Stores a proxy's Ip string, integer Port and integer Fallo without validation; Serializable lets
''' the runtime's serializers copy the private backing fields.
''' </summary>
<Serializable()>
Public Class proxy_ip
    Private _ip As String
    ''' <summary>
    ''' Any string, including Nothing, is kept exactly as given.
    ''' </summary>
    Public Property Ip() As String
        Set(ByVal Value As String)
            _ip = Value
        End Set
        Get
            Return (_ip)
        End Get
    End Property
    Private _port As Integer
    ''' <summary>
    ''' Not range-checked, so out-of-range port numbers are stored too.
    ''' </summary>
    Public Property Port() As Integer
        Set(ByVal Value As Integer)
            _port = Value
        End Set
        Get
            Return (_port)
        End Get
    End Property
    Private _fallo As Integer
    ''' <summary>
    ''' Defaults to zero until it is set.
    ''' </summary>
    Public Property Fallo() As Integer
        Set(ByVal Value As Integer)
            _fallo = Value
        End Set
        Get
            Return (_fallo)
        End Get
    End Property
End Class
