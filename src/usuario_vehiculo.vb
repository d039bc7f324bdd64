''' <summary>
''' Maps rows of the usuario_vehiculo table, each pairing a vehiculo_id with a usuario_id, to
''' objects and writes them back with MySQL commands. FillList, FillListByUsuario and
''' FillByusuario_vehiculo select the CAMPOS columns under the alias u into a DataTable and pass
''' each row to CargarFila. Insert, Update, InsertUpdate and Delete send parameterised statements
''' built from the current properties. Each write opens a closed connection and either joins a
''' transaction the caller supplies or runs in its own, which it commits or rolls back. The Vehiculo
''' and Usuario properties lazily load a vehiculo and an sf_guard_user through a connection from
''' ClsVariablesSesion.Instancia.
''' </summary>
Public Class usuario_vehiculo

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            Me._id = value
        End Set
    End Property

    Private _vehiculo_id As Integer
    Public Property vehiculo_id() As Integer
        Get
            Return Me._vehiculo_id
        End Get
        Set(value As Integer)
            Me._vehiculo_id = value
        End Set
    End Property

    Private _usuario_id As Integer
    Public Property usuario_id() As Integer
        Get
            Return Me._usuario_id
        End Get
        Set(value As Integer)
            Me._usuario_id = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor and the loaders never set _EstadoFila, so it holds the Char default until a
    ''' caller assigns it; Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila
        End Get
        Set(value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    Private _Vehiculo As vehiculo
    Public Property Vehiculo() As vehiculo
        Get

            ' The vehiculo is built on first read and cached, so changing vehiculo_id afterwards
            ' does not reload it; setting the property to Nothing makes the next read build it
            ' again.
            If Me._Vehiculo Is Nothing Then

                Me._Vehiculo = New vehiculo()
                ' With vehiculo_id 0, the default and the value a NULL column loads as, an empty
                ' vehiculo is returned without calling FillByvehiculo.
                If Me.vehiculo_id > 0 Then
                    Me._Vehiculo.FillByvehiculo(Me._vehiculo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return Me._Vehiculo

        End Get
        Set(value As vehiculo)
            Me._Vehiculo = value
        End Set
    End Property

    Private _Usuario As sf_guard_user
    Public Property Usuario() As sf_guard_user
        Get

            ' The cached sf_guard_user is looked up by usuario_id and follows the same rules as
            ' Vehiculo: it is built once and reset only by assigning Nothing.
            If Me._Usuario Is Nothing Then

                Me._Usuario = New sf_guard_user()
                ' A usuario_id of 0 yields an empty sf_guard_user without calling
                ' FillBysf_guard_user.
                If Me.usuario_id > 0 Then
                    Me._Usuario.FillBysf_guard_user(Me._usuario_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return Me._Usuario

        End Get
        Set(value As sf_guard_user)
            Me._Usuario = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; the u. prefix requires each query to alias the
    ''' table as u, and CargarFila reads the same names without it.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "u.id," &
                "u.vehiculo_id," &
                "u.usuario_id"
        End Get
    End Property

    ''' <summary>
    ''' Both foreign ids start at 0, and id 0 makes InsertUpdate take its insert path.
    ''' </summary>
    Public Sub New()

        Me._id = 0
        Me._vehiculo_id = 0
        Me._usuario_id = 0

    End Sub

    ''' <summary>
    ''' Copies the three ids and EstadoFila but not the cached Vehiculo or Usuario, so the copy
    ''' loads its own on first access.
    ''' </summary>
    Public Function Clone() As usuario_vehiculo

        Dim usuario_vehiculo As New usuario_vehiculo
        With usuario_vehiculo
            .id = Me._id
            .vehiculo_id = Me._vehiculo_id
            .usuario_id = Me._usuario_id
            .EstadoFila = Me._EstadoFila
        End With
        Return usuario_vehiculo
    End Function
    ''' <summary>
    ''' Returns every row, or an empty list for an empty table; the data adapter opens and closes a
    ''' closed connection by itself.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of usuario_vehiculo)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim list As New List(Of usuario_vehiculo)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_vehiculo u"

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, list)

            End With

            Return list

        End Using

    End Function
    ''' <summary>
    ''' Appends one new object per row to Lista without clearing it, so any earlier entries remain
    ''' at the front.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of usuario_vehiculo))

        Dim Row As DataRow
        Dim usuario_vehiculo As usuario_vehiculo

        If Dt.Rows.Count > 0 Then

            For Each Row In Dt.Rows

                usuario_vehiculo = New usuario_vehiculo()
                CargarFila(Row, usuario_vehiculo)

                Lista.Add(usuario_vehiculo)

            Next

        End If

    End Sub
    ''' <summary>
    ''' Each DBNull becomes 0. Unlike in usuario, the writes here do not turn 0 back into NULL, so a
    ''' NULL loaded as 0 is later saved as 0.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As usuario_vehiculo)

        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("vehiculo_id") Is DBNull.Value Then
            O.vehiculo_id = Fila("vehiculo_id")
        Else
            O.vehiculo_id = 0
        End If
        If Not Fila("usuario_id") Is DBNull.Value Then
            O.usuario_id = Fila("usuario_id")
        Else
            O.usuario_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads into this instance; when no row has the id, every property keeps its previous value.
    ''' </summary>
    Public Sub FillByusuario_vehiculo(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_vehiculo u WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then

                    ' id identifies a single row, so only the first one is read.
                    CargarFila(Dt.Rows(0), Me)

                End If

            End With

        End Using
    End Sub
    Public Shared Function FillListByUsuario(ByVal usuario_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of usuario_vehiculo)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim list As New List(Of usuario_vehiculo)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario_vehiculo u" & vbCrLf

                ' A usuario_id of 0 matches only rows that store 0, never rows where the column is
                ' NULL, because an equality test against NULL is not true in SQL.
                .CommandText &= "WHERE usuario_id = ?usuario_id"

                .Parameters.AddWithValue("?usuario_id", usuario_id)
                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, list)

            End With

            Return list

        End Using

    End Function

    ''' <summary>
    ''' Adds a row from vehiculo_id and usuario_id and stores the generated key in id. With _tran,
    ''' the statement joins the caller's transaction and is neither committed nor rolled back here;
    ''' without it, a private transaction wraps the statement.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            ' Opened when needed and left open afterwards; closing it is up to the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO usuario_vehiculo (" &
                    "vehiculo_id," &
                    "usuario_id) VALUES (" &
                    "?vehiculo_id," &
                    "?usuario_id)"

                ' Both ids are sent exactly as held, with no 0-to-NULL mapping, so an unset id is
                ' stored as 0.
                param = cmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id

                param = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                param.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                ' Only a transaction started here is rolled back; a passed-in one is left for the
                ' caller.
                If _tran Is Nothing Then tran.Rollback()

                ' Rethrows as a plain Exception that carries only the message, so the original
                ' exception type is not available to callers.
                Throw New Exception(ex.Message)

            End Try

            ' The generated key is copied into id and also returned: if the database assigns 31,
            ' both id and the result are 31.
            Me.id = cmd.LastInsertedId

            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Overwrites vehiculo_id and usuario_id on the row whose id equals this id. It returns True
    ''' whenever no exception is raised, even when no row matched, since the affected-row count is
    ''' not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE usuario_vehiculo SET " &
                    "vehiculo_id=?vehiculo_id," &
                    "usuario_id=?usuario_id" &
                    " WHERE id=?id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 11)
                param.Value = Me.id

                param = cmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id

                param = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                param.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)

            End Try

            Return True
        End Using

    End Function
    ''' <summary>
    ''' Inserts a new row or, when the key already exists, updates the other two columns of that row
    ''' in a single statement, with the same transaction rules as Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO usuario_vehiculo (" &
                "id," &
                "vehiculo_id," &
                "usuario_id) VALUES (" &
                "?id," &
                "?vehiculo_id," &
                "?usuario_id)" & vbCrLf &
                " ON DUPLICATE KEY UPDATE " &
                "vehiculo_id=?vehiculo_id," &
                "usuario_id=?usuario_id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 11)
                ' An id of 0 is sent as NULL rather than as a key value, so an object that was
                ' never saved is inserted.
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If

                param = cmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id

                param = cmd.Parameters.Add("?usuario_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                param.Value = Me.usuario_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)

            End Try

            ' On the update path, the driver may report 0, and the guard then keeps the existing
            ' id, while the return value still passes on what the driver reported.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If

            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Deletes the row whose id equals this id and returns True unless an exception is raised; the
    ''' object itself keeps its values.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM usuario_vehiculo WHERE id=?id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 11)
                param.Value = Me.id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)

            End Try

            Return True
        End Using

    End Function


End Class
