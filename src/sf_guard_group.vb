' Maps rows of the sf_guard_group table to objects and writes them back through MySQL commands.
' Reads go through FillList or FillBysf_guard_group. Both fill a DataTable and pass each row to
' CargarFila, where NULL columns become empty strings or the 1900-01-01 date that the constructor
' also sets. Insert, Update, InsertUpdate and Delete follow one pattern: open the connection if it
' is closed, then use the caller's transaction or start their own. They commit or roll back only a
' transaction they started themselves. An empty name or description is written as NULL, so a round
' trip turns NULL into "" and back again.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class sf_guard_group
    Public Property id As String
    Public Property name As String
    Public Property description As String
    Public Property created_at As DateTime
    Public Property updated_at As DateTime
    ''' <summary>
    ''' The constructor and CargarFila do not set this, and no command sends it to the database.
    ''' Clone is the only method here that copies it, so its meaning rests with the callers.
    ''' </summary>
    Public Property EstadoFila As Char

    ''' <summary>
    ''' Backing field for the lazy list below. It stays Nothing until the getter runs or a value is
    ''' assigned.
    ''' </summary>
    Private _lstSfGuardGroupPermission As List(Of sf_guard_group_permission)
    Public Property lstSfGuardGroupPermission As List(Of sf_guard_group_permission)
        Get
            ' Creates an empty list on first read, so callers can Add without a null check.
            ' Assigning Nothing through the setter makes the next read create a fresh empty list.
            ' No method in this class loads this list from the database.
            If Me._lstSfGuardGroupPermission Is Nothing Then Me._lstSfGuardGroupPermission = New List(Of sf_guard_group_permission)
            Return Me._lstSfGuardGroupPermission
        End Get
        Set(ByVal value As List(Of sf_guard_group_permission))
            Me._lstSfGuardGroupPermission = value
        End Set
    End Property
    Private _lstSfGuardUserGroup As List(Of sf_guard_user_group)
    Public Property lstSfGuardUserGroup As List(Of sf_guard_user_group)
        Get
            ' Same lazy pattern as the permission list. Nothing in this class fills it from the
            ' database, and Clone does not copy it.
            If Me._lstSfGuardUserGroup Is Nothing Then Me._lstSfGuardUserGroup = New List(Of sf_guard_user_group)
            Return Me._lstSfGuardUserGroup
        End Get
        Set(ByVal value As List(Of sf_guard_user_group))
            Me._lstSfGuardUserGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Each column is prefixed with the alias s, so every SELECT built from this must alias the
    ''' table as s, as FillList and FillBysf_guard_group do. These names must match the keys
    ''' CargarFila reads from the row.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.name,s.description,s.created_at,s.updated_at"
        End Get
    End Property
    ''' <summary>
    ''' Starts from empty strings and the date 1900-01-01 00:00:00, the same values CargarFila
    ''' assigns for NULL columns. A new object and a loaded all-NULL row therefore look alike.
    ''' Visual Basic's implicit conversion turns the date strings into DateTime.
    ''' </summary>
    Public Sub New()
        Me.id = ""
        Me.name = ""
        Me.description = ""
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Copies the scalar fields only. The two lists are not copied, so the clone's getters hand out
    ''' new empty lists.
    ''' </summary>
    Public Function Clone() As sf_guard_group
        Dim nuevosf_guard_group As New sf_guard_group
        With nuevosf_guard_group
            .id = Me.id
            .name = Me.name
            .description = Me.description
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return nuevosf_guard_group
    End Function


    ''' <summary>
    ''' Returns every row of the table with no filter or ordering; an empty table gives an empty
    ''' list, not Nothing. If the connection is closed, the data adapter opens it for the fill and
    ''' closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_group)
        Using _Comando As New MySqlCommand
            Dim lista As New List(Of sf_guard_group)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(_Comando)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, lista)
            End With
            Return lista
        End Using
    End Function
    ''' <summary>
    ''' Adds one new object per row, in the DataTable's row order, to the list the caller passed in.
    ''' Existing entries in that list stay in place.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim SF_GUARD_GROUP As New sf_guard_group
                CargarFila(Fila, SF_GUARD_GROUP)
                Lista.Add(SF_GUARD_GROUP)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads columns by name, so the table must contain every column listed in CAMPOS. NULL text
    ''' becomes "" and NULL dates become 1900-01-01 00:00:00. Dates are parsed from the value's
    ''' ToString text with DateTime.Parse, which follows the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group)
        If Fila.Item("id") IsNot DBNull.Value Then O.id = Fila.Item("id") Else O.id = ""
        If Fila.Item("name") IsNot DBNull.Value Then O.name = Fila.Item("name") Else O.name = ""
        If Fila.Item("description") IsNot DBNull.Value Then O.description = Fila.Item("description") Else O.description = ""
        If Fila.Item("created_at") IsNot DBNull.Value Then O.created_at = DateTime.Parse(Fila.Item("created_at").ToString) Else O.created_at = "1900-01-01 00:00:00"
        If Fila.Item("updated_at") IsNot DBNull.Value Then O.updated_at = DateTime.Parse(Fila.Item("updated_at").ToString) Else O.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Loads into this instance the first row whose id equals Id. If no row matches, every field
    ''' keeps its previous value, so a miss can only be told apart by checking the fields
    ''' afterwards.
    ''' </summary>
    Public Sub FillBysf_guard_group(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(_Comando)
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
    ''' Adds a row from name, description and the two dates. id is left out of the column list, so
    ''' the database supplies it. The method returns LastInsertedId and also stores it in id. The
    ''' connection is opened if it is closed and is left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction, the method owns one and commits or rolls it back
            ' itself. With one, committing is left to the caller, so several saves can succeed or
            ' fail together.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction(): Else tran = _tran
            With _Comando
                .Transaction = tran
                .Connection = _Conexion
                Try
                    _Comando.CommandText = "INSERT INTO sf_guard_group (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"
                    Parametro = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    If Me.name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.name
                    Parametro = .Parameters.Add("?description", MySqlDbType.Text, 0)
                    If Me.description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.description
                    Parametro = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.created_at
                    Parametro = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.updated_at
                    _Comando.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    ' Only the message is passed on: callers receive a plain Exception, not the
                    ' MySqlException type.
                    Throw New Exception(ex.Message)
                End Try
                ' Runs only after the Try succeeds, because a failure rethrows above. The Long
                ' from LastInsertedId is converted to the String id, so, for example, 42 becomes
                ' "42".
                Me.id = _Comando.LastInsertedId
            End With
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites name, description and both dates, created_at included, on the row matched by id.
    ''' Load the object first if stored values must be kept. Returns True whenever no exception is
    ''' raised, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction(): Else tran = _tran
            With _Comando
                .Transaction = tran
                .Connection = _Conexion
                Try
                    _Comando.CommandText = "UPDATE sf_guard_group SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                    Parametro = .Parameters.Add("?id", MySqlDbType.String, 20)
                    Parametro.Value = Me.id
                    Parametro = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    If Me.name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.name
                    Parametro = .Parameters.Add("?description", MySqlDbType.Text, 0)
                    If Me.description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.description
                    Parametro = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.created_at
                    Parametro = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.updated_at
                    _Comando.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End With
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id. With an empty id, NULL is sent for the id column. With an id that
    ''' already exists, that row's other columns are overwritten. With an unused id, a row is
    ''' inserted under that id.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction(): Else tran = _tran
            With _Comando
                .Transaction = tran
                .Connection = _Conexion
                Try
                    _Comando.CommandText = "INSERT INTO sf_guard_group (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"
                    Parametro = .Parameters.Add("?id", MySqlDbType.String, 20)
                    If Me.id = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.id
                    Parametro = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    If Me.name = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.name
                    Parametro = .Parameters.Add("?description", MySqlDbType.Text, 0)
                    If Me.description = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = Me.description
                    Parametro = .Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.created_at
                    Parametro = .Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                    Parametro.Value = Me.updated_at
                    _Comando.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id changes only when the command reports a nonzero LastInsertedId; when it
                ' reports 0, the current id is kept. The returned value is that same number, so a
                ' 0 return does not mean failure.
                If _Comando.LastInsertedId > 0 Then Me.id = _Comando.LastInsertedId
            End With
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matched by id and returns True whenever no exception occurs, including when
    ''' no row matched. The object keeps its field values afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction(): Else tran = _tran
            With _Comando
                .Transaction = tran
                .Connection = _Conexion
                Try
                    _Comando.CommandText = "DELETE FROM sf_guard_group WHERE id=?id"
                    Parametro = .Parameters.Add("?id", MySqlDbType.String, 20)
                    Parametro.Value = Me.id
                    _Comando.ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End With
            Return True
        End Using
    End Function
End Class
