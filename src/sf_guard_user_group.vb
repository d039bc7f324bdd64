' Maps rows of the MySQL table sf_guard_user_group, which pairs a user_id with a group_id, to
' objects and back. The shared readers run a SELECT built from CAMPOS, fill a DataTable and pass
' it through CargarLista and CargarFila. Those helpers turn NULL columns into empty strings or the
' 1900-01-01 sentinel date. The instance writers send the object's own fields as typed parameters
' and either join a caller's transaction or run and commit their own. The Sf_guard_group property
' loads the linked group on its first read and caches it.
Imports MySql.Data.MySqlClient
Public Class sf_guard_user_group
    ''' <summary>
    ''' Ids are held as strings even though the filter methods take integers. An empty string means
    ''' no id and makes Val return 0 in the Sf_guard_group getter.
    ''' </summary>
    Public Property user_id As String = ""
    Public Property group_id As String = ""
    ''' <summary>
    ''' The string literal is converted to a DateTime and marks a missing date. CargarFila writes
    ''' the same value when the column is NULL.
    ''' </summary>
    Public Property created_at As DateTime = "1900-01-01 00:00:00"
    Public Property updated_at As DateTime = "1900-01-01 00:00:00"
    ''' <summary>
    ''' Row state flag that Clone copies; no database method in this class reads or sets it.
    ''' </summary>
    Public Property EstadoFila As Char
    ''' <summary>
    ''' Cache for the linked group; it stays Nothing until the getter first runs or the setter
    ''' assigns it.
    ''' </summary>
    Private _Sf_guard_group As sf_guard_group
    Public Property Sf_guard_group() As sf_guard_group
        Get
            ' The group is loaded once and then the cached object is returned, so a later change
            ' to group_id does not refresh it. Assign Nothing through the setter to force a
            ' reload.
            If _Sf_guard_group Is Nothing Then
                _Sf_guard_group = New sf_guard_group
                ' Val turns the string id into a number, so "" or a non-numeric id gives 0, skips
                ' the query and leaves an empty group. For group_id "7", Val gives 7 and the group
                ' is filled through the connection from ClsVariablesSesion.Instancia.getConn.
                If Val(_group_id) > 0 Then _Sf_guard_group.FillBysf_guard_group(_group_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Sf_guard_group
        End Get
        Set(ByVal Value As sf_guard_group)
            _Sf_guard_group = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the four column values and EstadoFila only. The clone's cached group stays Nothing,
    ''' so the clone loads its own group on first read.
    ''' </summary>
    Public Function Clone() As sf_guard_user_group
        Dim N As New sf_guard_user_group
        With N
            .user_id = user_id
            .group_id = group_id
            .created_at = created_at
            .updated_at = updated_at
            .EstadoFila = EstadoFila
        End With
        Return N
    End Function
    ''' <summary>
    ''' Column list shared by every SELECT here; the s prefix requires each query to alias the table
    ''' as s.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.user_id,s.group_id,s.created_at,s.updated_at"
        End Get
    End Property
    ''' <summary>
    ''' Reads the whole table with no filter or ordering. The connection is not opened here;
    ''' MySqlDataAdapter.Fill opens a closed connection for the call and closes it afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user_group)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of sf_guard_user_group)
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user_group s"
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
    ''' Works like FillList but is limited to one group through a bound parameter, so the id never
    ''' enters the SQL text.
    ''' </summary>
    Public Shared Function FillListBySf_guard_group(ByVal group_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user_group)
        Using Comm As New MySqlCommand
            Dim Lista As New List(Of sf_guard_user_group)
            With Comm
                ' The line break keeps the FROM clause and the appended WHERE clause from running
                ' together.
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user_group s" & vbCrLf
                .CommandText &= "WHERE group_id = ?group_id"
                .Parameters.AddWithValue("?group_id", group_id)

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
    ''' Appends one new object per row; an empty table leaves the list empty rather than Nothing.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user_group))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_user_group
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked for DBNull before assignment, because assigning DBNull.Value to a
    ''' String or DateTime property would fail.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user_group)
        If Fila.Item("user_id") IsNot DBNull.Value Then
            O.user_id = Fila.Item("user_id")
        Else
            O.user_id = ""
        End If
        If Fila.Item("group_id") IsNot DBNull.Value Then
            O.group_id = Fila.Item("group_id")
        Else
            O.group_id = ""
        End If
        If Fila.Item("created_at") IsNot DBNull.Value Then
            ' The value passes through its text form before Date.Parse, so the parse follows the
            ' current culture's date format.
            O.created_at = Date.Parse(Fila.Item("created_at").ToString)
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Fila.Item("updated_at") IsNot DBNull.Value Then
            O.updated_at = Date.Parse(Fila.Item("updated_at").ToString)
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
    End Sub
    ''' <summary>
    ''' Loads the row of the pair user_id and group_id, the table's key.
    ''' </summary>
    Public Sub FillBysf_guard_user_group(ByVal user_id As Integer, ByVal group_id As Integer, ByRef _Conexion As MySqlConnection)
        ' If no row matches, nothing is reset, so the object keeps the values it already held.
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_user_group s WHERE user_id=?user_id AND group_id=?group_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?user_id", user_id)
                .Parameters.AddWithValue("?group_id", group_id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Writes the object as a new row. With no _tran, the method opens its own transaction on
    ''' _Conexion, commits on success and rolls back on error. With a caller's _tran, it only
    ''' executes and leaves commit and rollback to the caller, and that transaction must belong to
    ''' _Conexion.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            ' The connection is opened when needed but never closed here, so the caller owns its
            ' lifetime.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)"
                Parameter = Comm.Parameters.Add("?user_id", MySqlDbType.String, 20)
                Parameter.Value = user_id
                Parameter = Comm.Parameters.Add("?group_id", MySqlDbType.String, 20)
                Parameter.Value = group_id
                Parameter = Comm.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                Parameter.Value = created_at
                Parameter = Comm.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parameter.Value = updated_at
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' Only the method's own transaction is rolled back. The error is rethrown as a
                ' plain Exception carrying the original message.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return Comm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Only the timestamps change, because user_id and group_id select the row; moving a pair to
    ''' another group needs Delete and Insert. Returns True even when no row matched, since the row
    ''' count from ExecuteNonQuery is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "UPDATE sf_guard_user_group SET created_at=?created_at,updated_at=?updated_at WHERE user_id=?user_id AND group_id=?group_id"
                Parameter = Comm.Parameters.Add("?user_id", MySqlDbType.String, 20)
                Parameter.Value = user_id
                Parameter = Comm.Parameters.Add("?group_id", MySqlDbType.String, 20)
                Parameter.Value = group_id
                Parameter = Comm.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                Parameter.Value = created_at
                Parameter = Comm.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parameter.Value = updated_at
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts a new pair, or, when the pair already exists as a key, overwrites that row's
    ''' timestamps instead of raising a duplicate-key error. For example, calling it twice for user
    ''' 5 and group 2 leaves one row holding the second call's dates.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "INSERT INTO sf_guard_user_group (user_id,group_id,created_at,updated_at) VALUES (?user_id,?group_id,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE created_at=?created_at,updated_at=?updated_at"
                Parameter = Comm.Parameters.Add("?user_id", MySqlDbType.String, 20)
                Parameter.Value = user_id
                Parameter = Comm.Parameters.Add("?group_id", MySqlDbType.String, 20)
                Parameter.Value = group_id
                Parameter = Comm.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                Parameter.Value = created_at
                Parameter = Comm.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parameter.Value = updated_at
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            If Comm.LastInsertedId > 0 Then user_id = Comm.LastInsertedId
            Return Comm.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the single row matching the object's pair and follows the same transaction rules as
    ''' Insert. Returns True whether or not such a row existed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction Else Tran = _tran
            Comm.Transaction = Tran
            Comm.Connection = _Conexion
            Try
                Comm.CommandText = "DELETE FROM sf_guard_user_group WHERE user_id=?user_id AND group_id=?group_id"
                Parameter = Comm.Parameters.Add("?user_id", MySqlDbType.String, 20)
                Parameter.Value = user_id
                Parameter = Comm.Parameters.Add("?group_id", MySqlDbType.String, 20)
                Parameter.Value = group_id
                Comm.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
