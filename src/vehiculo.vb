' Maps rows of the MySQL vehiculo table to vehiculo objects and writes them back, and exposes
' related data that is loaded only when first read. Every read runs one SELECT built from CAMPOS,
' and CargarLista and CargarFila turn its rows into objects, replacing NULLs with empty strings or
' zero. Insert, Update, InsertUpdate and Delete send the fields back, turning empty strings into
' NULL for some columns. The client, driver, vehicle type, equipment links and maintenance lists
' are cached in private fields after their first read, using either a given connection or the
' session connection. The v-prefixed read-only properties build display values from those cached
' objects, and Kilometers works out the distance travelled from the historial table.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.JSON
Public Class vehiculo
   Private _id As Integer
   Private _marca As String
   Private _chapa As String
   Private _tipo_vehiculo As String
   Private _color As String
   Private _combustible As String
   Private _cliente_id As Integer
   Private _vehiculo_tipo_id As Integer
   Private _odometro As Integer
   Private _conductor_id As Integer
   Private _codigo As String
   ''' <summary>
   ''' Set by callers and copied by Clone, but no query in this class reads or writes it.
   ''' </summary>
   Private _EstadoFila As Char
   ''' <summary>
   ''' These fields stay Nothing until the matching property is first read; the property getters
   ''' then fill them and return the same instance on every later read.
   ''' </summary>
   Private _Vehiculo_tipo As vehiculo_tipo
   Private _Cliente As cliente
   Private _Conductor As conductor
   Private _lstAgendaRuta As List(Of agenda_ruta)
   Private _lstEquipoVehiculo As List(Of equipo_vehiculo)
   Private _lstHojaRuta As List(Of hoja_ruta)
   Private _lstMantenimiento As List(Of mantenimiento)
   Private _lstVehiculoIcono As List(Of vehiculo_icono)
   Private _lstEquipo As List(Of equipo)
   Private _lstMantenimientoServicio As List(Of mantenimiento_servicio)

   ''' <summary>
   ''' Reads Cliente with no connection argument, so the first call loads the client through the
   ''' session connection when cliente_id is above zero; otherwise it reads nya from an empty
   ''' cliente.
   ''' </summary>
   Public ReadOnly Property vNombreCliente As String
      Get
         Return Cliente.nya
      End Get
   End Property
   ''' <summary>
   ''' Works like vNombreCliente: the first read loads the driver through the session connection
   ''' when conductor_id is above zero, otherwise it uses an empty conductor.
   ''' </summary>
   Public ReadOnly Property vConductor As String
      Get
         Return Conductor.nombre
      End Get
   End Property
   ''' <summary>
   ''' Uses the cached type list through the Vehiculo_tipo getter, so no database call is made here.
   ''' </summary>
   Public ReadOnly Property vVehiculoTipo As String
      Get
         Return Vehiculo_tipo.nombre
      End Get
   End Property
   ''' <summary>
   ''' Reading lstEquipoVehiculo here can trigger the lazy load of equipment links. When links exist
   ''' but none is current, vEquipoVehiculoActual returns a fresh equipo_vehiculo, and the Chip
   ''' check decides between its imei and an empty string.
   ''' </summary>
   Public ReadOnly Property vImei As String
      Get
         If lstEquipoVehiculo.Count > 0 Then
            If vEquipoVehiculoActual.Chip Is Nothing = False Then
               Return vEquipoVehiculoActual.Chip.imei
            Else
               Return ""
            End If
         Else
            Return ""
         End If
      End Get
   End Property
   ''' <summary>
   ''' Takes the location from the last point of the first equipment link in list order, not from
   ''' vEquipoVehiculoActual. With no links it returns Nothing rather than an empty string.
   ''' </summary>
   Public ReadOnly Property vUbicacion As String
      Get
         Dim resultado As String = Nothing
         If lstEquipoVehiculo.Count > 0 Then
            resultado = lstEquipoVehiculo.First.UltimoPunto.ubicacion
         Else

         End If
         Return resultado
      End Get
   End Property
   ''' <summary>
   ''' Like vUbicacion, this reads the first link's last point and returns its fechahora. With no
   ''' links it returns Date's default value, because Nothing assigned to a Date is the minimum
   ''' date.
   ''' </summary>
   Public ReadOnly Property vEstado As Date
      Get
         Dim resultado As Date = Nothing
         If lstEquipoVehiculo.Count > 0 Then
            resultado = lstEquipoVehiculo.First.UltimoPunto.fechahora
         Else

         End If
         Return resultado
      End Get
   End Property
   Public ReadOnly Property vTelefono As String
      Get
         ' vEquipoVehiculoActual returns either a match or a new equipo_vehiculo, so this Nothing
         ' check passes and the Chip check decides the result.
         If vEquipoVehiculoActual Is Nothing = False Then
            If vEquipoVehiculoActual.Chip Is Nothing = False Then
               Return vEquipoVehiculoActual.Chip.numero
            Else
               Return ""
            End If
         Else
            Return ""
         End If
      End Get
   End Property
   ''' <summary>
   ''' Always returns Nothing.
   ''' </summary>
   Public ReadOnly Property vImagen As Byte()
      Get
         Dim resultado As Byte() = Nothing
         Return resultado
      End Get
   End Property
   ''' <summary>
   ''' Picks the first link whose fechaalta is strictly before ClsMain.FechaHoy and whose fechabaja
   ''' is either the fixed sentinel timestamp (the code treats it as an open link) or later than
   ''' FechaHoy. For example, a link ending exactly at FechaHoy does not match. The result is never
   ''' Nothing, which callers rely on.
   ''' </summary>
   Public ReadOnly Property vEquipoVehiculoActual As equipo_vehiculo
      Get
         Dim eqVehiculos = lstEquipoVehiculo.Find(Function(x) x.fechaalta < ClsMain.FechaHoy And (x.fechabaja = "1900-01-01 00:00:00" Or x.fechabaja > ClsMain.FechaHoy))
         If eqVehiculos Is Nothing = False Then
            Return eqVehiculos
         Else
            Return New equipo_vehiculo
         End If
      End Get
   End Property
   ''' <summary>
   ''' Returns the distance covered by the vehicle between desde and hasta, both ends included
   ''' because of BETWEEN, across all of its equipment links. It subtracts the smallest odometer
   ''' reading from the largest and divides by 1000: readings of 120500.000 and 135250.500 give
   ''' 14.7505 km.
   ''' </summary>
   Public Shared Function Kilometers(vehiculoId As Integer, desde As Date, hasta As Date, ByRef _Conexion As MySqlConnection) As Decimal
      Dim resultado As Decimal
      Using _Comando As New MySqlCommand()
         With _Comando
            ' historial.distancia is the odometer in metres, kept as text, so it is cast to compare
            ' as a number.
            .CommandText = "SELECT (MAX(CAST(h.distancia AS DECIMAL(20,3))) - MIN(CAST(h.distancia AS DECIMAL(20,3)))) / 1000 AS km FROM historial h" & vbCrLf
            .CommandText &= "JOIN equipo_vehiculo ev ON ev.id=h.equipo_vehiculo_id" & vbCrLf
            .CommandText &= "WHERE ev.vehiculo_id=?vehiculo_id AND h.fechahora BETWEEN ?desde AND ?hasta"
            .Parameters.AddWithValue("?vehiculo_id", vehiculoId)
            .Parameters.AddWithValue("?desde", desde)
            .Parameters.AddWithValue("?hasta", hasta)
            .Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Tabla As New DataTable()
            ' Fill opens and closes the connection itself when it is closed, so callers may pass a
            ' closed connection.
            _Adaptador.Fill(_Tabla)
            ' An aggregate query always returns one row, so Rows(0) exists. MAX and MIN are NULL
            ' when no historial rows fall in the range, and resultado then keeps its default of
            ' zero.
            If _Tabla.Rows(0)("km") IsNot DBNull.Value Then resultado = _Tabla.Rows(0)("km")
         End With
         Return resultado
      End Using
   End Function

   Public Property id As Integer
      Get
         Return _id
      End Get
      Set(value As Integer)
         _id = value
      End Set
   End Property
   Public Property marca As String
      Get
         Return _marca
      End Get
      Set(value As String)
         _marca = value
      End Set
   End Property
   Public Property chapa As String
      Get
         Return _chapa
      End Get
      Set(value As String)
         _chapa = value
      End Set
   End Property
   Public Property tipo_vehiculo As String
      Get
         Return _tipo_vehiculo
      End Get
      Set(value As String)
         _tipo_vehiculo = value
      End Set
   End Property
   Public Property color As String
      Get
         Return _color
      End Get
      Set(value As String)
         _color = value
      End Set
   End Property
   Public Property combustible As String
      Get
         Return _combustible
      End Get
      Set(value As String)
         _combustible = value
      End Set
   End Property
   Public Property cliente_id As Integer
      Get
         Return _cliente_id
      End Get
      Set(value As Integer)
         _cliente_id = value
      End Set
   End Property
   Public Property vehiculo_tipo_id As Integer
      Get
         Return _vehiculo_tipo_id
      End Get
      Set(value As Integer)
         _vehiculo_tipo_id = value
      End Set
   End Property
   Public Property odometro As Integer
      Get
         Return _odometro
      End Get
      Set(value As Integer)
         _odometro = value
      End Set
   End Property
   Public Property conductor_id As Integer
      Get
         Return _conductor_id
      End Get
      Set(value As Integer)
         _conductor_id = value
      End Set
   End Property
   Public Property codigo As String
      Get
         Return _codigo
      End Get
      Set(value As String)
         _codigo = value
      End Set
   End Property
   Public Property EstadoFila As Char
      Get
         Return _EstadoFila
      End Get
      Set(value As Char)
         _EstadoFila = value
      End Set
   End Property
   Public Property Vehiculo_tipo As vehiculo_tipo
      Get
         If _Vehiculo_tipo Is Nothing Then
            _Vehiculo_tipo = New vehiculo_tipo()
            ' On first read, a positive vehiculo_tipo_id is looked up in the shared in-memory type
            ' list; First throws if no type with that id is in the list. With id zero, the empty
            ' vehiculo_tipo created above is cached.
            If _vehiculo_tipo_id > 0 Then _Vehiculo_tipo = ClsEnumerados.Instancia.lstVehiculoTipo.Where(Function(vt) vt.id = vehiculo_tipo_id).First
         End If
         Return _Vehiculo_tipo
      End Get
      Set(value As vehiculo_tipo)
         _Vehiculo_tipo = value
      End Set
   End Property
   ''' <summary>
   ''' The optional connection is used only on the first read, while _Cliente is still Nothing.
   ''' Later reads return the cached client whatever connection is passed, so setting the property
   ''' is the way to replace it.
   ''' </summary>
   Public Property Cliente(Optional conn As MySqlConnection = Nothing) As cliente
      Get
         If _Cliente Is Nothing Then
            _Cliente = New cliente()
            ' A cliente_id of zero or less leaves an empty cliente cached without touching the
            ' database.
            If _cliente_id > 0 Then
               If conn Is Nothing = False Then
                  _Cliente.FillBycliente(_cliente_id, conn)
               Else
                  _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
               End If
            End If
         End If
         Return _Cliente
      End Get
      Set(value As cliente)
         _Cliente = value
      End Set
   End Property
   ''' <summary>
   ''' Loads and caches like Cliente: the connection argument matters only on the first read, and a
   ''' conductor_id of zero or less yields an empty conductor with no query.
   ''' </summary>
   Public Property Conductor(Optional conn As MySqlConnection = Nothing) As conductor
      Get
         If _Conductor Is Nothing Then
            _Conductor = New conductor()
            If conductor_id > 0 Then
               If conn Is Nothing = False Then
                  _Conductor.FillByconductor(_conductor_id, conn)
               Else
                  _Conductor.FillByconductor(_conductor_id, ClsVariablesSesion.Instancia.getConn)
               End If
            End If
         End If
         Return _Conductor
      End Get
      Set(value As conductor)
         _Conductor = value
      End Set
   End Property
   Public Property lstAgendaRuta As List(Of agenda_ruta)
      Get
         If _lstAgendaRuta Is Nothing Then _lstAgendaRuta = New List(Of agenda_ruta)
         Return _lstAgendaRuta
      End Get
      Set(value As List(Of agenda_ruta))
         _lstAgendaRuta = value
      End Set
   End Property
   Public Property lstEquipoVehiculo As List(Of equipo_vehiculo)
      Get
         ' The first read queries equipo_vehiculo by this vehicle's id over the session
         ' connection, so id must be set before the list is first touched. A vehicle read before
         ' FillByvehiculo caches the links of id zero.
         If _lstEquipoVehiculo Is Nothing Then
            _lstEquipoVehiculo = New List(Of equipo_vehiculo)
            _lstEquipoVehiculo = equipo_vehiculo.FillListByVehiculo(id, ClsVariablesSesion.Instancia.getConn)
         End If
         Return _lstEquipoVehiculo
      End Get
      Set(value As List(Of equipo_vehiculo))
         _lstEquipoVehiculo = value
      End Set
   End Property
   Public Property lstHojaRuta As List(Of hoja_ruta)
      Get
         If _lstHojaRuta Is Nothing Then _lstHojaRuta = New List(Of hoja_ruta)
         Return _lstHojaRuta
      End Get
      Set(value As List(Of hoja_ruta))
         _lstHojaRuta = value
      End Set
   End Property
   Public Property lstMantenimiento As List(Of mantenimiento)
      Get
         ' The first read loads maintenance records for the current id through the session
         ' connection, with the same ordering requirement as lstEquipoVehiculo.
         If _lstMantenimiento Is Nothing Then
            _lstMantenimiento = New List(Of mantenimiento)
            _lstMantenimiento = mantenimiento.FillListByVehiculo(id, ClsVariablesSesion.Instancia.getConn)
         End If
         Return _lstMantenimiento
      End Get
      Set(value As List(Of mantenimiento))
         _lstMantenimiento = value
      End Set
   End Property
   Public Property lstMantenimientoServicio As List(Of mantenimiento_servicio)
      Get
         If _lstMantenimientoServicio Is Nothing Then
            _lstMantenimientoServicio = New List(Of mantenimiento_servicio)
            ' Filled by mantenimiento_servicio.FillListByUltimoManServ for this id on first read,
            ' then cached.
            _lstMantenimientoServicio = mantenimiento_servicio.FillListByUltimoManServ(id, ClsVariablesSesion.Instancia.getConn)
         End If
         Return _lstMantenimientoServicio
      End Get
      Set(value As List(Of mantenimiento_servicio))
         _lstMantenimientoServicio = value
      End Set
   End Property
   Public Property lstVehiculoIcono As List(Of vehiculo_icono)
      Get
         If _lstVehiculoIcono Is Nothing Then _lstVehiculoIcono = New List(Of vehiculo_icono)
         Return _lstVehiculoIcono
      End Get
      Set(value As List(Of vehiculo_icono))
         _lstVehiculoIcono = value
      End Set
   End Property

   ''' <summary>
   ''' Every SELECT in the class uses this list with the alias v, and CargarFila reads each of these
   ''' column names. A new column must be added both here and in CargarFila, or the row lookup by
   ''' name throws.
   ''' </summary>
   Public Shared ReadOnly Property CAMPOS As String
      Get
         Return "v.id,v.marca,v.chapa,v.tipo_vehiculo,v.color,v.combustible,v.cliente_id,v.vehiculo_tipo_id,v.odometro,v.conductor_id,v.codigo"
      End Get
   End Property

   ''' <summary>
   ''' Strings start as empty rather than Nothing, so the writes treat a new, unfilled object as
   ''' NULL for marca, chapa, color and codigo.
   ''' </summary>
   Public Sub New()
      id = 0
      marca = ""
      chapa = ""
      tipo_vehiculo = ""
      color = ""
      combustible = ""
      cliente_id = 0
      vehiculo_tipo_id = 0
      odometro = 0
      conductor_id = 0
      codigo = ""
   End Sub

   ''' <summary>
   ''' Copies only the scalar fields and EstadoFila. Cached client, driver, type and lists are not
   ''' copied, so the clone loads its own on first access.
   ''' </summary>
   Public Function Clone() As vehiculo
      Dim resultado As New vehiculo
      With resultado
         .id = id
         .marca = marca
         .chapa = chapa
         .tipo_vehiculo = tipo_vehiculo
         .color = color
         .combustible = combustible
         .cliente_id = cliente_id
         .vehiculo_tipo_id = vehiculo_tipo_id
         .odometro = odometro
         .conductor_id = conductor_id
         .codigo = codigo
         .EstadoFila = EstadoFila
      End With
      Return resultado
   End Function

   ''' <summary>
   ''' Returns every vehicle row. An empty table yields an empty list, never Nothing.
   ''' </summary>
   Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
      Using _Comando As New MySqlCommand()
         Dim _Lista As New List(Of vehiculo)
         With _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM vehiculo v"
            .Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Tabla As New DataTable()
            _Adaptador.Fill(_Tabla)
            CargarLista(_Tabla, _Lista)
         End With
         Return _Lista
      End Using
   End Function

   ''' <summary>
   ''' The parameter shadows the property of the same name, so the filter uses the argument passed
   ''' in.
   ''' </summary>
   Public Shared Function FillListByVehiculo_tipo(vehiculo_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
      Using _Comando As New MySqlCommand()
         Dim _Lista As New List(Of vehiculo)
         With _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM vehiculo v" & vbCrLf
            .CommandText &= "WHERE vehiculo_tipo_id = ?vehiculo_tipo_id"
            .Parameters.AddWithValue("?vehiculo_tipo_id", vehiculo_tipo_id)
            .Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Tabla As New DataTable()
            _Adaptador.Fill(_Tabla)
            CargarLista(_Tabla, _Lista)
         End With
         Return _Lista
      End Using
   End Function

   Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of vehiculo)
      Using _Comando As New MySqlCommand()
         Dim _Lista As New List(Of vehiculo)
         With _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM vehiculo v" & vbCrLf
            .CommandText &= "WHERE cliente_id = ?cliente_id"
            .Parameters.AddWithValue("?cliente_id", cliente_id)
            .Connection = _Conexion
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Tabla As New DataTable()
            _Adaptador.Fill(_Tabla)
            CargarLista(_Tabla, _Lista)
         End With
         Return _Lista
      End Using
   End Function

   ''' <summary>
   ''' Builds one new vehiculo per row in row order and appends it to the caller's list. The list is
   ''' not cleared first.
   ''' </summary>
   Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of vehiculo))
      If Dt.Rows.Count > 0 Then
         For Each Fila As DataRow In Dt.Rows
            Dim O As New vehiculo
            CargarFila(Fila, O)
            Lista.Add(O)
         Next
      End If
   End Sub

   ''' <summary>
   ''' Each column maps DBNull to an empty string or zero. Together with the writes, which turn
   ''' empty marca, chapa, color and codigo back into NULL, this makes a read and write round trip
   ''' keep NULLs for those columns.
   ''' </summary>
   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As vehiculo)
      If Not Fila("id") Is DBNull.Value Then
         O.id = CInt(Fila("id"))
      Else
         O.id = 0
      End If
      If Not Fila("marca") Is DBNull.Value Then
         O.marca = CStr(Fila("marca"))
      Else
         O.marca = ""
      End If
      If Not Fila("chapa") Is DBNull.Value Then
         O.chapa = CStr(Fila("chapa"))
      Else
         O.chapa = ""
      End If
      If Not Fila("tipo_vehiculo") Is DBNull.Value Then
         O.tipo_vehiculo = CStr(Fila("tipo_vehiculo"))
      Else
         O.tipo_vehiculo = ""
      End If
      If Not Fila("color") Is DBNull.Value Then
         O.color = CStr(Fila("color"))
      Else
         O.color = ""
      End If
      If Not Fila("combustible") Is DBNull.Value Then
         O.combustible = CStr(Fila("combustible"))
      Else
         O.combustible = ""
      End If
      If Not Fila("cliente_id") Is DBNull.Value Then
         O.cliente_id = CInt(Fila("cliente_id"))
      Else
         O.cliente_id = 0
      End If
      If Not Fila("vehiculo_tipo_id") Is DBNull.Value Then
         O.vehiculo_tipo_id = CInt(Fila("vehiculo_tipo_id"))
      Else
         O.vehiculo_tipo_id = 0
      End If
      If Not Fila("odometro") Is DBNull.Value Then
         O.odometro = CInt(Fila("odometro"))
      Else
         O.odometro = 0
      End If
      If Not Fila("conductor_id") Is DBNull.Value Then
         O.conductor_id = CInt(Fila("conductor_id"))
      Else
         O.conductor_id = 0
      End If
      If Not Fila("codigo") Is DBNull.Value Then
         O.codigo = CStr(Fila("codigo"))
      Else
         O.codigo = ""
      End If
   End Sub

   ''' <summary>
   ''' Fills this instance from the row with the given id. When no row matches, every field keeps
   ''' its previous value, and cached related objects are not reset in either case.
   ''' </summary>
   Public Sub FillByvehiculo(Id As Integer, ByRef _Conexion As MySqlConnection)
      Using _Comando As New MySqlCommand()
         With _Comando
            .CommandText = "SELECT " & CAMPOS & " FROM vehiculo v WHERE id=?id"
            .Connection = _Conexion
            .Parameters.AddWithValue("id", Id)
            Dim _Adaptador As New MySqlDataAdapter(_Comando)
            Dim _Tabla As New DataTable()
            _Adaptador.Fill(_Tabla)
            If _Tabla.Rows.Count > 0 Then
               CargarFila(_Tabla.Rows(0), Me)
            End If
         End With
      End Using
   End Sub

   ''' <summary>
   ''' Inserts a new row and returns the generated id, also storing it in id. When no transaction is
   ''' given, the method opens its own and commits or rolls it back. A transaction passed in is left
   ''' for the caller to commit or roll back.
   ''' </summary>
   Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim _Parametro As New MySqlParameter
      Dim _Transaccion As MySqlTransaction
      Using _Comando As New MySqlCommand()
         ' The connection must be open before BeginTransaction, so it is opened here if needed and
         ' is not closed afterwards.
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then
            _Transaccion = _Conexion.BeginTransaction()
         Else
            _Transaccion = _tran
         End If
         _Comando.Transaction = _Transaccion
         _Comando.Connection = _Conexion
         Try
            _Comando.CommandText = "INSERT INTO vehiculo (marca,chapa,tipo_vehiculo,color,combustible,cliente_id,vehiculo_tipo_id,odometro,conductor_id,codigo) VALUES (?marca,?chapa,?tipo_vehiculo,?color,?combustible,?cliente_id,?vehiculo_tipo_id,?odometro,?conductor_id,?codigo)"
            _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 80)
            ' An empty string is stored as NULL for marca, chapa, color and codigo.
            If marca = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = marca
            End If
            _Parametro = _Comando.Parameters.Add("?chapa", MySqlDbType.VarChar, 20)
            If chapa = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = chapa
            End If
            ' tipo_vehiculo and combustible have no empty-string check, so an empty value is
            ' stored as an empty string, not NULL.
            _Parametro = _Comando.Parameters.Add("?tipo_vehiculo", MySqlDbType.VarChar, 10)
            _Parametro.Value = tipo_vehiculo
            _Parametro = _Comando.Parameters.Add("?color", MySqlDbType.VarChar, 60)
            If color = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = color
            End If
            _Parametro = _Comando.Parameters.Add("?combustible", MySqlDbType.VarChar, 60)
            _Parametro.Value = combustible
            _Parametro = _Comando.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
            _Parametro.Value = cliente_id
            _Parametro = _Comando.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
            _Parametro.Value = vehiculo_tipo_id
            _Parametro = _Comando.Parameters.Add("?odometro", MySqlDbType.UInt32, 10)
            _Parametro.Value = odometro
            _Parametro = _Comando.Parameters.Add("?conductor_id", MySqlDbType.Int24, 6)
            _Parametro.Value = conductor_id
            _Parametro = _Comando.Parameters.Add("?codigo", MySqlDbType.VarChar, 20)
            If codigo = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = codigo
            End If
            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _Transaccion.Commit()
         Catch ex As Exception
            ' Only a transaction begun by this method is rolled back here. The original exception
            ' is replaced by a new one carrying only its message.
            If _tran Is Nothing Then _Transaccion.Rollback()
            Throw New Exception(ex.Message)
         End Try
         ' LastInsertedId holds the auto-increment value MySQL produced for this command's INSERT.
         id = CInt(_Comando.LastInsertedId)
         Return CInt(_Comando.LastInsertedId)
      End Using
   End Function

   ''' <summary>
   ''' Writes the fields to the row whose key equals id and returns True whenever no exception
   ''' occurs, even if no row matched, for example when id is zero.
   ''' </summary>
   Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim _Parametro As New MySqlParameter
      Dim _Transaccion As MySqlTransaction
      Using _Comando As New MySqlCommand()
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then
            _Transaccion = _Conexion.BeginTransaction()
         Else
            _Transaccion = _tran
         End If
         _Comando.Transaction = _Transaccion
         _Comando.Connection = _Conexion
         Try
            ' Only the columns listed in SET change; codigo is not among them, so the stored
            ' codigo keeps its value.
            _Comando.CommandText = "UPDATE vehiculo SET marca=?marca,chapa=?chapa,tipo_vehiculo=?tipo_vehiculo,color=?color,combustible=?combustible,cliente_id=?cliente_id,vehiculo_tipo_id=?vehiculo_tipo_id,odometro=?odometro,conductor_id=?conductor_id WHERE id=?id"
            _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.Int32, 11)
            _Parametro.Value = id
            _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 80)
            If marca = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = marca
            End If
            _Parametro = _Comando.Parameters.Add("?chapa", MySqlDbType.VarChar, 20)
            If chapa = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = chapa
            End If
            _Parametro = _Comando.Parameters.Add("?tipo_vehiculo", MySqlDbType.VarChar, 10)
            _Parametro.Value = tipo_vehiculo
            _Parametro = _Comando.Parameters.Add("?color", MySqlDbType.VarChar, 60)
            If color = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = color
            End If
            _Parametro = _Comando.Parameters.Add("?combustible", MySqlDbType.VarChar, 60)
            _Parametro.Value = combustible
            _Parametro = _Comando.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
            _Parametro.Value = cliente_id
            _Parametro = _Comando.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
            _Parametro.Value = vehiculo_tipo_id
            _Parametro = _Comando.Parameters.Add("?odometro", MySqlDbType.UInt32, 10)
            _Parametro.Value = odometro
            _Parametro = _Comando.Parameters.Add("?conductor_id", MySqlDbType.Int24, 6)
            _Parametro.Value = conductor_id
            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _Transaccion.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then _Transaccion.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function

   ''' <summary>
   ''' With id zero the key is sent as NULL, so MySQL assigns a new auto-increment id and inserts. A
   ''' nonzero id that already exists hits the duplicate key, and the named parameters are reused in
   ''' the UPDATE part. codigo is not written on either path.
   ''' </summary>
   Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
      Dim _Parametro As New MySqlParameter
      Dim _Transaccion As MySqlTransaction
      Using _Comando As New MySqlCommand()
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then
            _Transaccion = _Conexion.BeginTransaction()
         Else
            _Transaccion = _tran
         End If
         _Comando.Transaction = _Transaccion
         _Comando.Connection = _Conexion
         Try
            _Comando.CommandText = "INSERT INTO vehiculo (id,marca,chapa,tipo_vehiculo,color,combustible,cliente_id,vehiculo_tipo_id,odometro,conductor_id) VALUES (?id,?marca,?chapa,?tipo_vehiculo,?color,?combustible,?cliente_id,?vehiculo_tipo_id,?odometro,?conductor_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE marca=?marca,chapa=?chapa,tipo_vehiculo=?tipo_vehiculo,color=?color,combustible=?combustible,cliente_id=?cliente_id,vehiculo_tipo_id=?vehiculo_tipo_id,odometro=?odometro,conductor_id=?conductor_id"
            _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.Int32, 11)
            If id = 0 Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = id
            End If
            _Parametro = _Comando.Parameters.Add("?marca", MySqlDbType.VarChar, 80)
            If marca = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = marca
            End If
            _Parametro = _Comando.Parameters.Add("?chapa", MySqlDbType.VarChar, 20)
            If chapa = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = chapa
            End If
            _Parametro = _Comando.Parameters.Add("?tipo_vehiculo", MySqlDbType.VarChar, 10)
            _Parametro.Value = tipo_vehiculo
            _Parametro = _Comando.Parameters.Add("?color", MySqlDbType.VarChar, 60)
            If color = "" Then
               _Parametro.Value = DBNull.Value
            Else
               _Parametro.Value = color
            End If
            _Parametro = _Comando.Parameters.Add("?combustible", MySqlDbType.VarChar, 60)
            _Parametro.Value = combustible
            _Parametro = _Comando.Parameters.Add("?cliente_id", MySqlDbType.UInt32, 10)
            _Parametro.Value = cliente_id
            _Parametro = _Comando.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
            _Parametro.Value = vehiculo_tipo_id
            _Parametro = _Comando.Parameters.Add("?odometro", MySqlDbType.UInt32, 10)
            _Parametro.Value = odometro
            _Parametro = _Comando.Parameters.Add("?conductor_id", MySqlDbType.Int24, 6)
            _Parametro.Value = conductor_id
            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _Transaccion.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then _Transaccion.Rollback()
            Throw New Exception(ex.Message)
         End Try
         ' When LastInsertedId is zero, id keeps its current value, and the method returns that
         ' zero.
         If _Comando.LastInsertedId > 0 Then id = CInt(_Comando.LastInsertedId)
         Return CInt(_Comando.LastInsertedId)
      End Using
   End Function

   ''' <summary>
   ''' Deletes by id, using the same transaction handling as Insert. It returns True whenever no
   ''' exception occurs, whether or not a row was removed.
   ''' </summary>
   Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
      Dim _Parametro As New MySqlParameter
      Dim _Transaccion As MySqlTransaction
      Using _Comando As New MySqlCommand()
         If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
         If _tran Is Nothing Then
            _Transaccion = _Conexion.BeginTransaction()
         Else
            _Transaccion = _tran
         End If
         _Comando.Transaction = _Transaccion
         _Comando.Connection = _Conexion
         Try
            _Comando.CommandText = "DELETE FROM vehiculo WHERE id=?id"
            _Parametro = _Comando.Parameters.Add("?id", MySqlDbType.Int32, 11)
            _Parametro.Value = id
            _Comando.ExecuteNonQuery()
            If _tran Is Nothing Then _Transaccion.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then _Transaccion.Rollback()
            Throw New Exception(ex.Message)
         End Try
         Return True
      End Using
   End Function
End Class
