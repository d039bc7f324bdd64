' Maps records of the token table to objects and stores them. A token is identified either by its
' numeric id or by a GUID, which is stored and queried as its string form. FillById and
' FillByTokenGuid load one row into the current instance, and FillListByUserNameFromDateLast
' returns a user's recent tokens; every read passes through CargarFila, which turns NULL columns
' into 0, empty strings, Guid.Empty or Nothing. Insert, Update, InsertUpdate and Delete send the
' instance's properties, either inside a caller's transaction or in one they commit or roll back
' themselves.
Imports MySql.Data.MySqlClient
Public Class token
#Region "Campos"


    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Held as a Guid in memory but written and searched as its 36-character string form. Reads
    ''' parse that text back with the Guid constructor.
    ''' </summary>
    Private _token_guid As System.Guid
    Public Property token_guid() As System.Guid
        Get
            Return _token_guid
        End Get
        Set(value As System.Guid)
            _token_guid = value
        End Set
    End Property

    ''' <summary>
    ''' El usuario que genero el token
    ''' </summary>
    ''' <remarks></remarks>
    Private _user_id As Integer
    ''' <summary>
    ''' A value of 0 stands for no user. Every write except Delete sends it as NULL, and a NULL read
    ''' back becomes 0.
    ''' </summary>
    Public Property user_id() As Integer
        Get
            Return _user_id
        End Get
        Set(value As Integer)
            _user_id = value
        End Set
    End Property

    ''' <summary>
    ''' Backs ip_address. The write methods send it as a VarChar parameter of size 50, and a NULL
    ''' read becomes an empty string.
    ''' </summary>
    Private _id_address As String
    Public Property ip_address() As String
        Get
            Return _id_address
        End Get
        Set(value As String)
            _id_address = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets it to the current time. Insert and InsertUpdate substitute the current
    ''' time only when it holds the Date default.
    ''' </summary>
    Private _created_at As Date
    Public Property created_at() As Date
        Get
            Return _created_at
        End Get
        Set(value As Date)
            _created_at = value
        End Set
    End Property

    ''' <summary>
    ''' A value of Nothing here is Date.MinValue, which Insert and InsertUpdate turn into NULL.
    ''' Update ignores this property and stores the current time instead.
    ''' </summary>
    Private _updated_at As Date
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(value As Date)
            _updated_at = value
        End Set
    End Property

    ''' <summary>
    ''' Fecha limite de vida del token
    ''' </summary>
    ''' <remarks></remarks>
    Private _date_thru As Date
    ''' <summary>
    ''' Every write method sends this value unchanged, with no NULL substitution, including the Date
    ''' default when it was never set.
    ''' </summary>
    Public Property date_thru() As Date
        Get
            Return _date_thru
        End Get
        Set(value As Date)
            _date_thru = value
        End Set
    End Property

    ''' <summary>
    ''' Resultado del login, si no esta logeado el valor sera '' o INVALID_PASWORD
    ''' </summary>
    ''' <remarks></remarks>
    Private _result As String
    Public Property result() As String
        Get
            Return _result
        End Get
        Set(value As String)
            _result = value
        End Set
    End Property


#End Region
#Region "Otros"
    ''' <summary>
    ''' Column list shared by the SELECTs, using table alias t. CargarFila reads the columns by
    ''' name, so their order here does not matter.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "t.id,t.token_guid,t.user_id,t.result,t.ip_address,t.created_at,t.updated_at,t.date_thru"
        End Get
    End Property
#End Region
#Region "Constructores"
    ''' <summary>
    ''' Only created_at gets a real value. updated_at and date_thru start at the Date default,
    ''' Date.MinValue, which the write methods compare against Nothing.
    ''' </summary>
    Sub New()
        id = 0
        token_guid = Guid.Empty
        user_id = 0
        result = ""
        ip_address = ""
        created_at = Date.Now
        updated_at = Nothing
        date_thru = Nothing
    End Sub
    ''' <summary>
    ''' Copies every property into a new instance, overwriting the constructor's created_at. Guid
    ''' and Date are value types and strings are immutable, so changing the copy does not change the
    ''' source.
    ''' </summary>
    Public Function Clone() As token
        Dim target As New token
        With target
            .id = id
            .token_guid = token_guid
            .user_id = user_id
            .result = result
            .ip_address = ip_address
            .created_at = created_at
            .updated_at = updated_at
            .date_thru = date_thru
        End With
        Return target
    End Function
#End Region
#Region "Shared"
    ''' <summary>
    ''' Returns at most Limit tokens of one user created at or after FromDate, newest first. For
    ''' example, with Limit 3 and five matching tokens, the three latest by created_at come back in
    ''' descending order. No match gives an empty list. The adapter opens and closes the connection
    ''' itself if it is closed.
    ''' </summary>
    Public Shared Function FillListByUserNameFromDateLast(UserID As Integer, FromDate As DateTime, Limit As Integer, ByRef _Conexion As MySqlConnection) As List(Of token)
        Using Com = New MySqlCommand()
            Dim Lista As New List(Of token)
            Dim Cmd = Com
            ' The literal ends in a line break, which keeps the WHERE clause appended next
            ' separated from the alias t.
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM token t
"
            Cmd.CommandText += "WHERE user_id = ?user_id AND created_at >= ?from_date ORDER BY created_at DESC LIMIT ?limit"
            Cmd.Parameters.AddWithValue("?user_id", UserID)
            Cmd.Parameters.AddWithValue("?from_date", FromDate)
            Cmd.Parameters.AddWithValue("?limit", Limit)
            Cmd.Connection = _Conexion
            Dim Da = New MySqlDataAdapter(Com)

            Dim Dt = New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the caller's list and returns early on zero rows, so an empty result leaves that
    ''' list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of token))
        If Not Dt.Rows.Count > 0 Then
            Return
        End If

        For Each Fila As DataRow In Dt.Rows
            Dim O = New token
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
#End Region
#Region "Fill's"
    ''' <summary>
    ''' Reads each column by name and maps NULL to a neutral value. Dates go through ToString and
    ''' Date.Parse, so they are rebuilt from the current culture's general format, which drops any
    ''' fraction of a second. token_guid must hold text the Guid constructor accepts, or a
    ''' FormatException is thrown.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As token)

        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Not Fila("token_guid") Is DBNull.Value Then
            O.token_guid = New Guid(Fila("token_guid").ToString)
        Else
            O.token_guid = Guid.Empty
        End If

        If Not Fila("user_id") Is DBNull.Value Then
            O.user_id = Fila("user_id")
        Else
            O.user_id = 0
        End If

        If Not Fila("result") Is DBNull.Value Then
            O.result = Fila("result")
        Else
            O.result = ""
        End If

        If Not Fila("ip_address") Is DBNull.Value Then
            O.ip_address = Fila("ip_address")
        Else
            O.ip_address = ""
        End If

        If Not Fila("created_at") Is DBNull.Value Then
            O.created_at = Date.Parse(Fila("created_at").ToString)
        Else
            O.created_at = Nothing
        End If

        If Not Fila("updated_at") Is DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = Nothing
        End If

        If Not Fila("date_thru") Is DBNull.Value Then
            O.date_thru = Date.Parse(Fila("date_thru").ToString)
        Else
            O.date_thru = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Loads the first row with this id into the instance. When no row matches, nothing is assigned
    ''' and the previous values remain.
    ''' </summary>
    Public Sub FillById(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Com = New MySqlCommand()
            Dim Cmd = Com
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM token t WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da = New MySqlDataAdapter(Com)
            Dim Dt = New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Matches on the GUID's text form, the same form the write methods store. With no match
    ''' nothing is assigned, so a freshly constructed instance keeps id 0 and Guid.Empty, which a
    ''' caller can test.
    ''' </summary>
    Public Sub FillByTokenGuid(TokenGuid As System.Guid, ByRef _Conexion As MySqlConnection)
        Using Com = New MySqlCommand()
            Dim Cmd = Com
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM token t WHERE token_guid=?token_guid"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("token_guid", TokenGuid.ToString)
            Dim Da = New MySqlDataAdapter(Com)
            Dim Dt = New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
#End Region

#Region "DbAcciones"
    ''' <summary>
    ''' Inserts a new row with a database-generated key, copies that key into id and returns it. A
    ''' user_id of 0 and a default updated_at become NULL, and a default created_at becomes the
    ''' current time. Without a transaction argument it begins, commits or rolls back its own; with
    ''' one, the caller decides. A closed connection is opened and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "INSERT INTO token (token_guid,user_id,result,ip_address,created_at,updated_at,date_thru) VALUES (?token_guid,?user_id,?result,?ip_address,?created_at,?updated_at,?date_thru)"
                VarPar = Com.Parameters.Add("?token_guid", MySqlDbType.VarChar, 36)
                VarPar.Value = token_guid.ToString
                VarPar = Com.Parameters.Add("?user_id", MySqlDbType.UInt64, 20)
                ' IIf evaluates both branches and returns Object, which is how DBNull.Value and an
                ' integer can share one expression. For example, user_id 0 sends NULL and user_id
                ' 42 sends 42.
                VarPar.Value = IIf(user_id = 0, DBNull.Value, user_id)
                VarPar = Com.Parameters.Add("?result", MySqlDbType.VarChar, 50)
                VarPar.Value = result
                VarPar = Com.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                VarPar.Value = ip_address
                VarPar = Com.Parameters.Add("?created_at", MySqlDbType.DateTime)
                ' Comparing created_at with Nothing tests for Date.MinValue. Only an instance
                ' whose created_at was reset to the default gets the current time here; the
                ' constructor's own value is sent unchanged.
                VarPar.Value = IIf(created_at = Nothing, Date.Now, created_at)
                VarPar = Com.Parameters.Add("?updated_at", MySqlDbType.DateTime)
                VarPar.Value = IIf(updated_at = Nothing, DBNull.Value, updated_at)
                VarPar = Com.Parameters.Add("?date_thru", MySqlDbType.DateTime)
                VarPar.Value = date_thru
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Rolls back only a transaction this method began, then re-throws a plain
                ' Exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try

            id = Com.LastInsertedId
            Return Com.LastInsertedId
        Finally
            Com.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id with this instance's values.
    ''' updated_at is always stored as the current time, while the property on this instance keeps
    ''' its old value. Unlike Insert, created_at is sent as it stands. Returns True whenever no
    ''' exception occurs, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "UPDATE token SET token_guid=?token_guid,user_id=?user_id,result=?result,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at,date_thru=?date_thru WHERE id=?id"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt64, 20)
                VarPar.Value = id
                VarPar = Com.Parameters.Add("?token_guid", MySqlDbType.VarChar, 36)
                VarPar.Value = token_guid.ToString
                VarPar = Com.Parameters.Add("?user_id", MySqlDbType.UInt64, 20)
                VarPar.Value = IIf(user_id = 0, DBNull.Value, user_id)
                VarPar = Com.Parameters.Add("?result", MySqlDbType.VarChar, 50)
                VarPar.Value = result
                VarPar = Com.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                VarPar.Value = ip_address
                VarPar = Com.Parameters.Add("?created_at", MySqlDbType.DateTime)
                VarPar.Value = created_at
                VarPar = Com.Parameters.Add("?updated_at", MySqlDbType.DateTime)
                VarPar.Value = Date.Now
                VarPar = Com.Parameters.Add("?date_thru", MySqlDbType.DateTime)
                VarPar.Value = date_thru
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        Finally
            Com.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upsert keyed on id. With id 0 the key is sent as NULL, so the database generates one and
    ''' inserts a row. A non-zero id either inserts under that key or, when the key exists,
    ''' overwrites all other columns, created_at included. The NULL handling for user_id, created_at
    ''' and updated_at matches Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "INSERT INTO token (id,token_guid,user_id,result,ip_address,created_at,updated_at,date_thru) VALUES (?id,?token_guid,?user_id,?result,?ip_address,?created_at,?updated_at,?date_thru)
 ON DUPLICATE KEY UPDATE token_guid=?token_guid,user_id=?user_id,result=?result,ip_address=?ip_address,created_at=?created_at,updated_at=?updated_at,date_thru=?date_thru"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt64, 20)
                If id = 0 Then
                    VarPar.Value = DBNull.Value
                Else
                    VarPar.Value = id
                End If

                VarPar = Com.Parameters.Add("?token_guid", MySqlDbType.VarChar, 36)
                VarPar.Value = token_guid.ToString
                VarPar = Com.Parameters.Add("?user_id", MySqlDbType.UInt64, 20)
                VarPar.Value = IIf(user_id = 0, DBNull.Value, user_id)
                VarPar = Com.Parameters.Add("?result", MySqlDbType.VarChar, 50)
                VarPar.Value = result
                VarPar = Com.Parameters.Add("?ip_address", MySqlDbType.VarChar, 50)
                VarPar.Value = ip_address
                VarPar = Com.Parameters.Add("?created_at", MySqlDbType.DateTime)
                VarPar.Value = IIf(created_at = Nothing, Date.Now, created_at)
                VarPar = Com.Parameters.Add("?updated_at", MySqlDbType.DateTime)
                VarPar.Value = IIf(updated_at = Nothing, DBNull.Value, updated_at)
                VarPar = Com.Parameters.Add("?date_thru", MySqlDbType.DateTime)
                VarPar.Value = date_thru
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' id changes only when a positive key is reported. A reported 0 is still returned to
            ' the caller as 0, while id keeps its current value.
            If Com.LastInsertedId > 0 Then
                id = Com.LastInsertedId
            End If

            Return Com.LastInsertedId
        Finally
            Com.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id alone; token_guid plays no part in the match. Returns True whenever no
    ''' exception occurs, even if no row had that id. A closed connection is opened here and left
    ''' open afterwards.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "DELETE FROM token WHERE id=?id"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt64, 20)
                VarPar.Value = id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        Finally
            Com.Dispose()
        End Try
    End Function

#End Region


End Class
