' Maps rows of the mantenimiento_servicio table to objects and writes them back. Static loaders
' run a SELECT built from CAMPOS, fill a DataTable, and turn each row into an object through
' CargarLista and CargarFila. Insert, Update, InsertUpdate and Delete persist the current fields,
' using the caller's transaction when one is given. Missing data uses sentinel values: 0, an empty
' string, or 1900-01-01. Loading turns NULL into these sentinels, and writing turns the sentinels
' of optional columns back into NULL. Servicio, Mantenimiento and lstMantenimientoAviso load
' related records on first read through the session connection, so the matching id field must be
' set before that first read.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports System.Runtime.Serialization.Formatters


Public Class mantenimiento_servicio 

	Private _id As Int32
	''' <summary>
	''' The 1900-01-01 sentinel means no date. Every writer sends it as NULL, and CargarFila puts it
	''' back when the column is NULL or not parseable.
	''' </summary>
	Private _proximo_servicio_f As Date
	''' <summary>
	''' A value of 0 is the empty sentinel. Writers send it as NULL in a UInt24 parameter.
	''' </summary>
	Private _proximo_servicio_o As Int32
	Private _aviso_fecha As Date
	Private _aviso_odometro As Int32
	Private _mantenimiento_vehiculo_id As Int32
	Private _servicio_id As Int32
	Private _observacion As String
	Private _precio As Decimal
	''' <summary>
	''' No SQL in this class reads or writes this field. Clone is the only method here that carries
	''' it over.
	''' </summary>
	Private _EstadoFila As Char

    ''' <summary>
    ''' Cache for the Servicio property. Nothing means it has not been read yet. This field and the
    ''' other cached related objects are never cleared by the loaders or writers here.
    ''' </summary>
    Private _Servicio As modEntitiesAlrero.servicio
    Private _Mantenimiento As modEntitiesAlrero.mantenimiento

    ''' <summary>
    ''' Cache for lstMantenimientoAviso. The query that fills it uses this row's id at the time of
    ''' the first read, and later changes to id do not reload it.
    ''' </summary>
    Private _lstMantenimientoAviso As List(Of modEntitiesAlrero.mantenimiento_aviso)

    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(value As Int32)
            _id = value
        End Set
    End Property

    Public Property proximo_servicio_f() As Date
        Get
            Return _proximo_servicio_f
        End Get
        Set(value As Date)
            _proximo_servicio_f = value
        End Set
    End Property

    Public Property proximo_servicio_o() As Int32
        Get
            Return _proximo_servicio_o
        End Get
        Set(value As Int32)
            _proximo_servicio_o = value
        End Set
    End Property

    Public Property aviso_fecha() As Date
        Get
            Return _aviso_fecha
        End Get
        Set(value As Date)
            _aviso_fecha = value
        End Set
    End Property

    Public Property aviso_odometro() As Int32
        Get
            Return _aviso_odometro
        End Get
        Set(value As Int32)
            _aviso_odometro = value
        End Set
    End Property

    Public Property mantenimiento_vehiculo_id() As Int32
        Get
            Return _mantenimiento_vehiculo_id
        End Get
        Set(value As Int32)
            _mantenimiento_vehiculo_id = value
        End Set
    End Property

    Public Property servicio_id() As Int32
        Get
            Return _servicio_id
        End Get
        Set(value As Int32)
            _servicio_id = value
        End Set
    End Property

    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(value As String)
            _observacion = value
        End Set
    End Property

    Public Property precio() As Decimal
        Get
            Return _precio
        End Get
        Set(value As Decimal)
            _precio = value
        End Set
    End Property


    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    
    ''' <summary>
    ''' On the first read this creates a servicio and fills it only when servicio_id &gt; 0. With
    ''' servicio_id 0 it returns an empty object, not Nothing. Later reads return the cached object
    ''' even if servicio_id has changed since.
    ''' </summary>
    Public Property Servicio() As modEntitiesAlrero.servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New modEntitiesAlrero.servicio
                If (Me._servicio_id > 0) Then _Servicio.FillByservicio(Me._servicio_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Servicio
        End Get
        Set(value As modEntitiesAlrero.servicio)
            _Servicio = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as Servicio, keyed on mantenimiento_vehiculo_id. A value of 0 yields an
    ''' unfilled mantenimiento, and the first object stays cached until it is set explicitly.
    ''' </summary>
    Public Property Mantenimiento() As modEntitiesAlrero.mantenimiento
        Get
            If _Mantenimiento Is Nothing Then
                _Mantenimiento = New modEntitiesAlrero.mantenimiento
                If (Me._mantenimiento_vehiculo_id > 0) Then _Mantenimiento.FillBymantenimiento(Me._mantenimiento_vehiculo_id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _Mantenimiento
        End Get
        Set(value As modEntitiesAlrero.mantenimiento)
            _Mantenimiento = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded once, by Me.id. Reading it before Insert assigns an id runs the lookup with id 0, and
    ''' that result stays cached.
    ''' </summary>
    Public Property lstMantenimientoAviso() As List(Of modEntitiesAlrero.mantenimiento_aviso)
        Get
            If _lstMantenimientoAviso Is Nothing Then
                _lstMantenimientoAviso = New List(Of modEntitiesAlrero.mantenimiento_aviso)
                _lstMantenimientoAviso = mantenimiento_aviso.FillListByMantenimiento_servicio(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If

            Return _lstMantenimientoAviso
        End Get
        Set(value As List(Of modEntitiesAlrero.mantenimiento_aviso))
            _lstMantenimientoAviso = value
        End Set
    End Property

    ''' <summary>
    ''' The columns carry the alias m, so every query that uses CAMPOS must name the table
    ''' "mantenimiento_servicio m". The result columns come back without the prefix, which is why
    ''' CargarFila reads them by bare name such as "id".
    ''' </summary>
    Public shared ReadOnly Property CAMPOS() As String
        Get
            return "m.id,m.proximo_servicio_f,m.proximo_servicio_o,m.aviso_fecha,m.aviso_odometro," & _
                   "m.mantenimiento_vehiculo_id,m.servicio_id,m.observacion,m.precio" 
        End Get
    End Property

	''' <summary>
	''' Sets every field to the sentinel that the writers turn into NULL. The string "1900-01-01"
	''' converts to the same midnight value that the writers compare against "1900-01-01 00:00:00".
	''' EstadoFila keeps the Char default.
	''' </summary>
	Public Sub New()
		_id = 0
		_proximo_servicio_f = "1900-01-01"
		_proximo_servicio_o = 0
		_aviso_fecha = "1900-01-01"
		_aviso_odometro = 0
		_mantenimiento_vehiculo_id = 0
		_servicio_id = 0
		_observacion = ""
		_precio = 0D
	End Sub

	''' <summary>
	''' Copies only the scalar fields and EstadoFila. The cached Servicio, Mantenimiento and aviso
	''' list are not copied, so the copy loads its own on first access.
	''' </summary>
	Public Function Clone() As mantenimiento_servicio
		Dim copia As New mantenimiento_servicio

		With copia
			.id = Me.id
			.proximo_servicio_f = Me.proximo_servicio_f
			.proximo_servicio_o = Me.proximo_servicio_o
			.aviso_fecha = Me.aviso_fecha
			.aviso_odometro = Me.aviso_odometro
			.mantenimiento_vehiculo_id = Me.mantenimiento_vehiculo_id
			.servicio_id = Me.servicio_id
			.observacion = Me.observacion
			.precio = Me.precio
            .EstadoFila = Me.EstadoFila
		End With

		Return copia
	End Function

    ''' <summary>
    ''' Returns every row of the table in no guaranteed order. The result is an empty list when the
    ''' table is empty. MySqlDataAdapter.Fill opens a closed connection for the query and closes it
    ''' afterward.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.mantenimiento_servicio)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.mantenimiento_servicio)

            With Cmd
                .CommandText = "SELECT " & mantenimiento_servicio.CAMPOS & " FROM mantenimiento_servicio m"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using

    End Function

    ''' <summary>
    ''' Returns the services that belong to one mantenimiento row. An id with no matches yields an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillListByMantenimiento(ByVal mantenimiento_vehiculo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.mantenimiento_servicio)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.mantenimiento_servicio)

            With Cmd
                .CommandText = "SELECT " & mantenimiento_servicio.CAMPOS & " FROM mantenimiento_servicio m" & vbCrLf
                .CommandText &= "WHERE m.mantenimiento_vehiculo_id = ?mantenimiento_vehiculo_id"
                .Parameters.AddWithValue("?mantenimiento_vehiculo_id", mantenimiento_vehiculo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Returns every row that uses the given servicio_id, across all maintenances.
    ''' </summary>
    Public Shared Function FillListByServicio(ByVal servicio_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.mantenimiento_servicio)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.mantenimiento_servicio)

            With Cmd
                .CommandText = "SELECT " & mantenimiento_servicio.CAMPOS & " FROM mantenimiento_servicio m" & vbCrLf
                .CommandText &= "WHERE servicio_id = ?servicio_id"
                .Parameters.AddWithValue("?servicio_id", servicio_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' For one vehicle, returns at most one row per servicio_id: the one whose parent maintenance
    ''' has the latest fecha. The correlated subquery picks that row's id for each candidate's
    ''' servicio_id, and only the candidate with a matching id survives. For example, if servicio 3
    ''' appears as row 40 in an older maintenance and as row 55 in a newer one, the subquery yields
    ''' 55 and row 40 is dropped. If two maintenances share the same fecha, the choice between them
    ''' is not defined.
    ''' </summary>
    Public Shared Function FillListByUltimoManServ(ByVal vehiculo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of modEntitiesAlrero.mantenimiento_servicio)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of modEntitiesAlrero.mantenimiento_servicio)

            With Cmd
                .CommandText = "SELECT " & mantenimiento_servicio.CAMPOS & " FROM mantenimiento_servicio m" & vbCrLf &
                               " JOIN mantenimiento m1 ON m1.id=m.mantenimiento_vehiculo_id" & vbCrLf &
                               " WHERE m1.vehiculo_id=?vehiculo_id AND" & vbCrLf &
                               " m.id = (SELECT ms.id FROM mantenimiento m2" & vbCrLf &
                               " JOIN mantenimiento_servicio ms ON ms.mantenimiento_vehiculo_id=m2.id" & vbCrLf &
                               " WHERE m2.vehiculo_id=?vehiculo_id AND ms.servicio_id=m.servicio_id" & vbCrLf &
                               " ORDER BY m2.fecha DESC LIMIT 1)" & vbCrLf
                ' One parameter serves both ?vehiculo_id placeholders, in the outer WHERE and in
                ' the subquery.
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Adds one new object per DataRow, in table order, to the list that was passed in. An empty
    ''' table leaves the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of modEntitiesAlrero.mantenimiento_servicio))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New mantenimiento_servicio
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one row into O and replaces each NULL with the sentinel the writers expect. The
    ''' numeric and string assignments rely on implicit conversion from Object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As modEntitiesAlrero.mantenimiento_servicio)
        If Not IsDBNull(Fila.Item("id")) Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        ' And, not AndAlso, evaluates both sides. This still works because DBNull.ToString gives
        ' an empty string and IsDate rejects it. The date goes through a string round trip, so
        ' parsing follows the current culture's date format.
        If Not IsDBNull(Fila.Item("proximo_servicio_f")) And IsDate(Fila.Item("proximo_servicio_f").ToString) Then
            O.proximo_servicio_f = Date.Parse(Fila.Item("proximo_servicio_f").ToString)
        Else
            O.proximo_servicio_f = "1900-01-01 00:00:00"
        End If
        If Not IsDBNull(Fila.Item("proximo_servicio_o")) Then
            O.proximo_servicio_o = Fila.Item("proximo_servicio_o")
        Else
            O.proximo_servicio_o = 0
        End If
        If Not IsDBNull(Fila.Item("aviso_fecha")) And IsDate(Fila.Item("aviso_fecha").ToString) Then
            O.aviso_fecha = Date.Parse(Fila.Item("aviso_fecha").ToString)
        Else
            O.aviso_fecha = "1900-01-01 00:00:00"
        End If
        If Not IsDBNull(Fila.Item("aviso_odometro")) Then
            O.aviso_odometro = Fila.Item("aviso_odometro")
        Else
            O.aviso_odometro = 0
        End If
        If Not IsDBNull(Fila.Item("mantenimiento_vehiculo_id")) Then
            O.mantenimiento_vehiculo_id = Fila.Item("mantenimiento_vehiculo_id")
        Else
            O.mantenimiento_vehiculo_id = 0
        End If
        If Not IsDBNull(Fila.Item("servicio_id")) Then
            O.servicio_id = Fila.Item("servicio_id")
        Else
            O.servicio_id = 0
        End If
        If Not IsDBNull(Fila.Item("observacion")) Then
            O.observacion = Fila.Item("observacion")
        Else
            O.observacion = ""
        End If
        If Not IsDBNull(Fila.Item("precio")) Then
            O.precio = Fila.Item("precio")
        Else
            O.precio = 0D
        End If
    End Sub

	''' <summary>
	''' Loads the row with the given id into this instance. If no row matches, every field is left
	''' as it was and no error is raised. Cached related objects are not reset.
	''' </summary>
	Public Sub FillBymantenimiento_servicio(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
		Using Cmd As New MySqlCommand
			With Cmd
				.CommandText = "SELECT " & mantenimiento_servicio.CAMPOS & " FROM mantenimiento_servicio m WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)
				Dim Da As New MySqlDataAdapter(Cmd)
				Dim Dt As New DataTable
				Da.Fill(Dt)
				If Dt.Rows.Count > 0 Then
					Dim Fila As DataRow = Dt.Rows(0)
					CargarFila(Fila, Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' Inserts a new row without an id, so the table's auto-increment assigns one. After a
	''' successful commit, that id is stored in Me.id and returned. Any failure is rethrown as a
	''' plain Exception carrying only the original message.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
		Dim p As MySqlParameter = New MySqlParameter
		Dim tran As MySqlTransaction

		Using cmd As New MySqlCommand

			' A connection opened here is not closed here. It stays open after the method returns,
			' because only the command is disposed.
			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			' When no transaction is passed in, this method opens its own transaction and commits
			' or rolls it back. When the caller passes one in, the caller must commit.
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try


				cmd.CommandText = "INSERT INTO mantenimiento_servicio (proximo_servicio_f,proximo_servicio_o,aviso_fecha,aviso_odometro,mantenimiento_vehiculo_id,servicio_id,observacion,precio)" &
									" VALUES (?proximo_servicio_f,?proximo_servicio_o,?aviso_fecha,?aviso_odometro,?mantenimiento_vehiculo_id,?servicio_id,?observacion,?precio)"

				'id-AI-PK
				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_f", MySqlDbType.Date, 0)
				' The string converts to a Date before comparing, so the constructor default and
				' the CargarFila fallback both match and are stored as NULL.
				If Me.proximo_servicio_f = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_f
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_o", MySqlDbType.UInt24, 5)
				If Me.proximo_servicio_o = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_o
				End If

				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?aviso_fecha", MySqlDbType.Date, 0)
				If Me.aviso_fecha = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_fecha
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?aviso_odometro", MySqlDbType.UInt24, 5)
				If Me.aviso_odometro = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_odometro
				End If

				'typ:503 len:10 Dec:0
				p = cmd.Parameters.Add("?mantenimiento_vehiculo_id", MySqlDbType.UInt32, 10)
				' The two foreign keys are always sent as they are, even when 0. Unlike the
				' optional columns, they are never turned into NULL.
				p.Value = Me.mantenimiento_vehiculo_id

				'typ:3 len:11 Dec:0
				p = cmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
				p.Value = Me.servicio_id

				'typ:253 len:250 Dec:0
				p = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				' An empty observacion is stored as NULL. A NULL read back becomes "" again, so
				' both round-trip to the same value.
				If Me.observacion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.observacion
				End If

				'typ:0 len:9 Dec:2
				p = cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 9)
				' A price of exactly 0 is stored as NULL, so a real zero price cannot be told
				' apart from a missing one after reloading.
				If Me.precio = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.precio
				End If


				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' This line is reached only after success, because the Catch block always rethrows.
			' LastInsertedId is a Long and is narrowed implicitly into the Int32 id.
			Me.id = cmd.LastInsertedId

			Return cmd.LastInsertedId

		End Using
	End Function

	''' <summary>
	''' Overwrites every column of the row whose id equals Me.id. The affected-row count is ignored,
	''' so it returns True even when no row matched. Failure surfaces only as an exception.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim p As MySqlParameter = New MySqlParameter
		Dim tran As MySqlTransaction

		Using cmd As New MySqlCommand

			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try


				cmd.CommandText = "UPDATE mantenimiento_servicio SET proximo_servicio_f=?proximo_servicio_f,proximo_servicio_o=?proximo_servicio_o,aviso_fecha=?aviso_fecha,aviso_odometro=?aviso_odometro,mantenimiento_vehiculo_id=?mantenimiento_vehiculo_id,servicio_id=?servicio_id,observacion=?observacion,precio=?precio" &
									" WHERE id=?id"

				'id-AI-PK
				p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				p.Value = Me.id

				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_f", MySqlDbType.Date, 0)
				If Me.proximo_servicio_f = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_f
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_o", MySqlDbType.UInt24, 5)
				If Me.proximo_servicio_o = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_o
				End If

				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?aviso_fecha", MySqlDbType.Date, 0)
				If Me.aviso_fecha = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_fecha
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?aviso_odometro", MySqlDbType.UInt24, 5)
				If Me.aviso_odometro = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_odometro
				End If

				'typ:503 len:10 Dec:0
				p = cmd.Parameters.Add("?mantenimiento_vehiculo_id", MySqlDbType.UInt32, 10)
				p.Value = Me.mantenimiento_vehiculo_id

				'typ:3 len:11 Dec:0
				p = cmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
				p.Value = Me.servicio_id

				'typ:253 len:250 Dec:0
				p = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If Me.observacion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.observacion
				End If

				'typ:0 len:9 Dec:2
				p = cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 9)
				If Me.precio = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.precio
				End If


				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

		End Using

		Return True

	End Function

	''' <summary>
	''' Writes this row whether or not it already exists. With id 0 the id is sent as NULL, so
	''' auto-increment creates a new row. With a nonzero id, the row is inserted under that id, or
	''' the existing row with that key is updated through ON DUPLICATE KEY UPDATE, which reuses the
	''' same named parameters. The sentinel-to-NULL rules match Insert.
	''' </summary>
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
		Dim p As MySqlParameter = New MySqlParameter
		Dim tran As MySqlTransaction

		Using cmd As New MySqlCommand

			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try


				cmd.CommandText = "INSERT INTO mantenimiento_servicio (id,proximo_servicio_f,proximo_servicio_o,aviso_fecha,aviso_odometro,mantenimiento_vehiculo_id,servicio_id,observacion,precio)" &
									" VALUES (?id,?proximo_servicio_f,?proximo_servicio_o,?aviso_fecha,?aviso_odometro,?mantenimiento_vehiculo_id,?servicio_id,?observacion,?precio)" & vbCrLf &
									" ON DUPLICATE KEY UPDATE proximo_servicio_f=?proximo_servicio_f,proximo_servicio_o=?proximo_servicio_o,aviso_fecha=?aviso_fecha,aviso_odometro=?aviso_odometro,mantenimiento_vehiculo_id=?mantenimiento_vehiculo_id,servicio_id=?servicio_id,observacion=?observacion,precio=?precio"

				'id-AI-PK
				p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				If Me.id = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.id
				End If

				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_f", MySqlDbType.Date, 0)
				If Me.proximo_servicio_f = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_f
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?proximo_servicio_o", MySqlDbType.UInt24, 5)
				If Me.proximo_servicio_o = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.proximo_servicio_o
				End If

				'typ:10 len:10 Dec:0
				p = cmd.Parameters.Add("?aviso_fecha", MySqlDbType.Date, 0)
				If Me.aviso_fecha = "1900-01-01 00:00:00" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_fecha
				End If

				'typ:509 len:5 Dec:0
				p = cmd.Parameters.Add("?aviso_odometro", MySqlDbType.UInt24, 5)
				If Me.aviso_odometro = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.aviso_odometro
				End If

				'typ:503 len:10 Dec:0
				p = cmd.Parameters.Add("?mantenimiento_vehiculo_id", MySqlDbType.UInt32, 10)
				p.Value = Me.mantenimiento_vehiculo_id

				'typ:3 len:11 Dec:0
				p = cmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
				p.Value = Me.servicio_id

				'typ:253 len:250 Dec:0
				p = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
				If Me.observacion = "" Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.observacion
				End If

				'typ:0 len:9 Dec:2
				p = cmd.Parameters.Add("?precio", MySqlDbType.Decimal, 9)
				If Me.precio = 0 Then
					p.Value = DBNull.Value
				Else
					p.Value = Me.precio
				End If


				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If


			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try

			' Me.id is replaced only when the driver reports a positive LastInsertedId, so a zero
			' result keeps the id already held. The return value is LastInsertedId unchanged.
			If cmd.LastInsertedId > 0 Then
				Me.id = cmd.LastInsertedId
			End If

			Return cmd.LastInsertedId

		End Using
	End Function

	''' <summary>
	''' Deletes the row whose id equals Me.id and leaves every field of this object, including id,
	''' unchanged. It returns True whether or not a row matched. Errors surface as a plain Exception
	''' after any rollback of the transaction this method began itself.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim p As MySqlParameter = New MySqlParameter
		Dim tran As MySqlTransaction

		Using cmd As New MySqlCommand

			If _Conexion.State <> ConnectionState.Open Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				tran = _Conexion.BeginTransaction
			Else
				tran = _tran
			End If

			cmd.Transaction = tran
			cmd.Connection = _Conexion
			Try


				cmd.CommandText = "DELETE FROM mantenimiento_servicio WHERE id=?id"

				'id-AI-PK
				p = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
				p.Value = Me.id

				cmd.ExecuteNonQuery()

				If _tran Is Nothing Then
					tran.Commit()
				End If

			Catch ex As Exception
				If _tran Is Nothing Then
					tran.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try


		End Using

		Return True

	End Function

End Class
