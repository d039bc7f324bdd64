' Maps rows of the MySQL table sf_guard_permission to objects of this class and writes them back.
' Reads go through FillList or FillBysf_guard_permission, which fill a DataTable and hand each row
' to CargarFila, the single place where NULL columns become empty strings or the 1900-01-01 date.
' Writes (Insert, Update, InsertUpdate, Delete) build parameterised commands from the current
' property values and turn empty strings back into NULL, so a read followed by a write keeps NULLs
' as NULLs. Each write either joins a caller's transaction or opens, commits and rolls back its
' own, and it opens a closed connection and leaves it open afterwards.
Imports MySql.Data.MySqlClient

Public Class sf_guard_permission
    Private _id As String
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property
    Private _name As String
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Private _description As String
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Private _created_at As Date
    Public Property created_at() As Date
        Get
            Return _created_at
        End Get
        Set(ByVal Value As Date)
            _created_at = Value
        End Set
    End Property
    Private _updated_at As Date
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As Date)
            _updated_at = Value
        End Set
    End Property
    ''' <summary>
    ''' Clone copies EstadoFila, but no query here reads or writes it, and the constructor leaves it
    ''' at the default Char value.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Private _lstSfGuardUserPermission As List(Of sf_guard_user_permission)
    Public Property lstSfGuardUserPermission() As List(Of sf_guard_user_permission)
        Get
            ' The list is created on first read, so callers can Add to it without a null check; it
            ' is never loaded from or saved to the database by this class.
            If _lstSfGuardUserPermission Is Nothing Then
                _lstSfGuardUserPermission = New List(Of sf_guard_user_permission)
            End If
            Return _lstSfGuardUserPermission
        End Get
        Set(ByVal Value As List(Of sf_guard_user_permission))
            _lstSfGuardUserPermission = Value
        End Set
    End Property
    ''' <summary>
    ''' Every column is prefixed with the alias s, so any SELECT that uses CAMPOS must alias the
    ''' table as s.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.name,s.description,s.created_at,s.updated_at"
        End Get
    End Property

    Public Sub New()
        id = ""
        name = ""
        description = ""
        ' 1900-01-01 is the same date CargarFila assigns for a NULL column, so a new object and a
        ' row with NULL dates hold the same value.
        created_at = CDate("1900-01-01 00:00:00")
        updated_at = CDate("1900-01-01 00:00:00")
    End Sub

    ''' <summary>
    ''' Only scalar fields are copied; the clone's lstSfGuardUserPermission starts unset and its
    ''' getter gives a fresh empty list.
    ''' </summary>
    Public Function Clone() As sf_guard_permission
        Dim O As New sf_guard_permission
        With O
            .id = id
            .name = name
            .description = description
            .created_at = created_at
            .updated_at = updated_at
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function
    ''' <summary>
    ''' The adapter's Fill opens a closed connection and closes it again, so unlike the write
    ''' methods this works on a closed connection; a table with no rows yields an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_permission)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of sf_guard_permission)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
                Return Lista
            End With
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_permission))
        Dim Fila As DataRow
        ' With zero rows Lista is left exactly as passed in.
        If Dt.Rows.Count > 0 Then
            For Each Fila In Dt.Rows
                Dim NewItem As New sf_guard_permission
                CargarFila(Fila, NewItem)
                Lista.Add(NewItem)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column falls back to the constructor's default when NULL; dates go through ToString and
    ''' Date.Parse, so the stored value is converted via its text form.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_permission)
        If Fila("id") IsNot System.DBNull.Value Then
            O.id = CType(Fila("id"), String)
        Else
            O.id = ""
        End If
        If Fila("name") IsNot System.DBNull.Value Then
            O.name = CType(Fila("name"), String)
        Else
            O.name = ""
        End If
        If Fila("description") IsNot System.DBNull.Value Then
            O.description = CType(Fila("description"), String)
        Else
            O.description = ""
        End If
        If Fila("created_at") IsNot System.DBNull.Value Then
            O.created_at = Date.Parse(Fila("created_at").ToString)
        Else
            O.created_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("updated_at") IsNot System.DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = CDate("1900-01-01 00:00:00")
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance in place rather than returning a new one; if no row matches, the object
    ''' keeps the values it already had, e.g. id "" from the constructor.
    ''' </summary>
    Public Sub FillBysf_guard_permission(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_permission s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' id is left out of the column list, so the server supplies it; the generated key is read from
    ''' LastInsertedId after the command runs.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Pmt As New MySqlParameter
        Dim Mytran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened here if needed and not closed by this method, so the caller
            ' owns closing it.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' Without a caller transaction the method owns Mytran and commits or rolls it back
            ' itself; with one, commit and rollback are left to the caller.
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            cmd.Transaction = Mytran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "INSERT INTO sf_guard_permission (name,description,created_at,updated_at) VALUES (?name,?description,?created_at,?updated_at)"
                    Pmt = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    ' An empty name is stored as NULL, matching CargarFila, which maps NULL back
                    ' to "".
                    If name = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = name
                    End If
                    Pmt = .Parameters.Add("?description", MySqlDbType.Text)
                    If description = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = description
                    End If
                    ' Dates are written unchanged, so an object never given a date writes
                    ' 1900-01-01 instead of NULL.
                    Pmt = .Parameters.Add("?created_at", MySqlDbType.Datetime)
                    Pmt.Value = created_at
                    Pmt = .Parameters.Add("?updated_at", MySqlDbType.Datetime)
                    Pmt.Value = updated_at
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Mytran.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Only a transaction this method began is rolled back; a caller's transaction
                ' stays open for the caller to roll back.
                If _tran Is Nothing Then
                    Mytran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' If the server generates 42, id becomes "42" and the function returns 42.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Matches on id; if no row has that id nothing changes, and the method still returns True
    ''' because the affected-row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Pmt As New MySqlParameter
        Dim Mytran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            cmd.Transaction = Mytran
            cmd.Connection = _Conexion
            Try
                With cmd
                    ' All four data columns are overwritten, including created_at, so the object
                    ' must hold the values to keep.
                    .CommandText = "UPDATE sf_guard_permission SET name=?name,description=?description,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                    Pmt = .Parameters.Add("?id", MySqlDbType.String, 20)
                    Pmt.Value = id
                    Pmt = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    If name = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = name
                    End If
                    Pmt = .Parameters.Add("?description", MySqlDbType.Text)
                    If description = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = description
                    End If
                    Pmt = .Parameters.Add("?created_at", MySqlDbType.Datetime)
                    Pmt.Value = created_at
                    Pmt = .Parameters.Add("?updated_at", MySqlDbType.Datetime)
                    Pmt.Value = updated_at
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Mytran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Mytran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts a row, or when id collides with an existing key, updates that row's other four
    ''' columns in one statement.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Pmt As New MySqlParameter
        Dim Mytran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            cmd.Transaction = Mytran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "INSERT INTO sf_guard_permission (id,name,description,created_at,updated_at) VALUES (?id,?name,?description,?created_at,?updated_at)" & vbCrLf & " ON DUPLICATE KEY UPDATE name=?name,description=?description,created_at=?created_at,updated_at=?updated_at"
                    Pmt = .Parameters.Add("?id", MySqlDbType.String, 20)
                    ' An empty id is sent as NULL, so the insert branch leaves the key to the
                    ' server.
                    If id = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = id
                    End If
                    Pmt = .Parameters.Add("?name", MySqlDbType.VarChar, 255)
                    If name = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = name
                    End If
                    Pmt = .Parameters.Add("?description", MySqlDbType.Text)
                    If description = "" Then
                        Pmt.Value = DBNull.Value
                    Else
                        Pmt.Value = description
                    End If
                    Pmt = .Parameters.Add("?created_at", MySqlDbType.Datetime)
                    Pmt.Value = created_at
                    Pmt = .Parameters.Add("?updated_at", MySqlDbType.Datetime)
                    Pmt.Value = updated_at
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Mytran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Mytran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive value replaces id; if the statement took the update branch and
            ' LastInsertedId reports 0, an id such as "17" is kept, yet the raw value, possibly 0,
            ' is still returned.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row whose id equals the id property; it returns True whether or not a row
    ''' existed and leaves the in-memory lstSfGuardUserPermission untouched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Pmt As New MySqlParameter
        Dim Mytran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Mytran = _Conexion.BeginTransaction
            Else
                Mytran = _tran
            End If
            cmd.Transaction = Mytran
            cmd.Connection = _Conexion
            Try
                With cmd
                    .CommandText = "DELETE FROM sf_guard_permission WHERE id=?id"
                    Pmt = .Parameters.Add("?id", MySqlDbType.String, 20)
                    ' id is bound as a string parameter, the same way Update binds it, so the
                    ' comparison is done by the server against the stored key.
                    Pmt.Value = id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Mytran.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    Mytran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
