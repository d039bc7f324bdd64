' Maps rows of sf_guard_group_permission, which pairs a group_id with a permission_id, to objects
' and writes them back. Rows can be read for the whole table, for one group, or for one pair. Each
' row passes through CargarFila, which turns NULL into "" or a 1900-01-01 date. The write methods
' use the same transaction pattern as sf_guard_group: open a closed connection, use the caller's
' transaction or their own, and commit or roll back only their own. Update and Delete select a row
' by both ids, so only the timestamps can change in place. The related group is loaded lazily
' through a session connection.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class sf_guard_group_permission
    Public Property group_id As String
    Public Property permission_id As String
    Public Property created_at As DateTime
    Public Property updated_at As DateTime
    ''' <summary>
    ''' No database method here reads or writes this. Clone is the only method that copies it.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _Sf_guard_group As sf_guard_group
    Public Property Sf_guard_group As sf_guard_group
        Get
            If Me._Sf_guard_group Is Nothing Then
                Me._Sf_guard_group = New sf_guard_group
                ' On first read, builds an empty group and loads it only when group_id reads as a
                ' positive number. The load uses the connection from
                ' ClsVariablesSesion.Instancia.getConn. For example, "12" gives Val 12 and loads
                ' group 12, while "" or "abc" gives 0 and runs no query. The result is cached, so
                ' a later change to group_id does not reload it unless Nothing is assigned first.
                If Val(Me.group_id) > 0 Then Me._Sf_guard_group.FillBysf_guard_group(Me.group_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return Me._Sf_guard_group
        End Get
        Set(ByVal value As sf_guard_group)
            Me._Sf_guard_group = value
        End Set
    End Property

    ''' <summary>
    ''' Each column is prefixed with the alias s, so every SELECT built from this must alias the
    ''' table as s. These names must match the keys CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.group_id,s.permission_id,s.created_at,s.updated_at"
        End Get
    End Property
    ''' <summary>
    ''' Uses the same empty strings and 1900-01-01 dates that CargarFila assigns for NULL columns.
    ''' </summary>
    Public Sub New()
        Me.group_id = ""
        Me.permission_id = ""
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' The cached group is not copied, so the clone runs its own lazy load on its first access to
    ''' Sf_guard_group.
    ''' </summary>
    Public Function Clone() As sf_guard_group_permission
        Dim nuevosf_guard_group_permission As New sf_guard_group_permission
        With nuevosf_guard_group_permission
            .group_id = Me.group_id
            .permission_id = Me.permission_id
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return nuevosf_guard_group_permission
    End Function


    ''' <summary>
    ''' Returns every link row with no filter or ordering; an empty table gives an empty list. If
    ''' the connection is closed, the data adapter opens and closes it for the fill.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_group_permission)
        Using _Comando As New MySqlCommand
            Dim lista As New List(Of sf_guard_group_permission)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s"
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
    ''' Returns the links of one group; a group with no links gives an empty list. The vbCrLf keeps
    ''' the FROM and WHERE clauses apart in the command text.
    ''' </summary>
    Public Shared Function FillListBySf_guard_group(ByVal group_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of sf_guard_group_permission)
        Using _Comando As New MySqlCommand
            Dim lista As New List(Of sf_guard_group_permission)
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s" & vbCrLf
                .CommandText &= "WHERE group_id = ?group_id"
                .Parameters.AddWithValue("?group_id", group_id)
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
    ''' Adds one new object per row, in the DataTable's row order, to the caller's list. Existing
    ''' entries in that list stay in place.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_group_permission))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim SF_GUARD_GROUP_PERMISSION As New sf_guard_group_permission
                CargarFila(Fila, SF_GUARD_GROUP_PERMISSION)
                Lista.Add(SF_GUARD_GROUP_PERMISSION)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads columns by name, so the table must contain the columns in CAMPOS. NULL ids become ""
    ''' and NULL dates become 1900-01-01 00:00:00. Dates are parsed from their ToString text with
    ''' DateTime.Parse under the current culture.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_group_permission)
        If Fila.Item("group_id") IsNot DBNull.Value Then O.group_id = Fila.Item("group_id") Else O.group_id = ""
        If Fila.Item("permission_id") IsNot DBNull.Value Then O.permission_id = Fila.Item("permission_id") Else O.permission_id = ""
        If Fila.Item("created_at") IsNot DBNull.Value Then O.created_at = DateTime.Parse(Fila.Item("created_at").ToString) Else O.created_at = "1900-01-01 00:00:00"
        If Fila.Item("updated_at") IsNot DBNull.Value Then O.updated_at = DateTime.Parse(Fila.Item("updated_at").ToString) Else O.updated_at = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Fills this instance from the row of the pair group_id and permission_id, the table's key.
    ''' If none is returned, the fields keep their existing values.
    ''' </summary>
    Public Sub FillBysf_guard_group_permission(group_id As Integer, permission_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _Comando As New MySqlCommand
            With _Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_group_permission s WHERE group_id=?group_id AND permission_id=?permission_id"
                .Connection = _Conexion
                ' Both ids are bound here as integers. The write methods send them as strings of
                ' up to 20 characters.
                .Parameters.AddWithValue("?group_id", group_id)
                .Parameters.AddWithValue("?permission_id", permission_id)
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
    ''' Inserts the pair with both dates, so both ids must be set beforehand. Empty ids are sent as
    ''' "", not as NULL, unlike the text fields in sf_guard_group. The return value is
    ''' LastInsertedId, and no field of this object is changed.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter
        Dim tran As MySqlTransaction
        Using _Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Without a caller transaction, the method owns one and commits or rolls it back
            ' itself. With one, committing is left to the caller.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction(): Else tran = _tran
            With _Comando
                .Transaction = tran
                .Connection = _Conexion
                Try
                    _Comando.CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)"
                    Parametro = .Parameters.Add("?group_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.group_id
                    Parametro = .Parameters.Add("?permission_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.permission_id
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
            End With
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Only created_at and updated_at can change, because both ids select the row. To move a link
    ''' to another group or permission, use Delete and then Insert. Returns True whenever no
    ''' exception occurs, even if no row matched.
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
                    _Comando.CommandText = "UPDATE sf_guard_group_permission SET created_at=?created_at,updated_at=?updated_at WHERE group_id=?group_id AND permission_id=?permission_id"
                    Parametro = .Parameters.Add("?group_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.group_id
                    Parametro = .Parameters.Add("?permission_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.permission_id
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
    ''' Inserts the pair, or overwrites only the two dates when the insert hits a duplicate key.
    ''' Both ids are sent as they stand, with no NULL substitution.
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
                    _Comando.CommandText = "INSERT INTO sf_guard_group_permission (group_id,permission_id,created_at,updated_at) VALUES (?group_id,?permission_id,?created_at,?updated_at)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"
                    Parametro = .Parameters.Add("?group_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.group_id
                    Parametro = .Parameters.Add("?permission_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.permission_id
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
                If _Comando.LastInsertedId > 0 Then Me.group_id = _Comando.LastInsertedId
            End With
            Return _Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching both ids and returns True whenever no exception occurs, including
    ''' when nothing matched. The object's fields are left unchanged.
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
                    _Comando.CommandText = "DELETE FROM sf_guard_group_permission WHERE group_id=?group_id AND permission_id=?permission_id"
                    Parametro = .Parameters.Add("?group_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.group_id
                    Parametro = .Parameters.Add("?permission_id", MySqlDbType.String, 20)
                    Parametro.Value = Me.permission_id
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
