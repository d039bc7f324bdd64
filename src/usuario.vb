''' <summary>
''' Maps rows of the usuario table to objects and writes them back through MySQL commands. FillList,
''' FillListByCliente and FillByusuario select the CAMPOS columns under the alias u into a DataTable
''' and pass each row to CargarFila. Insert, Update, InsertUpdate and Delete build parameterised
''' statements from the current property values. Every write opens the connection if it is closed,
''' then either joins a transaction the caller passes in or starts its own, which it commits or
''' rolls back. The Cliente property lazily loads the related cliente from cliente_id through a
''' connection taken from ClsVariablesSesion.Instancia.
''' </summary>
Public Class usuario

    Private _id As Integer
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(value As Integer)
            Me._id = value
        End Set
    End Property

    Private _usuario As String
    ''' <summary>
    ''' Exposes the _usuario field, which holds the usuario column; the loaders, Clone and every
    ''' write method read or set it through this property.
    ''' </summary>
    Public Property dd() As String
        Get
            Return Me._usuario
        End Get
        Set(value As String)
            Me._usuario = value
        End Set
    End Property

    Private _clave As String
    Public Property clave() As String
        Get
            Return Me._clave
        End Get
        Set(value As String)
            Me._clave = value
        End Set
    End Property

    Private _cliente_id As Integer
    Public Property cliente_id() As Integer
        Get
            Return Me._cliente_id
        End Get
        Set(value As Integer)
            Me._cliente_id = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor and the loaders never set _EstadoFila, so it keeps the Char default until a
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

    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get

            ' The cliente is built on first read and then cached, so later changes to cliente_id
            ' do not reload it; setting the property to Nothing makes the next read build it
            ' again.
            If Me._Cliente Is Nothing Then

                Me._Cliente = New cliente()
                ' With cliente_id 0 (the default, and the value a NULL column loads as) the getter
                ' returns an empty cliente without calling FillBycliente.
                If Me._cliente_id > 0 Then
                    Me._Cliente.FillBycliente(Me._cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If

            Return Me._Cliente

        End Get
        Set(value As cliente)
            Me._Cliente = value
        End Set
    End Property
    ''' <summary>
    ''' Column list shared by every SELECT here; the u. prefix means each query must alias the table
    ''' as u, and CargarFila reads the same four names without the prefix.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "u.id," & "u.usuario," & "u.clave," & "u.cliente_id"
        End Get
    End Property

    ''' <summary>
    ''' id starts at 0, which InsertUpdate treats as having no key yet; the strings start empty so
    ''' dd and clave never read as Nothing.
    ''' </summary>
    Public Sub New()

        Me._id = 0
        Me._usuario = ""
        Me._clave = ""
        Me._cliente_id = 0

    End Sub

    ''' <summary>
    ''' Copies the four column values and EstadoFila but not the cached Cliente, so the copy loads
    ''' its own cliente on first access.
    ''' </summary>
    Public Function Clone() As usuario

        Dim oUsuario As New usuario
        With oUsuario
            .id = Me._id
            .dd = Me._usuario
            .clave = Me._clave
            .cliente_id = Me._cliente_id
            .EstadoFila = Me._EstadoFila
        End With
        Return oUsuario
    End Function
    ''' <summary>
    ''' Returns every row of the table, or an empty list when the table is empty; the data adapter
    ''' opens and closes the connection itself when it is closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of usuario)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim list As New List(Of usuario)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario u"

                .Connection = _Conexion

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                CargarLista(Dt, list)

            End With

            Return list

        End Using

    End Function
    Public Shared Function FillListByCliente(ByVal cliente_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of usuario)

        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            Dim list As New List(Of usuario)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario u" & vbCrLf

                ' The filter column is unqualified; with a single table in FROM it resolves to
                ' u.cliente_id. A cliente_id of 0 matches only rows that store 0, not rows where
                ' the column is NULL.
                .CommandText &= "WHERE cliente_id = ?cliente_id"

                .Parameters.AddWithValue("?cliente_id", cliente_id)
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
    ''' Appends one new usuario per row to Lista without clearing it first, so any entries already
    ''' in the list stay ahead of the loaded ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of usuario))

        Dim Row As DataRow
        Dim _usuario As usuario

        If Dt.Rows.Count > 0 Then

            For Each Row In Dt.Rows

                _usuario = New usuario()
                CargarFila(Row, _usuario)

                Lista.Add(_usuario)

            Next

        End If

    End Sub
    ''' <summary>
    ''' Each DBNull becomes the value the constructor uses, 0 or an empty string, so a loaded object
    ''' never holds DBNull; other values are converted implicitly to the property type.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As usuario)

        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Not Fila("usuario") Is DBNull.Value Then
            O.dd = Fila("usuario")
        Else
            O.dd = ""
        End If
        If Not Fila("clave") Is DBNull.Value Then
            O.clave = Fila("clave")
        Else
            O.clave = ""
        End If
        If Not Fila("cliente_id") Is DBNull.Value Then
            O.cliente_id = Fila("cliente_id")
        Else
            O.cliente_id = 0
        End If

    End Sub
    ''' <summary>
    ''' Loads into this instance; when no row has the id, every property keeps the value it had
    ''' before the call.
    ''' </summary>
    Public Sub FillByusuario(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM usuario u WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable

                da.Fill(Dt)

                If Dt.Rows.Count > 0 Then

                    ' id identifies a single row, so only the first row is read.
                    CargarFila(Dt.Rows(0), Me)

                End If

            End With

        End Using
    End Sub

    ''' <summary>
    ''' Adds a row from dd, clave and cliente_id and stores the new key in id. When _tran is passed,
    ''' the statement runs inside the caller's transaction and the method neither commits nor rolls
    ''' it back; otherwise a private transaction wraps the one statement.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim param As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand

            ' The connection is opened here when needed but is never closed, so the caller stays
            ' responsible for it.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO usuario (" & "usuario," & "clave," & "cliente_id) VALUES (" & "?usuario," & "?clave," & "?cliente_id)"

                param = cmd.Parameters.Add("?usuario", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20)
                param.Value = Me.dd

                param = cmd.Parameters.Add("?clave", MySql.Data.MySqlClient.MySqlDbType.VarChar, 50)
                param.Value = Me.clave

                param = cmd.Parameters.Add("?cliente_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' A cliente_id of 0 is written as NULL, the inverse of CargarFila, which reads
                ' NULL back as 0.
                If Me.cliente_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.cliente_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                ' Only a transaction started here is rolled back; a passed-in one is left for the
                ' caller to end.
                If _tran Is Nothing Then tran.Rollback()

                ' Rethrows as a plain Exception that carries only the message, so callers cannot
                ' catch the original MySQL exception type.
                Throw New Exception(ex.Message)

            End Try

            ' LastInsertedId is the key the database generated for this command: if it assigns 57,
            ' id becomes 57 and 57 is returned.
            Me.id = cmd.LastInsertedId

            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Overwrites usuario, clave and cliente_id on the row whose id equals this id, with the same
    ''' transaction rules as Insert. It returns True whenever no exception is raised, including when
    ''' no row matched, because the affected-row count is not read.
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
                cmd.CommandText = "UPDATE usuario SET " & "usuario=?usuario," & "clave=?clave," & "cliente_id=?cliente_id" & " WHERE id=?id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                param.Value = Me.id

                param = cmd.Parameters.Add("?usuario", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20)
                param.Value = Me.dd

                param = cmd.Parameters.Add("?clave", MySql.Data.MySqlClient.MySqlDbType.VarChar, 50)
                param.Value = Me.clave

                param = cmd.Parameters.Add("?cliente_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.cliente_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.cliente_id
                End If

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
    ''' Inserts the row, or, when the key already exists, updates its other columns in place, all in
    ''' one statement and under the same transaction rules as Insert.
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
                cmd.CommandText = "INSERT INTO usuario (" & "id," & "usuario," & "clave," & "cliente_id) VALUES (" & "?id," & "?usuario," & "?clave," & "?cliente_id)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE " & "usuario=?usuario," & "clave=?clave," & "cliente_id=?cliente_id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL instead of as a key value, so an object that was
                ' never saved takes the insert path.
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If

                param = cmd.Parameters.Add("?usuario", MySql.Data.MySqlClient.MySqlDbType.VarChar, 20)
                param.Value = Me.dd

                param = cmd.Parameters.Add("?clave", MySql.Data.MySqlClient.MySqlDbType.VarChar, 50)
                param.Value = Me.clave

                param = cmd.Parameters.Add("?cliente_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                If Me.cliente_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.cliente_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()

                Throw New Exception(ex.Message)

            End Try

            ' When the statement updates an existing row, the driver may report 0, and this guard
            ' then keeps the current id. For example, id 12 with a matching row stays 12, while
            ' the method returns whatever the driver reported.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If

            Return cmd.LastInsertedId
        End Using

    End Function
    ''' <summary>
    ''' Removes the row whose id equals this id and returns True unless an exception is raised; the
    ''' object's properties are left unchanged.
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
                cmd.CommandText = "DELETE FROM usuario WHERE id=?id"

                param = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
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
