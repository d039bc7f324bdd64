' Maps rows of the alarma_detenido_horario MySQL table to objects that hold a from/to time window
' tied to a parent alarma_detenido by its id. The three read methods select the CAMPOS column list
' into a DataTable and pass each row to CargarFila, which turns NULL columns into zero or the
' 1900-01-01 sentinel. Insert, Update, InsertUpdate and Delete open the connection if needed, then
' either join the caller's transaction or start their own, and commit or roll back only a
' transaction they started. All three write methods that send times send only the time-of-day part
' of each Date. The parent object is loaded lazily, through the session connection, the first time
' it is read.
Imports MySql.Data.MySqlClient


Public Class alarma_detenido_horario
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _hora_desde As Date
    Public Property hora_desde() As Date
        Get
            Return _hora_desde
        End Get
        Set(ByVal value As Date)
            _hora_desde = value
        End Set
    End Property
    Private _hora_hasta As Date
    Public Property hora_hasta() As Date
        Get
            Return _hora_hasta
        End Get
        Set(ByVal value As Date)
            _hora_hasta = value
        End Set
    End Property
    Private _alarma_detenido_id As Integer
    Public Property alarma_detenido_id() As Integer
        Get
            Return _alarma_detenido_id
        End Get
        Set(ByVal value As Integer)
            _alarma_detenido_id = value
        End Set
    End Property
    ''' <summary>
    ''' Clone copies this value, but no load method sets it, so objects built by CargarFila keep the
    ''' Char default.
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
    Private _Alarma_detenido As Global.modEntitiesAlrero.alarma_detenido
    Public Property Alarma_detenido() As Global.modEntitiesAlrero.alarma_detenido
        Get
            ' On first read this creates an empty parent and fills it only when alarma_detenido_id
            ' is above zero, so an id of 0 yields an unfilled parent object. The result is cached,
            ' so setting alarma_detenido_id afterwards does not reload it.
            If _Alarma_detenido Is Nothing Then
                _Alarma_detenido = New Global.modEntitiesAlrero.alarma_detenido
                If _alarma_detenido_id > 0 Then _Alarma_detenido.FillByalarma_detenido(_alarma_detenido_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Alarma_detenido
        End Get
        Set(ByVal value As Global.modEntitiesAlrero.alarma_detenido)
            _Alarma_detenido = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me._id = 0
        ' Midnight on 1900-01-01 stands for "no time". CargarFila uses the same value for NULL
        ' columns, so a fresh object and a NULL row look alike.
        Me._hora_desde = DateTime.Parse("1900-01-01 00:00:00")
        Me._hora_hasta = DateTime.Parse("1900-01-01 00:00:00")
        Me._alarma_detenido_id = 0
    End Sub

    ''' <summary>
    ''' Copies the scalar fields only. The cached parent is not copied, so the clone loads its own
    ''' parent the first time it is read.
    ''' </summary>
    Public Function Clone() As alarma_detenido_horario

        Dim p As New alarma_detenido_horario()
        With p
            .id = Me.id
            .hora_desde = Me.hora_desde
            .hora_hasta = Me.hora_hasta
            .alarma_detenido_id = Me.alarma_detenido_id
            .EstadoFila = Me.EstadoFila
        End With

        Return p
    End Function

    ''' <summary>
    ''' The "a." prefix must match the table alias used in every SELECT that concatenates this list.
    ''' The bare column names are the keys that CargarFila reads from each row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.hora_desde,a.hora_hasta,a.alarma_detenido_id"
        End Get
    End Property

    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of alarma_detenido_horario)
        Using cmd As MySqlCommand = New MySqlCommand
            Dim Lista As List(Of alarma_detenido_horario) = New List(Of alarma_detenido_horario)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido_horario a"
                .Connection = _Conexion
                Dim Adapter As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim Dt As DataTable = New DataTable
                Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByAlarma_detenido(ByVal alarma_detenido_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of alarma_detenido_horario)
        Using cmd As MySqlCommand = New MySqlCommand
            Dim Lista As List(Of alarma_detenido_horario) = New List(Of alarma_detenido_horario)
            With cmd
                ' The line break keeps the appended WHERE clause apart from the table alias. The
                ' id is bound as a parameter rather than concatenated into the text.
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido_horario a" & vbCrLf
                .CommandText &= "WHERE alarma_detenido_id = ?alarma_detenido_id"
                .Parameters.AddWithValue("?alarma_detenido_id", alarma_detenido_id)
                .Connection = _Conexion
                Dim Adapter As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim Dt As DataTable = New DataTable
                Adapter.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row, in table order, to the caller's list. An empty table leaves
    ''' the list unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_detenido_horario))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New alarma_detenido_horario
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull on its own, so a row with some NULL columns still loads,
    ''' with 0 or the 1900 sentinel in those fields.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_detenido_horario)
        If (Fila("id") IsNot DBNull.Value) Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If

        If (Fila("hora_desde") IsNot DBNull.Value) Then
            ' The value is parsed from its string form. A time-only value such as 08:30:00
            ' therefore parses to 08:30 on the current date. Because writes send only TimeOfDay,
            ' that date part is never stored.
            O.hora_desde = Date.Parse(Fila("hora_desde").ToString)
        Else
            O.hora_desde = DateTime.Parse("1900-01-01 00:00:00")
        End If

        If (Fila("hora_hasta") IsNot DBNull.Value) Then
            O.hora_hasta = Date.Parse(Fila("hora_hasta").ToString)
        Else
            O.hora_hasta = DateTime.Parse("1900-01-01 00:00:00")
        End If

        If (Fila("alarma_detenido_id") IsNot DBNull.Value) Then
            O.alarma_detenido_id = CInt(Fila("alarma_detenido_id"))
        Else
            O.alarma_detenido_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this object. If no row matches, every field keeps its
    ''' previous value, so callers cannot tell a miss from a hit by the return alone.
    ''' </summary>
    Public Sub FillByalarma_detenido_horario(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As MySqlCommand = New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido_horario a WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adapter As MySqlDataAdapter = New MySqlDataAdapter(cmd)
                Dim Dt As DataTable = New DataTable
                Adapter.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts without an id so the database assigns one, then stores that generated id in this
    ''' object and returns it. When the caller passes a transaction, the row is only written once
    ''' the caller commits.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction


        Using Comm As MySqlCommand = New MySqlCommand
            Try
                ' The connection is opened on demand but not closed here; it stays open for the
                ' caller.
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If

                With Comm
                    .Transaction = tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "INSERT INTO alarma_detenido_horario (hora_desde,hora_hasta,alarma_detenido_id) VALUES (?hora_desde,?hora_hasta,?alarma_detenido_id)"
                        param = .Parameters.Add("?hora_desde", MySqlDbType.Time, 0)
                        ' Only the time of day is written. For example, hora_desde of 1900-01-01
                        ' 14:45 is sent as 14:45:00.
                        param.Value = Me.hora_desde.TimeOfDay


                        param = .Parameters.Add("?hora_hasta", MySqlDbType.Time, 0)
                        param.Value = Me.hora_hasta.TimeOfDay


                        param = .Parameters.Add("?alarma_detenido_id", MySqlDbType.UInt32, 10)
                        param.Value = Me.alarma_detenido_id


                        .ExecuteNonQuery()
                        ' A transaction supplied by the caller is left for the caller to commit or
                        ' roll back.
                        If _tran Is Nothing Then tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then tran.Rollback()
                        ' Callers receive a plain Exception that carries only the original
                        ' message, not the original exception type.
                        Throw New Exception(ex.Message)
                    End Try
                    ' LastInsertedId is read after the commit, from the same command that ran the
                    ' INSERT.
                    id = CInt(.LastInsertedId)
                End With
                Return CInt(Comm.LastInsertedId)
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Updates the row matching this object's id. It returns True whenever no exception occurs,
    ''' even if no row matched, so failures surface only as exceptions.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using Comm As MySqlCommand = New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If

                With Comm
                    .Transaction = tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "UPDATE alarma_detenido_horario SET hora_desde=?hora_desde,hora_hasta=?hora_hasta,alarma_detenido_id=?alarma_detenido_id WHERE id=?id"

                        ' Parameters are matched by name, so the order they are added in does not
                        ' need to follow the SQL text.
                        param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        param.Value = Me.id

                        param = .Parameters.Add("?hora_desde", MySqlDbType.Time, 0)
                        param.Value = Me.hora_desde.TimeOfDay


                        param = .Parameters.Add("?hora_hasta", MySqlDbType.Time, 0)
                        param.Value = Me.hora_hasta.TimeOfDay


                        param = .Parameters.Add("?alarma_detenido_id", MySqlDbType.UInt32, 10)
                        param.Value = Me.alarma_detenido_id



                        .ExecuteNonQuery()
                        If _tran Is Nothing Then tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then tran.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End With
                Return True
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' An id of 0 is sent as NULL, so MySQL assigns a new auto-increment id. Any other id inserts
    ''' that row, or updates it when the key already exists. For example, id 7 with an existing row
    ''' 7 overwrites its times and parent.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction

        Using Comm As MySqlCommand = New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If

                With Comm
                    .Transaction = tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "INSERT INTO alarma_detenido_horario (id,hora_desde,hora_hasta,alarma_detenido_id) VALUES (?id,?hora_desde,?hora_hasta,?alarma_detenido_id)" & vbCrLf &
                            " ON DUPLICATE KEY UPDATE hora_desde=?hora_desde,hora_hasta=?hora_hasta,alarma_detenido_id=?alarma_detenido_id"

                        param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        If (Me.id = 0) Then
                            param.Value = DBNull.Value
                        Else
                            param.Value = Me.id
                        End If

                        ' Unlike Insert and Update, these two time parameters are typed String.
                        ' The value is still the TimeOfDay TimeSpan.
                        param = .Parameters.Add("?hora_desde", MySqlDbType.String, 0)
                        param.Value = Me.hora_desde.TimeOfDay


                        param = .Parameters.Add("?hora_hasta", MySqlDbType.String, 0)
                        param.Value = Me.hora_hasta.TimeOfDay


                        param = .Parameters.Add("?alarma_detenido_id", MySqlDbType.UInt32, 10)
                        param.Value = Me.alarma_detenido_id



                        .ExecuteNonQuery()
                        If _tran Is Nothing Then tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then tran.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                    ' The guard keeps the current id whenever LastInsertedId is 0. The return
                    ' statement below still returns that 0.
                    If Comm.LastInsertedId > 0 Then
                        id = CInt(Comm.LastInsertedId)
                    End If

                End With
                Return CInt(Comm.LastInsertedId)
            Finally
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes by id alone and returns True whenever no exception is thrown. An id with no matching
    ''' row still returns True, and the object's fields are left untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction


        Using Comm As MySqlCommand = New MySqlCommand
            Try
                If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

                If _tran Is Nothing Then
                    tran = _Conexion.BeginTransaction
                Else
                    tran = _tran
                End If

                With Comm
                    .Transaction = tran
                    .Connection = _Conexion
                    Try
                        .CommandText = "DELETE FROM alarma_detenido_horario WHERE id=?id"

                        param = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                        param.Value = Me.id


                        .ExecuteNonQuery()
                        If _tran Is Nothing Then tran.Commit()
                    Catch ex As Exception
                        If _tran Is Nothing Then tran.Rollback()
                        Throw New Exception(ex.Message)
                    End Try

                End With
                Return True
            Finally
            End Try

        End Using
    End Function

End Class
