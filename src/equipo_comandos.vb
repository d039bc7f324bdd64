' Maps rows of the equipo_comandos table to objects and back through MySQL. The shared Fill
' methods run a SELECT over the CAMPOS column list into a DataTable and turn each row into an
' object through CargarLista and CargarFila. The instance methods write the current property
' values with INSERT, UPDATE, an upsert or DELETE. In both directions, an empty comandos and a
' procesado of 1900-01-01 00:00:00 stand for database NULL, which is how
' FillListByEquipoSinProcesar finds unprocessed rows. The write methods open the connection if
' needed and run either inside the caller's transaction or in one of their own.
Imports MySql.Data.MySqlClient

Public Class equipo_comandos
	
	Private _id As Integer
	Public Property id() As Integer
	Get
		Return _id
	End Get
	
	Set(ByVal value As Integer)
		_id = value
	End Set
	End Property
	
	Private _fechahora As String
	Public Property fechahora() As String
	Get
		Return _fechahora
	End Get
	
	Set(ByVal value As String)
		_fechahora = value
	End Set
	End Property
	
	Private _comandos As String
	Public Property comandos() As String
	Get
		Return _comandos
	End Get
	
	Set(ByVal value As String)
		_comandos = value
	End Set
	End Property
	
	''' <summary>
	''' The value 1900-01-01 00:00:00 marks a command as not yet processed: the writers send NULL
	''' for it, and CargarFila turns NULL back into it.
	''' </summary>
	Private _procesado As Date
	Public Property procesado() As Date
	Get
		Return _procesado
	End Get
	
	Set(ByVal value As Date)
		_procesado = value
	End Set
	End Property
	
	Private _equipo_id As Integer
	Public Property equipo_id() As Integer
	Get
		Return _equipo_id
	End Get
	
	Set(ByVal value As Integer)
		_equipo_id = value
	End Set
	End Property
	''' <summary>
	''' No query reads or writes this value; only Clone copies it.
	''' </summary>
	Private _EstadoFila As Char
	Public Property EstadoFila() As Char
	Get
		Return _EstadoFila
	End Get
	Set(ByVal value As Char)
		_EstadoFila = value
	End Set
    End Property
    ''' <summary>
    ''' The getter loads and caches this object on first read, using the session connection, so a
    ''' later change to equipo_id does not reload it.
    ''' </summary>
    Private _Equipo As equipo
    Public Property Equipo() As equipo
        Get
            If _Equipo Is Nothing Then
                _Equipo = New equipo()
                ' When equipo_id is 0 or less, the getter returns an empty equipo without
                ' querying.
                If _equipo_id > 0 Then
                    _Equipo.FillByequipo(_equipo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Equipo
        End Get
        Set(ByVal value As equipo)
            _Equipo = value
        End Set
    End Property

	''' <summary>
	''' Every column carries the alias e, so each query using this list names the table as e; the
	''' result columns keep the plain names that CargarFila reads.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "e.id,e.fechahora,e.comandos,e.procesado,e.equipo_id"
		End Get
	End Property

	Public Sub New()
		id = 0
		fechahora = ""
		comandos = ""
		' The string is converted to a Date. These defaults match what CargarFila assigns to NULL
		' columns.
		procesado = "1900-01-01 00:00:00"
		equipo_id = 0
	End Sub

	''' <summary>
	''' Equipo is not copied, so the clone loads its own equipo on first access.
	''' </summary>
	Public Function Clone() As equipo_comandos
		Dim _O As New equipo_comandos
		With _O
			.id = Me.id
			.fechahora = Me.fechahora
			.comandos = Me.comandos
			.procesado = Me.procesado
			.equipo_id = Me.equipo_id
		    .EstadoFila = Me.EstadoFila
		End With
		Return _O
	End Function

	Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of equipo_comandos)
		Using _MyCom As New MySqlCommand
			Dim _Lista As New List(Of equipo_comandos)
			With _MyCom
				.CommandText = "SELECT " & CAMPOS & " FROM equipo_comandos e"
				.Connection = _Conexion
				Dim _MyDat As New MySqlDataAdapter(_MyCom)
				Dim _Dt As New DataTable
				_MyDat.Fill(_Dt)
				CargarLista(_Dt, _Lista)
			End With
			Return _Lista
		End Using
	End Function
	Public Shared Function FillListByEquipo(ByVal equipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of equipo_comandos)
		Using _MyCom As New MySqlCommand
			Dim _Lista As New List(Of equipo_comandos)
			With _MyCom
				.CommandText = "SELECT " & CAMPOS & " FROM equipo_comandos e" & vbCrLf
				.CommandText += "WHERE equipo_id = ?equipo_id"
				.Parameters.AddWithValue("?equipo_id", equipo_id)

				.Connection = _Conexion
				Dim _MyDat As New MySqlDataAdapter(_MyCom)
				Dim _Dt As New DataTable
				_MyDat.Fill(_Dt)
				CargarLista(_Dt, _Lista)
			End With
			Return _Lista
		End Using
	End Function

	''' <summary>
	''' The method adds one object per row, in table order; an empty table leaves the list
	''' unchanged.
	''' </summary>
	Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of equipo_comandos))
		If Dt.Rows.Count > 0 Then
			For Each row As DataRow In Dt.Rows
				Dim c As New equipo_comandos
				CargarFila(row, c)
				Lista.Add(c)
			Next
		End If
	End Sub

	Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As equipo_comandos)
		If Fila("id") IsNot DBNull.Value Then
			O.id = CInt(Fila("id"))
		Else
			O.id = 0
		End If
		If Fila("fechahora") IsNot DBNull.Value Then
			' Because fechahora is a String, the parsed Date is stored as its text form.
			O.fechahora = Date.Parse(Fila("fechahora").ToString)
		Else
			O.fechahora = "1900-01-01 00:00:00"
		End If
		If Fila("comandos") IsNot DBNull.Value Then
			O.comandos = CStr(Fila("comandos"))
		Else
			O.comandos = ""
		End If
		If Fila("procesado") IsNot DBNull.Value Then
			O.procesado = Date.Parse(Fila("procesado").ToString)
		Else
			O.procesado = "1900-01-01 00:00:00"
		End If
		If Fila("equipo_id") IsNot DBNull.Value Then
			O.equipo_id = CInt(Fila("equipo_id"))
		Else
			O.equipo_id = 0
		End If
	End Sub

	Public Sub FillByequipo_comandos(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
		Using _MyCom As New MySqlCommand
			With _MyCom
				.CommandText = "SELECT " & CAMPOS & " FROM equipo_comandos e WHERE id=?id"
				.Connection = _Conexion
				.Parameters.AddWithValue("id", Id)

				Dim _MyDat As New MySqlDataAdapter(_MyCom)
				Dim _Dt As New DataTable
				_MyDat.Fill(_Dt)
				' When no row matches, the object keeps its current values.
				If _Dt.Rows.Count > 0 Then
					CargarFila(_Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' The id column is left to the database. After the insert, the generated key is copied into id
	''' and returned.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim Tran As MySqlTransaction
		Dim p As New MySqlParameter
		Using _MyCom As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			' A transaction passed by the caller is never committed or rolled back here; the
			' caller owns it. Without one, this method opens, commits or rolls back its own
			' transaction.
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			_MyCom.Transaction = Tran
			_MyCom.Connection = _Conexion
			Try
				With _MyCom
					.CommandText = "INSERT INTO equipo_comandos (fechahora,comandos,procesado,equipo_id) VALUES (?fechahora,?comandos,?procesado,?equipo_id)"
					p = .Parameters.Add("?fechahora", MySqlDbType.String, 0)
					p.Value = fechahora
					p = .Parameters.Add("?comandos", MySqlDbType.Text, 0)
					' An empty string is written as NULL, and CargarFila reads NULL back as an
					' empty string.
					If comandos = "" Then
						p.Value = DBNull.Value
					Else
						p.Value = comandos
					End If
					p = .Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
					' Example: a new object keeps procesado at 1900-01-01 00:00:00, so NULL is
					' stored, and FillListByEquipoSinProcesar will return the row.
					If procesado = "1900-01-01 00:00:00" Then
						p.Value = DBNull.Value
					Else
						p.Value = procesado
					End If
					p = .Parameters.Add("?equipo_id", MySqlDbType.Int32,11)
					p.Value = equipo_id

					.ExecuteNonQuery()

					If _tran Is Nothing Then Tran.Commit()
				End With
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				' The rethrown exception keeps only the message text, not the original exception
				' type.
				Throw New Exception(ex.Message)
			End Try
			id = CInt(_MyCom.LastInsertedId)
			Return CInt(_MyCom.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' The method returns True whenever no exception occurs, including when no row has this id.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Tran As MySqlTransaction
		Dim p As New MySqlParameter
		Using _MyCom As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			_MyCom.Transaction = Tran
			_MyCom.Connection = _Conexion
			Try
				With _MyCom
					.CommandText = "UPDATE equipo_comandos SET fechahora=?fechahora,comandos=?comandos,procesado=?procesado,equipo_id=?equipo_id WHERE id=?id"
					p = .Parameters.Add("?id", MySqlDbType.UInt32,10)
					p.Value = id
					p = .Parameters.Add("?fechahora", MySqlDbType.String, 0)
					p.Value = fechahora
					p = .Parameters.Add("?comandos", MySqlDbType.Text, 0)
					If comandos = "" Then
						p.Value = DBNull.Value
					Else
						p.Value = comandos
					End If
					p = .Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
					If procesado = "1900-01-01 00:00:00" Then
						p.Value = DBNull.Value
					Else
						p.Value = procesado
					End If
					p = .Parameters.Add("?equipo_id", MySqlDbType.Int32,11)
					p.Value = equipo_id

					.ExecuteNonQuery()

					If _tran Is Nothing Then Tran.Commit()
				End With
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
	End Function
	Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
		Dim Tran As MySqlTransaction
		Dim p As New MySqlParameter
		Using _MyCom As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			_MyCom.Transaction = Tran
			_MyCom.Connection = _Conexion
			Try
				With _MyCom
                    .CommandText = "INSERT INTO equipo_comandos (id,fechahora,comandos,procesado,equipo_id) VALUES (?id,?fechahora,?comandos,?procesado,?equipo_id)" & vbCrLf _
                     & " ON DUPLICATE KEY UPDATE fechahora=?fechahora,comandos=?comandos,procesado=?procesado,equipo_id=?equipo_id"
					p = .Parameters.Add("?id", MySqlDbType.UInt32,10)
					' An id of 0 is sent as NULL, so the database assigns a new key and inserts a
					' row. A nonzero id that already exists triggers the ON DUPLICATE KEY branch
					' and updates that row instead.
					If id = 0 Then
						p.Value = DBNull.Value
					Else
						p.Value = id
					End If
					p = .Parameters.Add("?fechahora", MySqlDbType.String, 0)
					p.Value = fechahora
					p = .Parameters.Add("?comandos", MySqlDbType.Text, 0)
					If comandos = "" Then
						p.Value = DBNull.Value
					Else
						p.Value = comandos
					End If
					p = .Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
					If procesado = "1900-01-01 00:00:00" Then
						p.Value = DBNull.Value
					Else
						p.Value = procesado
					End If
					p = .Parameters.Add("?equipo_id", MySqlDbType.Int32,11)
					p.Value = equipo_id

					.ExecuteNonQuery()

					If _tran Is Nothing Then Tran.Commit()
				End With
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			' The id property is overwritten only by a positive key, so an update of an existing
			' row keeps the current id.
			If _MyCom.LastInsertedId > 0 Then
				id = CInt(_MyCom.LastInsertedId)
			End If
			Return CInt(_MyCom.LastInsertedId)
		End Using
	End Function
	''' <summary>
	''' The method deletes by id only. The object keeps its values afterwards, so a later Insert
	''' would store them again under a new key.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
		Dim Tran As MySqlTransaction
		Dim p As New MySqlParameter
		Using _MyCom As New MySqlCommand
			If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
			If _tran Is Nothing Then
				Tran = _Conexion.BeginTransaction()
			Else
				Tran = _tran
			End If
			_MyCom.Transaction = Tran
			_MyCom.Connection = _Conexion
			Try
				With _MyCom
					.CommandText = "DELETE FROM equipo_comandos WHERE id=?id"
					p = .Parameters.Add("?id", MySqlDbType.UInt32,10)
					p.Value = id

					.ExecuteNonQuery()

					If _tran Is Nothing Then Tran.Commit()
				End With
			Catch ex As Exception
				If _tran Is Nothing Then Tran.Rollback()
				Throw New Exception(ex.Message)
			End Try
			Return True
		End Using
    End Function
    Public Shared Function FillListByEquipoSinProcesar(ByVal equipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of equipo_comandos)
        Using _MyCom As New MySqlCommand
            Dim _Lista As New List(Of equipo_comandos)
            With _MyCom
                .CommandText = "SELECT " & CAMPOS & " FROM equipo_comandos e" & vbCrLf
                ' NULL in procesado marks an unprocessed command, which is the value the writers
                ' produce for the 1900-01-01 00:00:00 default.
                .CommandText += "WHERE equipo_id = ?equipo_id AND procesado IS NULL"
                .Parameters.AddWithValue("?equipo_id", equipo_id)
                .Connection = _Conexion
                Dim _MyDat As New MySqlDataAdapter(_MyCom)
                Dim _Dt As New DataTable
                _MyDat.Fill(_Dt)
                CargarLista(_Dt, _Lista)
            End With
            Return _Lista
        End Using
    End Function

End Class
