''' <summary>
''' The program's lookup lists. Each list is read on first access with its class's FillList over
''' the session connection (ClsVariablesSesion.Instancia.getConn) and then kept; setting it to
''' Nothing makes the next access read it again.
''' </summary>
Public Class ClsEnumerados
    ''' <summary>
    ''' Holds the one shared instance. It and every list field start as Nothing.
    ''' </summary>
    Shared _Instancia As ClsEnumerados

    Public Shared Property Instancia() As ClsEnumerados
        Get
            ' The first get creates the object, so callers never see Nothing here. After that the
            ' same object comes back until the setter replaces it.
            If ClsEnumerados._Instancia Is Nothing Then ClsEnumerados._Instancia = New ClsEnumerados
            Return ClsEnumerados._Instancia
        End Get
        Set(ByVal value As ClsEnumerados)
            ' Setting Nothing drops every cached list at once, because the next get builds a fresh
            ' object whose list fields are all unset.
            ClsEnumerados._Instancia = value
        End Set
    End Property

    Dim _lstLocalidad As List(Of localidad)
    Public Property lstLocalidad() As List(Of localidad)
        Get
            ' If FillList throws, the assignment never happens and the field stays Nothing, so the
            ' next get runs the query again.
            If _lstLocalidad Is Nothing Then _lstLocalidad = localidad.FillList(ClsVariablesSesion.Instancia.getConn)
            ' The cached list itself is returned, not a copy, so items a caller adds or removes
            ' show up for every later reader.
            Return _lstLocalidad
        End Get
        Set(ByVal value As List(Of localidad))
            ' An assigned list becomes the cache as it is. Nothing is written to the database.
            _lstLocalidad = value
        End Set
    End Property

    Dim _lstEquipoVehiculo As List(Of equipo_vehiculo)
    Public Property lstEquipoVehiculo() As List(Of equipo_vehiculo)
        Get
            If _lstEquipoVehiculo Is Nothing Then _lstEquipoVehiculo = equipo_vehiculo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstEquipoVehiculo
        End Get
        Set(ByVal value As List(Of equipo_vehiculo))
            _lstEquipoVehiculo = value
        End Set
    End Property

    Dim _lstVehiculo As List(Of vehiculo)
    Public Property lstVehiculo() As List(Of vehiculo)
        Get
            ' Each list loads on its own, so reading one list does not query the tables behind the
            ' others.
            If _lstVehiculo Is Nothing Then _lstVehiculo = vehiculo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstVehiculo
        End Get
        Set(ByVal value As List(Of vehiculo))
            _lstVehiculo = value
        End Set
    End Property

    Dim _lstChip As List(Of chip)
    Public Property lstChip() As List(Of chip)
        Get
            If _lstChip Is Nothing Then _lstChip = chip.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstChip
        End Get
        Set(ByVal value As List(Of chip))
            _lstChip = value
        End Set
    End Property

    Dim _lstzona As List(Of zona)
    Public Property lstzona() As List(Of zona)
        Get
            If _lstzona Is Nothing Then _lstzona = zona.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstzona
        End Get
        Set(ByVal value As List(Of zona))
            _lstzona = value
        End Set
    End Property

    Dim _lstPuntoInteresCat As List(Of punto_interes_categoria)
    Public Property lstPuntoInteresCat() As List(Of punto_interes_categoria)
        Get
            If _lstPuntoInteresCat Is Nothing Then _lstPuntoInteresCat = punto_interes_categoria.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstPuntoInteresCat
        End Get
        Set(ByVal value As List(Of punto_interes_categoria))
            _lstPuntoInteresCat = value
        End Set
    End Property

    Dim _lstVehiculoTipo As List(Of vehiculo_tipo)
    Public Property lstVehiculoTipo() As List(Of vehiculo_tipo)
        Get
            ' The session connection is read inside each getter, so each list loads over whatever
            ' connection the session holds when that list is first read.
            If _lstVehiculoTipo Is Nothing Then _lstVehiculoTipo = vehiculo_tipo.FillList(ClsVariablesSesion.Instancia.getConn)
            Return _lstVehiculoTipo
        End Get
        Set(ByVal value As List(Of vehiculo_tipo))
            _lstVehiculoTipo = value
        End Set
    End Property

End Class
