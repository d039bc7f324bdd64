' Carries one session's state: a MySQL connection built from shared settings, an optional
' transaction, the user, the vehicle and its points of interest, server dates and a proxy list.
' DbDomain, DbUser, DbPass, Db and DbPort are shared and read only by the constructor, so they
' must be set before an instance is built; later changes reach only instances built afterwards.
' Instancia creates one shared instance on first read, and the proxy list lives in a shared field,
' so every instance sees the same list. FechaHoy and FechaHora query the server through getConn,
' which must already be open.
Imports MySql.Data.MySqlClient

Public Class ClsVariablesSesion
    Shared _Instancia As ClsVariablesSesion
    Dim _conn As MySqlConnection
    Dim _trn As MySqlTransaction

    Shared _DbDomain As String
    Shared _DbUser As String
    Shared _DbPass As String
    Shared _Db As String
    Shared _Port As String
    ''' <summary>
    ''' Shared by every instance through Proxy; ClsGeoCoder.getProxys replaces it from the file and
    ''' deleteProxy removes entries whose request failed.
    ''' </summary>
    Shared _proxy As List(Of proxy_ip)


    Public Sub New()
        _conn = New MySqlConnection
        Try
            ' Settings never assigned are Nothing and join as empty text. Pooling is off, so each
            ' open makes a new server connection.
            _conn.ConnectionString = "server=" + ClsVariablesSesion._DbDomain + "; persist security info=False;database=" + _Db + ";logging=True;password=" + ClsVariablesSesion._DbPass + ";user id=" + ClsVariablesSesion._DbUser + ";connect timeout=150;default command timeout=160;Port=" + ClsVariablesSesion._Port + ";Pooling=false;Connection Lifetime=1; Max Pool Size=1;Allow User Variables=True;allow zero datetime=yes"
        Catch ex As Exception
            ' A bare Throw passes the original exception and stack trace on to the caller.
            Throw
        End Try
    End Sub

    Public Shared Property DbPort() As String
        Get
            Return ClsVariablesSesion._Port
        End Get
        Set(ByVal value As String)
            ClsVariablesSesion._Port = value
        End Set
    End Property

    Public Shared Property DbDomain() As String
        Get
            Return ClsVariablesSesion._DbDomain
        End Get
        Set(ByVal value As String)
            ClsVariablesSesion._DbDomain = value
        End Set
    End Property
    Public Shared Property DbUser() As String
        Get
            Return ClsVariablesSesion._DbUser
        End Get
        Set(ByVal value As String)
            ClsVariablesSesion._DbUser = value
        End Set
    End Property
    Public Shared Property DbPass() As String
        Get
            Return ClsVariablesSesion._DbPass
        End Get
        Set(ByVal value As String)
            ClsVariablesSesion._DbPass = value
        End Set
    End Property
    Public Shared Property Db() As String
        Get
            Return ClsVariablesSesion._Db
        End Get
        Set(ByVal value As String)
            ClsVariablesSesion._Db = value
        End Set
    End Property

    Public Shared Property Instancia() As ClsVariablesSesion
        Get
            ' Built with the shared settings as they stand at this first read.
            If ClsVariablesSesion._Instancia Is Nothing Then ClsVariablesSesion._Instancia = New ClsVariablesSesion
            Return ClsVariablesSesion._Instancia
        End Get
        Set(ByVal value As ClsVariablesSesion)
            ClsVariablesSesion._Instancia = value
        End Set
    End Property

    Public Property getConn() As MySqlConnection
        Get
            Return _conn
        End Get
        Set(ByVal value As MySqlConnection)
            _conn = value
        End Set
    End Property

    Public Sub IniciarTrn()
        Try
            ' Needs an open connection. If starting a transaction fails, the current one, if any, is
            ' rolled back and a new one is started.
            _trn = getConn.BeginTransaction
        Catch ex As Exception
            If Me._trn IsNot Nothing Then Me._trn.Rollback()
            ' This second attempt has no handler, so a failure here reaches the caller.
            Me._trn = getConn.BeginTransaction
        End Try
    End Sub

    Public ReadOnly Property getTrn() As MySqlTransaction
        Get
            Return _trn
        End Get
    End Property

    ''' <summary>
    ''' Public backing store for Usuario; reading it directly skips the default empty usuario.
    ''' </summary>
    Public Property _Usuario() As usuario

    Public Property _lstPuntosInteres() As List(Of punto_interes)

    Public Property EquipoVehiculo() As equipo_vehiculo

    Public Property PActual() As historial


    Public Property Usuario() As usuario
        Get
            If Me._Usuario Is Nothing Then Me._Usuario = New usuario
            Return Me._Usuario
        End Get
        Set(ByVal value As usuario)
            Me._Usuario = value
        End Set
    End Property

    Public Property lstPuntosInteres() As List(Of punto_interes)
        Get
            ' Loads once, only when nothing is cached and a vehicle is set; with no vehicle it
            ' returns Nothing. The list stays cached if EquipoVehiculo changes later, until the
            ' setter replaces it.
            If Me._lstPuntosInteres Is Nothing AndAlso Not Me.EquipoVehiculo Is Nothing Then
                Me._lstPuntosInteres = New List(Of punto_interes)
                Me._lstPuntosInteres = punto_interes.FillListByEntidad(Me.EquipoVehiculo.Vehiculo().cliente_id, Me.getConn)
            End If

            Return Me._lstPuntosInteres
        End Get
        Set(ByVal value As List(Of punto_interes))
            Me._lstPuntosInteres = value
        End Set
    End Property

    ''' <summary>
    ''' 1900-01-01 marks the server date as not yet fetched.
    ''' </summary>
    Private Property _FechaHoy() As DateTime = CDate("1900-01-01 00:00:00")

    Public ReadOnly Property FechaHoy() As DateTime
        Get
            ' Fetched once per instance: a first read at 23:59 caches that day, and reads after
            ' midnight still return it.
            If Me._FechaHoy = CDate("1900-01-01 00:00:00") Then
                Using Command As New MySqlCommand
                    With Command
                        .Connection = Me.getConn
                        .CommandText = "SELECT CURRENT_DATE()"
                        ' The scalar is turned into text and parsed back, both in the current
                        ' culture.
                        Me._FechaHoy = DateTime.Parse(.ExecuteScalar.ToString())
                    End With
                End Using
            End If
            Return Me._FechaHoy
        End Get
    End Property
    Public ReadOnly Property FechaHora() As DateTime
        Get
            ' Not cached: every read runs a new query.
            Using Command As New MySqlCommand
                With Command
                    .Connection = Me.getConn
                    .CommandText = "SELECT NOW()"
                    Return DateTime.Parse(.ExecuteScalar.ToString())
                End With
            End Using
        End Get
    End Property


    Public Property Proxy() As List(Of proxy_ip)
        Get
            If (ClsVariablesSesion._proxy Is Nothing) Then
                ClsVariablesSesion._proxy = New List(Of proxy_ip)()
            End If
            Return ClsVariablesSesion._proxy
        End Get
        Set(ByVal value As List(Of proxy_ip))
            ClsVariablesSesion._proxy = value
        End Set
    End Property

    Public Property log_secuencia() As String
    ''' <summary>
    ''' When set, getUbicacion tries the Google geocoding request after a database miss; otherwise
    ''' it returns False.
    ''' </summary>
    Public Property isProxy() As Boolean
    Public Property timeOutProxy() As Integer = 5000


    Public Property isccalertas() As Boolean
    Dim _ccalertas As List(Of String)
    Public Property ccalertas() As List(Of String)
        Get
            ' Created empty on first read, so callers never get Nothing unless the setter assigns
            ' it.
            If _ccalertas Is Nothing Then _ccalertas = New List(Of String)
            Return _ccalertas
        End Get
        Set(ByVal value As List(Of String))
            _ccalertas = value
        End Set
    End Property

End Class
