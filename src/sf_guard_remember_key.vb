' Maps rows of the sf_guard_remember_key table to objects and writes them back over a MySQL
' connection. Every loader selects the CAMPOS column list and hands the resulting DataTable to
' CargarLista and CargarFila, which turn NULL columns into empty strings or a 1900-01-01 date. The
' write methods turn those same empty strings back into NULL parameters. Each write opens the
' connection if it is closed, then either runs inside a caller's transaction or starts, commits or
' rolls back its own. The related user is loaded on first access through the session's shared
' connection.
#Region "Imports"

Imports MySql.Data.MySqlClient

#End Region

''' <summary>
''' Each instance holds one row, with ids kept as strings so that an empty string can stand for a
''' missing value.
''' </summary>
Public Class sf_guard_remember_key
#Region "Propiedades"

    Private _id As String
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property

    Private _user_id As String
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal Value As String)
            _user_id = Value
        End Set
    End Property

    Private _remember_key As String
    Public Property remember_key() As String
        Get
            Return _remember_key
        End Get
        Set(ByVal Value As String)
            _remember_key = Value
        End Set
    End Property

    Private _ip_address As String
    Public Property ip_address() As String
        Get
            Return _ip_address
        End Get
        Set(ByVal Value As String)
            _ip_address = Value
        End Set
    End Property

    Private _created_at As DateTime
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(ByVal Value As DateTime)
            _created_at = Value
        End Set
    End Property

    Private _updated_at As DateTime
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(ByVal Value As DateTime)
            _updated_at = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither the constructor nor the loaders set this field, and no SQL command reads it; Clone
    ''' is the only member here that copies it.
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

    Private _Sf_guard_user As sf_guard_user
    Public Property Sf_guard_user() As sf_guard_user
        Get
            ' The user is loaded once and then cached, so later changes to user_id do not reload
            ' it unless this property is set to Nothing first.
            If _Sf_guard_user Is Nothing Then
                _Sf_guard_user = New sf_guard_user()
                ' Val gives 0 for an empty or non-numeric user_id, so no query runs and an empty
                ' user is returned; for "12" it calls FillBysf_guard_user(12, ...) on the session
                ' connection.
                If Val(_user_id) > 0 Then
                    _Sf_guard_user.FillBysf_guard_user(CInt(_user_id), ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Sf_guard_user
        End Get
        Set(ByVal Value As sf_guard_user)
            _Sf_guard_user = Value
        End Set
    End Property
#End Region 'Cierra las propiedades

#Region "Campos"

    ''' <summary>
    ''' Every column is prefixed with the alias s, so any query using this list must alias the table
    ''' as s in its FROM clause.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "s.id,s.user_id,s.remember_key,s.ip_address,s.created_at,s.updated_at"
        End Get
    End Property

#End Region 'Cierra los campos

#Region "Metodos Generador"

    ''' <summary>
    ''' Empty strings and the 1900-01-01 date mean "no value": CargarFila maps NULL columns to them,
    ''' and the write methods send the empty strings back as NULL.
    ''' </summary>
    Public Sub New()
        Me.id = ""
        Me.user_id = ""
        Me.remember_key = ""
        Me.ip_address = ""
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' The cached user object is not copied, so the clone loads its own user on first access
    ''' through Sf_guard_user.
    ''' </summary>
    Public Function Clone() As sf_guard_remember_key
        Dim MiClon As New sf_guard_remember_key
        With MiClon
            .id = Me.id
            .user_id = Me.user_id
            .remember_key = Me.remember_key
            .ip_address = Me.ip_address
            .created_at = Me.created_at
            .updated_at = Me.updated_at
            .EstadoFila = Me.EstadoFila
        End With
        Return MiClon
    End Function

    ''' <summary>
    ''' Reads the whole table in one query; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_remember_key)
        Using Comando = New MySqlCommand()
            Dim Lista As New List(Of sf_guard_remember_key)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_remember_key s"
                .Connection = _Conexion

                Dim DataAdapter As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DataAdapter.Fill(Dt)
                CargarLista(Dt, Lista)

            End With
            Return Lista
        End Using
    End Function

    ' Obtiene una lista a partir de la llave foranea
    Public Shared Function FillListBySf_guard_user(user_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of sf_guard_remember_key)
        ' Filters on the foreign key user_id, so the list holds every remember key stored for that
        ' user, in whatever order the server returns them.
        Using Comando = New MySqlCommand()
            Dim Lista As New List(Of sf_guard_remember_key)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_remember_key s" & vbNewLine
                .CommandText &= "WHERE user_id = ?user_id"
                .Parameters.AddWithValue("?user_id", user_id)
                .Connection = _Conexion

                Dim DataAdapter As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DataAdapter.Fill(Dt)
                CargarLista(Dt, Lista)

            End With
            Return Lista
        End Using
    End Function


    ''' <summary>
    ''' Creates a new object for each row and fills it through CargarFila, so every loader shares
    ''' the same NULL handling.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_remember_key))
        If Dt.Rows.Count > 0 Then
            For Each Row As DataRow In Dt.Rows
                Dim Obj As New sf_guard_remember_key
                CargarFila(Row, Obj)
                Lista.Add(Obj)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column gets either its value or the same empty default the constructor sets, so a
    ''' loaded object never holds DBNull.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_remember_key)
        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = ""
        End If
        If Not Fila("user_id") Is DBNull.Value Then
            O.user_id = Fila("user_id")
        Else
            O.user_id = ""
        End If
        If Not Fila("remember_key") Is DBNull.Value Then
            O.remember_key = Fila("remember_key")
        Else
            O.remember_key = ""
        End If
        If Not Fila("ip_address") Is DBNull.Value Then
            O.ip_address = Fila("ip_address")
        Else
            O.ip_address = ""
        End If
        If Not Fila("created_at") Is DBNull.Value Then
            ' The value goes through its text form, so the parse follows the current culture's
            ' date format.
            O.created_at = DateTime.Parse(Fila("created_at").ToString())
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If
        If Not Fila("updated_at") Is DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila("updated_at").ToString())
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance in place rather than returning a new one.
    ''' </summary>
    Public Sub FillBysf_guard_remember_key(Id As Int32, ByRef _Conexion As MySqlConnection)
        Using Comando = New MySqlCommand()
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_remember_key s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim DataAdapter As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                DataAdapter.Fill(Dt)
                ' When no row matches, the object keeps its current values, so callers cannot tell
                ' a miss from a hit except by checking id.
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If

            End With
        End Using
    End Sub

#End Region 'Cierra los métodos generador

#Region "Metodos DB"
    ''' <summary>
    ''' Inserts without an id, so the id comes from the server, and returns it through
    ''' LastInsertedId.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim campo As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' When no transaction is passed, this method owns a new one and commits or rolls it
            ' back itself; with a caller's transaction it does neither, and the caller must
            ' commit. The connection is left open in both cases.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO sf_guard_remember_key (user_id,remember_key,ip_address,created_at,updated_at) " & _
                    "VALUES (?user_id,?remember_key,?ip_address,?created_at,?updated_at)"
                campo = Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                ' An empty user_id becomes NULL rather than an empty string.
                If Me.user_id = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.user_id
                End If
                campo = Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If Me.remember_key = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.remember_key
                End If
                campo = Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If Me.ip_address = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.ip_address
                End If
                ' Dates are never sent as NULL, so an object that was never loaded writes the
                ' 1900-01-01 default.
                campo = Comando.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.created_at
                campo = Comando.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.updated_at

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                ' A rollback happens only for a transaction this method started; a caller's
                ' transaction is left for the caller to roll back.
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers get a plain Exception that carries only the message, not the original
                ' exception type.
                Throw New Exception(ex.Message)
            End Try
            ' The id is read after the commit, so on success it holds the key the server generated
            ' for this insert.
            Me.id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Matches the row by id and overwrites every other column, including created_at; the result is
    ''' True whenever no exception is raised, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim campo As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE sf_guard_remember_key SET user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                ' With an empty id, no NULL is sent here, unlike the other columns, so the WHERE
                ' clause compares against an empty string.
                campo = Comando.Parameters.Add("?id", MySqlDbType.String, 20)
                campo.Value = Me.id
                campo = Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If Me.user_id = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.user_id
                End If
                campo = Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If Me.remember_key = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.remember_key
                End If
                campo = Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If Me.ip_address = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.ip_address
                End If
                campo = Comando.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.created_at
                campo = Comando.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.updated_at

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' An insert that turns into an update of every column when the id or another unique key
    ''' already exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim campo As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO sf_guard_remember_key (id,user_id,remember_key,ip_address,created_at,updated_at) VALUES (?id,?user_id,?remember_key,?ip_address,?created_at,?updated_at)" & vbNewLine _
                & " ON DUPLICATE KEY UPDATE user_id=?user_id,remember_key=?remember_key,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at"
                campo = Comando.Parameters.Add("?id", MySqlDbType.String, 20)
                ' An empty id becomes NULL, so the insert goes ahead without an explicit id.
                If Me.id = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.id
                End If
                campo = Comando.Parameters.Add("?user_id", MySqlDbType.String, 20)
                If Me.user_id = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.user_id
                End If
                campo = Comando.Parameters.Add("?remember_key", MySqlDbType.VarChar, 32)
                If Me.remember_key = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.remember_key
                End If
                campo = Comando.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                If Me.ip_address = "" Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.ip_address
                End If
                campo = Comando.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.created_at
                campo = Comando.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                campo.Value = Me.updated_at

                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The id is replaced only when the server reports a positive generated key; otherwise
            ' it keeps its current value.
            If Comando.LastInsertedId > 0 Then
                Me.id = Comando.LastInsertedId
            End If
            Return Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row with this id and returns True without checking how many rows were removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim campo As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM sf_guard_remember_key" & _
                            " WHERE id=?id"
                ' The id is sent as it stands, so an empty id is compared as an empty string
                ' rather than as NULL.
                campo = Comando.Parameters.Add("?id", MySqlDbType.String, 20)
                campo.Value = Me.id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region 'Cierra los métodos DB

End Class
