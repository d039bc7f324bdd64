' Maps client records, stored in the cliente table joined to their entidad row, onto objects that
' also carry the inherited entidad fields, and writes back the cliente columns alone. Reads run a
' SELECT of CAMPOS through a data adapter, and CargarLista and CargarFila turn each row into a
' filled object. Related vehicles, users and the entidad are loaded lazily on first access,
' through the session connection when none is given, and cached in their fields. InsertUpdate and
' Delete run inside the caller's transaction when one is passed, or open and finish their own.
' Empty strings, zeros and the 1900-01-01 date stand for NULL in both directions.
Imports MySql.Data.MySqlClient

Public Class cliente
    Inherits modEntitiesAlrero.entidad

    REM Campos/Propiedades
	Private _id As Integer
	
	Public Property id() As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property
	
	''' <summary>
	''' Foreign key to the joined entidad row; zero means none and is saved as NULL.
	''' </summary>
	Private _entidad_id As Integer
	
	Public Property entidad_id() As Integer
		Get
			Return _entidad_id
		End Get
		Set(value As Integer)
			_entidad_id = value
		End Set
	End Property
	
	Private _cuit As String
	
	Public Property cuit() As String
		Get
			Return _cuit
		End Get
		Set(value As String)
			_cuit = value
		End Set
	End Property
	
	Private _contacto As String
	
	Public Property contacto() As String
		Get
			Return _contacto
		End Get
		Set(value As String)
			_contacto = value
		End Set
	End Property
	
	''' <summary>
	''' 1900-01-01 00:00:00 marks "no date": CargarFila sets it for a NULL column and InsertUpdate
	''' sends NULL when it finds it.
	''' </summary>
	Private _fechaalta As DateTime
	
	Public Property fechaalta() As DateTime
		Get
			Return _fechaalta
		End Get
		Set(value As DateTime)
			_fechaalta = value
		End Set
	End Property
	
	Private _tipofactura As String
	
	Public Property tipofactura() As String
		Get
			Return _tipofactura
		End Get
		Set(value As String)
			_tipofactura = value
		End Set
	End Property
	
	Private _EstadoFila As Char
	
	Public Property EstadoFila() As Char
		Get
			Return _EstadoFila
		End Get
		Set(value As Char)
			_EstadoFila = value
		End Set
	End Property
	
	Private _Entidad As modEntitiesAlrero.entidad

    ''' <summary>
    ''' On the first get, when entidad_id is above zero, the entidad is filled from the database,
    ''' through conn if one is given and otherwise through the session connection. With entidad_id
    ''' at zero an empty entidad is returned. The result is cached, so a conn passed on later gets
    ''' is ignored. Set Nothing to force a reload.
    ''' </summary>
    Public Property Entidad(Optional ByVal conn As MySqlConnection = Nothing) As modEntitiesAlrero.entidad
        Get
            If _Entidad Is Nothing Then
                _Entidad = New modEntitiesAlrero.entidad
                If _entidad_id > 0 Then
                    If conn IsNot Nothing Then
                        _Entidad.FillByentidad(_entidad_id, conn)
                    Else
                        With ClsVariablesSesion.Instancia
                            _Entidad.FillByentidad(_entidad_id, .getConn)
                        End With
                    End If
                End If
            End If
            Return _Entidad
        End Get
        Set(value As modEntitiesAlrero.entidad)
            _Entidad = value
        End Set
    End Property
	
	Private _lstContacto As List(Of modEntitiesAlrero.contacto)
	
	''' <summary>
	''' Starts as an empty list and is never loaded from the database by this class; callers fill it
	''' themselves.
	''' </summary>
	Public Property lstContacto() As List(Of modEntitiesAlrero.contacto)
		Get
			If _lstContacto Is Nothing Then
				_lstContacto = New List(Of modEntitiesAlrero.contacto)
			End If
			Return _lstContacto
		End Get
		Set(value As List(Of modEntitiesAlrero.contacto))
			_lstContacto = value
		End Set
	End Property
	
	Private _lstSfGuardUser As List(Of modEntitiesAlrero.sf_guard_user)
	
	''' <summary>
	''' Loaded once, on first access, by Me.id through the session connection, so id must hold its
	''' final value before the first read. Assigning Nothing makes the next read query again.
	''' </summary>
	Public Property lstSfGuardUser() As List(Of modEntitiesAlrero.sf_guard_user)
		Get
			If _lstSfGuardUser Is Nothing Then
				_lstSfGuardUser = New List(Of modEntitiesAlrero.sf_guard_user)
                With ClsVariablesSesion.Instancia
                    _lstSfGuardUser = modEntitiesAlrero.sf_guard_user.FillListByCliente(Me.id, .getConn)
                End With
				
			End If
			Return _lstSfGuardUser
		End Get
		Set(value As List(Of modEntitiesAlrero.sf_guard_user))
			_lstSfGuardUser = value
		End Set
	End Property
	
	Private _lstUsuario As List(Of modEntitiesAlrero.usuario)
	
	Private _lstVehiculo As List(Of modEntitiesAlrero.vehiculo)
	
	''' <summary>
	''' Same lazy load as lstSfGuardUser: fetched by Me.id on first access and cached. vActivos and
	''' vInactivos both read it, so the first call to either one triggers the query.
	''' </summary>
	Public Property lstVehiculo() As List(Of modEntitiesAlrero.vehiculo)
		Get
			If _lstVehiculo Is Nothing Then
				_lstVehiculo = New List(Of modEntitiesAlrero.vehiculo)
                With ClsVariablesSesion.Instancia
                    _lstVehiculo = modEntitiesAlrero.vehiculo.FillListByCliente(Me.id, .getConn)
                End With
				
			End If
			Return _lstVehiculo
		End Get
		Set(value As List(Of modEntitiesAlrero.vehiculo))
			_lstVehiculo = value
		End Set
	End Property
	
	Private _lstZona As List(Of modEntitiesAlrero.zona)
	
	Public Property lstZona() As List(Of modEntitiesAlrero.zona)
		Get
			If _lstZona Is Nothing Then
				_lstZona = New List(Of modEntitiesAlrero.zona)
			End If
			Return _lstZona
		End Get
		Set(value As List(Of modEntitiesAlrero.zona))
			_lstZona = value
		End Set
	End Property
	

    ''' <summary>
    ''' The cliente columns carry the c. prefix, and entidad.CAMPOS is appended to them. That is why
    ''' every query here joins entidad with alias e, so that CargarFila finds both sets of columns
    ''' in one row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.entidad_id,c.cuit,c.contacto,c.fechaalta,c.tipofactura," + modEntitiesAlrero.entidad.CAMPOS
        End Get
    End Property
	
    ''' <summary>
    ''' Each field starts at the same sentinel that InsertUpdate turns into NULL, so a new,
    ''' untouched client saves its optional columns as NULL.
    ''' </summary>
    Public Sub New()
        Me.entidad_id = 0
        Me.cuit = ""
        Me.contacto = ""
        Me.fechaalta = "1900-01-01 00:00:00"
        Me.tipofactura = ""
        Me.id = 0
        Me.nya = ""
        Me.mail = ""
        Me.domicilio = ""
        Me.fecha_nac = "1900-01-01 00:00:00"
        Me.documento = 0
        Me.tipo_doc = ""
        Me.sexo = ""
        Me.observacion = ""
        Me.activo = 0
        Me.localidad_id = 0
    End Sub


    ''' <summary>
    ''' Copies only the scalar fields, own and inherited. Entidad and the lists are not copied, so
    ''' the clone loads or starts them again on first access.
    ''' </summary>
    Public Function Clone() As cliente
        Dim Tmp As New cliente
        With Tmp
            .id = id
            .entidad_id = entidad_id
            .cuit = cuit
            .contacto = contacto
            .fechaalta = fechaalta
            .tipofactura = tipofactura
            .EstadoFila = EstadoFila
            .nya = nya
            .mail = mail
            .domicilio = domicilio
            .fecha_nac = fecha_nac
            .documento = documento
            .tipo_doc = tipo_doc
            .sexo = sexo
            .observacion = observacion
            .activo = activo
            .localidad_id = localidad_id
        End With
        Return Tmp
    End Function

    REM Buscar todos los Objetos
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.cliente)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.cliente)
            With Comm
                ' No filter: returns every cliente that has a matching entidad row.
                .CommandText = "SELECT " + CAMPOS + " FROM cliente c
JOIN entidad e ON e.id=c.entidad_id"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    REM Buscar todos los Objetos en Base al ID del objeto padre
    Public Shared Function FillListByEntidad(ByVal entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.cliente)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.cliente)
            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM cliente c
JOIN entidad e ON e.id=c.entidad_id
"
                ' Appended after the newline ending the JOIN line, so the clauses stay separate.
                ' The filter is the value passed in, bound as a parameter.
                .CommandText += "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' An empty table leaves Lista unchanged, so callers get an empty list rather than Nothing. One
    ''' new object is built for each row, in row order.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntitiesAlrero.cliente))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim obj As New modEntitiesAlrero.cliente
                CargarFila(row, obj)
                Lista.Add(obj)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column falls back to its sentinel when it is DBNull. For example, a NULL fechaalta
    ''' becomes 1900-01-01, which InsertUpdate later writes back as NULL. Dates are read by parsing
    ''' the cell's text.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntitiesAlrero.cliente)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
		
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila("entidad_id"))
        Else
            O.entidad_id = 0
        End If
		
        If Fila("cuit") IsNot DBNull.Value Then
            O.cuit = CStr(Fila("cuit"))
        Else
            O.cuit = ""
        End If
		
        If Fila("contacto") IsNot DBNull.Value Then
            O.contacto = CStr(Fila("contacto"))
        Else
            O.contacto = ""
        End If
		
        If Fila("fechaalta") IsNot DBNull.Value Then
            O.fechaalta = DateTime.Parse(Fila("fechaalta").ToString)
        Else
            O.fechaalta = "1900-01-01 00:00:00"
        End If
		
        If Fila("tipofactura") IsNot DBNull.Value Then
            O.tipofactura = CStr(Fila("tipofactura"))
        Else
            O.tipofactura = ""
        End If
        'entidad
        If Fila("nya") IsNot DBNull.Value Then
            O.nya = CStr(Fila("nya"))
        Else
            O.nya = ""
        End If
		
        If Fila("mail") IsNot DBNull.Value Then
            O.mail = CStr(Fila("mail"))
        Else
            O.mail = ""
        End If
		
        If Fila("domicilio") IsNot DBNull.Value Then
            O.domicilio = CStr(Fila("domicilio"))
        Else
            O.domicilio = ""
        End If
		
        If Fila("fecha_nac") IsNot DBNull.Value Then
            O.fecha_nac = DateTime.Parse(Fila("fecha_nac").ToString)
        Else
            O.fecha_nac = "1900-01-01 00:00:00"
        End If
		
        If Fila("documento") IsNot DBNull.Value Then
            O.documento = CInt(Fila("documento"))
        Else
            O.documento = 0
        End If
		
        If Fila("tipo_doc") IsNot DBNull.Value Then
            O.tipo_doc = CStr(Fila("tipo_doc"))
        Else
            O.tipo_doc = ""
        End If
		
        If Fila("sexo") IsNot DBNull.Value Then
            O.sexo = CStr(Fila("sexo"))
        Else
            O.sexo = ""
        End If
		
        If Fila("observacion") IsNot DBNull.Value Then
            O.observacion = CStr(Fila("observacion"))
        Else
            O.observacion = ""
        End If
		
        If Fila("activo") IsNot DBNull.Value Then
            O.activo = CInt(Fila("activo"))
        Else
            O.activo = 0
        End If
		
        If Fila("localidad_id") IsNot DBNull.Value Then
            O.localidad_id = CInt(Fila("localidad_id"))
        Else
            O.localidad_id = 0
        End If
		
    End Sub

    REM Buscar Por ID del Objeto
    Public Sub FillBycliente(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM cliente c
JOIN entidad e ON e.id=c.entidad_id
WHERE c.id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' When no row matches Id, the object keeps its current values; nothing signals the
                ' miss.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


    REM Guardar Objeto 
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim MySqlParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened here when needed and is not closed afterwards, so it stays
            ' open for the caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Without _tran a local transaction is opened and then committed or rolled back here.
            ' With one, commit and rollback are left to the caller.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                ' Only the cliente columns are written; the inherited entidad fields are not saved
                ' by this method. When the id already exists, ON DUPLICATE KEY UPDATE turns the
                ' insert into an update of that row.
                Comm.CommandText = "INSERT INTO cliente (id,entidad_id,cuit,contacto,fechaalta,tipofactura) VALUES (?id,?entidad_id,?cuit,?contacto,?fechaalta,?tipofactura)
 ON DUPLICATE KEY UPDATE entidad_id=?entidad_id,cuit=?cuit,contacto=?contacto,fechaalta=?fechaalta,tipofactura=?tipofactura"
                MySqlParam = Comm.Parameters.Add("?id", MySqlDbType.Int32, 11)
                ' An id of zero is sent as NULL, so the server decides the new row's key.
                If Me.id = 0 Then
                    MySqlParam.Value = DBNull.Value
                Else
                    MySqlParam.Value = Me.id
                End If
                MySqlParam = Comm.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                If Me.entidad_id = 0 Then
                    MySqlParam.Value = DBNull.Value
                Else
                    MySqlParam.Value = Me.entidad_id
                End If
                MySqlParam = Comm.Parameters.Add("?cuit", MySqlDbType.VarChar, 13)
                If Me.cuit = "" Then
                    MySqlParam.Value = DBNull.Value
                Else
                    MySqlParam.Value = Me.cuit
                End If
                MySqlParam = Comm.Parameters.Add("?contacto", MySqlDbType.VarChar, 120)
                If Me.contacto = "" Then
                    MySqlParam.Value = DBNull.Value
                Else
                    MySqlParam.Value = Me.contacto
                End If
                MySqlParam = Comm.Parameters.Add("?fechaalta", MySqlDbType.Date, 0)
                If Me.fechaalta = CDate("1900-01-01 00:00:00") Then
                    MySqlParam.Value = DBNull.Value
                Else
                    MySqlParam.Value = Me.fechaalta
                End If
                ' Unlike the other columns, tipofactura is sent as it is, so an empty string is
                ' stored as an empty string, not NULL.
                MySqlParam = Comm.Parameters.Add("?tipofactura", MySqlDbType.VarChar, 1)
                MySqlParam.Value = Me.tipofactura
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' The caller receives a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' After a real insert the generated key is copied into id. For example, a new row
            ' given key 57 sets id to 57 and returns 57. When LastInsertedId is not above zero, id
            ' is left as it was.
            If Comm.LastInsertedId > 0 Then Me.id = CInt(Comm.LastInsertedId)
            Return CInt(Comm.LastInsertedId)
        End Using
    End Function

    REM Borrar Objeto 
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        ' Removes only the cliente row matched by Me.id, with the same transaction handling as
        ' InsertUpdate.
        Dim MySqlParam As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try

                Comm.CommandText = "DELETE FROM cliente WHERE id=?id"
                MySqlParam = Comm.Parameters.Add("?id", MySqlDbType.Int32, 11)
                MySqlParam.Value = Me.id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
        End Using
        ' Reached whenever no exception occurs, even when no row matched the id.
        Return True
    End Function

    'REM "Proceso fuera de la capa de datos"	
    Public ReadOnly Property vActivos As Integer
        Get
            If Me.lstVehiculo.Count > 0 Then
                ' A vehicle counts as active when its first equipo's last point is at most 10
                ' minutes old. For example, a point 8 minutes old counts here, and one 11 minutes
                ' old counts in vInactivos. Vehicles with no equipo are counted in neither
                ' property.
                Dim lst = From v In Me.lstVehiculo Where v.lstEquipoVehiculo.Count > 0 AndAlso DateDiff(DateInterval.Minute, v.lstEquipoVehiculo.First.UltimoPunto.fechahora, Now) <= 10
                Return lst.Count
            Else
                Return 0
            End If
        End Get
    End Property

    'REM "Proceso fuera de la capa de datos"
    Public ReadOnly Property vInactivos As Integer
        Get
            If Me.lstVehiculo.Count > 0 Then
                ' The exact complement of vActivos among vehicles that have at least one equipo:
                ' more than 10 minutes since the first equipo's last point.
                Dim lst = From v In Me.lstVehiculo Where v.lstEquipoVehiculo.Count > 0 AndAlso DateDiff(DateInterval.Minute, v.lstEquipoVehiculo.First.UltimoPunto.fechahora, Now) > 10
                Return lst.Count
            Else
                Return 0
            End If
        End Get
    End Property

    'REM "Proceso fuera de la capa de datos"
    Public ReadOnly Property vLocalidad As String
        Get
            ' Reads the name from the inherited Localidad member.
            Return Localidad.nombre
        End Get
    End Property

    'REM "Proceso fuera de la capa de datos"
    Public Shared Function FillListClientes(ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.cliente)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.cliente)
            With Comm
                ' Returns only clients whose entidad is active (activo = 1), sorted by the
                ' entidad's nya column.
                .CommandText = "SELECT " + CAMPOS + " FROM cliente c
JOIN entidad e ON e.id=c.entidad_id
 WHERE e.activo=1
 ORDER BY e.nya"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

End Class
