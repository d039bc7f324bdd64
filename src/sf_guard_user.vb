' Maps rows of the MySQL table sf_guard_user to in-memory objects and writes them back. Reads
' build a SELECT from the shared column list CAMPOS, fill a DataTable, and pass each DataRow
' through CargarLista and CargarFila, which turn NULL columns into fixed defaults: an empty
' string, 0, or 1900-01-01 00:00:00. Insert, Update, InsertUpdate and Delete reverse that mapping,
' sending NULL for several of those defaults, and either join a transaction the caller passes in
' or open, commit and roll back their own. The Cliente and lstUsuarioVehiculo properties load
' related rows the first time they are read, using the session connection from
' ClsVariablesSesion.Instancia, so cliente_id and id must already be set by then.
Imports MySql.Data.MySqlClient

Public Class sf_guard_user

#Region "Atributos"

    ''' <summary>
    ''' The key is held as a string even though it is numeric in the database. FillBysf_guard_user
    ''' takes an Integer, Update and Delete send it as a string parameter, and lstUsuarioVehiculo
    ''' converts it with CInt, so that getter throws while id is still the empty default.
    ''' </summary>
    Private _id As String
    Private _first_name As String
    Private _last_name As String
    Private _email_address As String
    Private _username As String
    Private _algorithm As String
    Private _salt As String
    Private _password As String
    ''' <summary>
    ''' is_active and is_super_admin are Integer flags. CargarFila forces is_active to 0 or 1, but
    ''' copies is_super_admin unchanged, so a stored 2 stays 2.
    ''' </summary>
    Private _is_active As Integer
    Private _is_super_admin As Integer
    ''' <summary>
    ''' 1900-01-01 00:00:00 marks "no value" for the three DateTime fields. On write only last_login
    ''' turns that marker into NULL; created_at and updated_at are sent as they are.
    ''' </summary>
    Private _last_login As DateTime
    Private _cliente_id As Integer
    Private _created_at As DateTime
    Private _updated_at As DateTime


    ''' <summary>
    ''' Clone copies this field; no other method in this class sets or reads it, and the constructor
    ''' leaves it at the Char default.
    ''' </summary>
    Private _EstadoFila As Char
#End Region

#Region "Propiedades"

    Public Property id() As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property
    Public Property first_name() As String
        Get
            Return _first_name
        End Get
        Set(value As String)
            _first_name = value
        End Set
    End Property
    Public Property last_name() As String
        Get
            Return _last_name
        End Get
        Set(value As String)
            _last_name = value
        End Set
    End Property
    Public Property email_address() As String
        Get
            Return _email_address
        End Get
        Set(value As String)
            _email_address = value
        End Set
    End Property
    Public Property username() As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property
    Public Property algorithm() As String
        Get
            Return _algorithm
        End Get
        Set(value As String)
            _algorithm = value
        End Set
    End Property
    Public Property salt() As String
        Get
            Return _salt
        End Get
        Set(value As String)
            _salt = value
        End Set
    End Property
    Public Property password() As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property
    Public Property is_active() As Integer
        Get
            Return _is_active
        End Get
        Set(value As Integer)
            _is_active = value
        End Set
    End Property
    Public Property is_super_admin() As Integer
        Get
            Return _is_super_admin
        End Get
        Set(value As Integer)
            _is_super_admin = value
        End Set
    End Property
    Public Property last_login() As DateTime
        Get
            Return _last_login
        End Get
        Set(value As DateTime)
            _last_login = value
        End Set
    End Property
    Public Property cliente_id() As Integer
        Get
            Return _cliente_id
        End Get
        Set(value As Integer)
            _cliente_id = value
        End Set
    End Property
    Public Property created_at() As DateTime
        Get
            Return _created_at
        End Get
        Set(value As DateTime)
            _created_at = value
        End Set
    End Property
    Public Property updated_at() As DateTime
        Get
            Return _updated_at
        End Get
        Set(value As DateTime)
            _updated_at = value
        End Set
    End Property


    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind the Cliente property. Once it is filled it is never refreshed, even if
    ''' cliente_id changes later.
    ''' </summary>
    Private _Cliente As cliente
    Public Property Cliente() As cliente
        Get
            ' The first read always creates a cliente. It queries the database only when
            ' cliente_id is positive, so with cliente_id 0 the caller gets an empty cliente rather
            ' than Nothing. Either way the result is cached; to load a different cliente after
            ' changing cliente_id, first assign Nothing to this property.
            If _Cliente Is Nothing Then
                _Cliente = New cliente()
                If _cliente_id > 0 Then
                    _Cliente.FillBycliente(_cliente_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(value As cliente)
            _Cliente = value
        End Set
    End Property

    Private _lstSfGuardForgotPassword As List(Of sf_guard_forgot_password)
    Public Property lstSfGuardForgotPassword() As List(Of sf_guard_forgot_password)
        Get
            ' Only an empty list is created here; nothing in this class loads forgot-password rows
            ' into it, unlike the vehicle list.
            If _lstSfGuardForgotPassword Is Nothing Then
                _lstSfGuardForgotPassword = New List(Of sf_guard_forgot_password)()
            End If
            Return _lstSfGuardForgotPassword
        End Get
        Set(value As List(Of sf_guard_forgot_password))
            _lstSfGuardForgotPassword = value
        End Set
    End Property

    Private _lstSfGuardRememberKey As List(Of sf_guard_remember_key)
    Public Property lstSfGuardRememberKey() As List(Of sf_guard_remember_key)
        Get
            If _lstSfGuardRememberKey Is Nothing Then
                _lstSfGuardRememberKey = New List(Of sf_guard_remember_key)()
            End If
            Return _lstSfGuardRememberKey
        End Get
        Set(value As List(Of sf_guard_remember_key))
            _lstSfGuardRememberKey = value
        End Set
    End Property

    Private _lstUsuarioVehiculo As List(Of usuario_vehiculo)
    Public Property lstUsuarioVehiculo() As List(Of usuario_vehiculo)
        Get
            ' On first read the vehicle rows are fetched with CInt(Me.id). The empty list from the
            ' next line is replaced right away by the list that FillListByUsuario returns.
            If _lstUsuarioVehiculo Is Nothing Then
                _lstUsuarioVehiculo = New List(Of usuario_vehiculo)()
                _lstUsuarioVehiculo = usuario_vehiculo.FillListByUsuario(CInt(Me.id), ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstUsuarioVehiculo
        End Get
        Set(value As List(Of usuario_vehiculo))
            _lstUsuarioVehiculo = value
        End Set
    End Property

#End Region

#Region "Campos"

    ''' <summary>
    ''' Every column carries the alias s, so any query that uses this list must alias the table as
    ''' s. CargarFila reads columns by name, so the order here only has to name every column it
    ''' expects.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.first_name,s.last_name,s.email_address,s.username,s.algorithm,s.salt,s.password,s.is_active,s.is_super_admin,s.last_login,s.cliente_id,s.created_at,s.updated_at"
        End Get
    End Property

#End Region

#Region "Constructores"
    ''' <summary>
    ''' These defaults are the same values that CargarFila uses for NULL columns and that the write
    ''' methods check for, so a fresh object and one loaded from NULL columns look alike.
    ''' </summary>
    Public Sub New()
        Me.id = ""
        Me.first_name = ""
        Me.last_name = ""
        Me.email_address = ""
        Me.username = ""
        Me.algorithm = ""
        Me.salt = ""
        Me.password = ""
        Me.is_active = 0
        Me.is_super_admin = 0
        ' The string literal is converted to a DateTime on assignment. The write methods compare
        ' against the same literal to decide when to send NULL.
        Me.last_login = "1900-01-01 00:00:00"
        Me.cliente_id = 0
        Me.created_at = "1900-01-01 00:00:00"
        Me.updated_at = "1900-01-01 00:00:00"

    End Sub

    ''' <summary>
    ''' Only the table columns and EstadoFila are copied. The cached Cliente and the three lists are
    ''' not, so the copy loads or creates its own on first access.
    ''' </summary>
    Public Function Clone() As sf_guard_user

        Dim O As New sf_guard_user()
        With O
            .id = Me.id
            .first_name = Me.first_name
            .last_name = Me.last_name
            .email_address = Me.email_address
            .username = Me.username
            .algorithm = Me.algorithm
            .salt = Me.salt
            .password = Me.password
            .is_active = Me.is_active
            .is_super_admin = Me.is_super_admin
            .last_login = Me.last_login
            .cliente_id = Me.cliente_id
            .created_at = Me.created_at
            .updated_at = Me.updated_at

            .EstadoFila = Me.EstadoFila

        End With
        Return O
    End Function
#End Region

#Region "Metodos Generador"
    'Llena una lista enlazada con todos los registros de la tabla sf_guard_user
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of sf_guard_user)()

            With Cmd
                ' There is no WHERE clause, so every row in the table is read into memory.
                .CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s"
                .Connection = _Conexion
            End With

            ' A DataAdapter opens a closed connection for the fill and closes it again afterwards,
            ' so this method works whether or not the caller has opened _Conexion.
            Dim Adapter As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()

            Adapter.Fill(Dt)

            Call CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function

    'Llena una lista enlazada con los registros de la tabla sf_guard_user de un cliente
    Public Shared Function FillListByCliente(cliente_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of sf_guard_user)
        Using Cmd As New MySqlCommand()
            Dim Lista As New List(Of sf_guard_user)()

            With Cmd
                .CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s" & vbCrLf
                ' The "?" prefix is how the MySQL connector marks named parameters; vbCrLf on the
                ' line above keeps the table name and WHERE apart.
                .CommandText &= "WHERE cliente_id = ?cliente_id"
                .Parameters.AddWithValue("?cliente_id", cliente_id)
                .Connection = _Conexion
            End With

            Dim Adapter As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()

            Adapter.Fill(Dt)

            Call CargarLista(Dt, Lista)

            Return Lista
        End Using
    End Function

    'Carga la lista enlazada a partir de un datatable
    Private Overloads Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_user))
        ' An empty result leaves Lista as it was. Rows are appended to whatever list the caller
        ' passed in, and that list is never cleared.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New sf_guard_user()
                Call CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    'Carga la propiedades de un objeto sf_guard_user a partir de un datarow
    Private Overloads Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_user)

        ' Each column is checked against DBNull before it is converted, because CStr, CInt and the
        ' other conversions throw on DBNull. NULLs become the same defaults the constructor uses.
        If Not Fila("id") Is System.DBNull.Value Then
            O.id = CStr(Fila("id"))
        Else
            O.id = ""
        End If

        If Not Fila("first_name") Is System.DBNull.Value Then
            O.first_name = CStr(Fila("first_name"))
        Else
            O.first_name = ""
        End If

        If Not Fila("last_name") Is System.DBNull.Value Then
            O.last_name = CStr(Fila("last_name"))
        Else
            O.last_name = ""
        End If

        If Not Fila("email_address") Is System.DBNull.Value Then
            O.email_address = CStr(Fila("email_address"))
        Else
            O.email_address = ""
        End If

        If Not Fila("username") Is System.DBNull.Value Then
            O.username = CStr(Fila("username"))
        Else
            O.username = ""
        End If

        If Not Fila("algorithm") Is System.DBNull.Value Then
            O.algorithm = CStr(Fila("algorithm"))
        Else
            O.algorithm = ""
        End If

        If Not Fila("salt") Is System.DBNull.Value Then
            O.salt = CStr(Fila("salt"))
        Else
            O.salt = ""
        End If

        If Not Fila("password") Is System.DBNull.Value Then
            O.password = CStr(Fila("password"))
        Else
            O.password = ""
        End If

        If Not Fila("is_active") Is System.DBNull.Value Then
            ' CBool turns any nonzero value into 1; a NULL is_active reads as 0.
            O.is_active = CInt(IIf(CBool(Fila("is_active")), 1, 0))
        Else
            O.is_active = 0
        End If

        If Not Fila("is_super_admin") Is System.DBNull.Value Then
            ' Unlike is_active, the value is converted with CInt and not normalized, so any
            ' integer stored in the column passes through.
            O.is_super_admin = CInt(Fila("is_super_admin"))
        Else
            O.is_super_admin = 0
        End If

        If Not Fila("last_login") Is System.DBNull.Value Then
            ' The value goes through ToString and DateTime.Parse, so it round-trips through text
            ' in the current culture's date format.
            O.last_login = DateTime.Parse(Fila("last_login").ToString())
        Else
            O.last_login = "1900-01-01 00:00:00"
        End If

        If Not Fila("cliente_id") Is System.DBNull.Value Then
            ' A NULL cliente_id becomes 0, which the Cliente property treats as "no cliente" and
            ' the write methods send back as NULL.
            O.cliente_id = CInt(Fila("cliente_id"))
        Else
            O.cliente_id = 0
        End If

        If Not Fila("created_at") Is System.DBNull.Value Then
            O.created_at = DateTime.Parse(Fila("created_at").ToString())
        Else
            O.created_at = "1900-01-01 00:00:00"
        End If

        If Not Fila("updated_at") Is System.DBNull.Value Then
            O.updated_at = DateTime.Parse(Fila("updated_at").ToString())
        Else
            O.updated_at = "1900-01-01 00:00:00"
        End If

    End Sub

    'Llena un registro de la tabla sf_guard_user a partir de la llave primaria
    Public Sub FillBysf_guard_user(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand()
            With Cmd
                .CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
            End With
            Dim Adapter As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            ' When no row matches, Me is left untouched, so an object reused for a second lookup
            ' keeps the values from the first.
            If Dt.Rows.Count > 0 Then
                Call CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub
    'Llena un registro de la tabla sf_guard_user a partir del nombre de usuario
    Public Sub FillBysf_guard_user(ByVal UserName As String, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand()
            With Cmd
                ' Only the first returned row is loaded; if several rows share the username, the
                ' rest are ignored.
                .CommandText = "SELECT " & sf_guard_user.CAMPOS & " FROM sf_guard_user s WHERE username=?username"
                .Connection = _Conexion
                .Parameters.AddWithValue("username", UserName)
            End With
            Dim Adapter As New MySqlDataAdapter(Cmd)
            Dim Dt As New DataTable()
            Adapter.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Call CargarFila(Dt.Rows(0), Me)
            End If
        End Using
    End Sub

    'Inserta un nuevo registro en la tabla sf_guard_user
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter()
        Dim Tran As MySqlTransaction
        Using cmd = New MySqlCommand()

            ' The connection is opened here only if it is Closed, and this method never closes it,
            ' so it stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            ' The method owns the transaction only when none is passed in. It commits or rolls
            ' back only that one; a transaction passed in is left for the caller to commit or roll
            ' back.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran

            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "INSERT INTO sf_guard_user (first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at) VALUES (?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at)"
                Parametro = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                ' An empty first_name, last_name, salt or password is stored as NULL.
                ' email_address, username and algorithm are sent unchanged, so an empty value is
                ' written as an empty string.
                If first_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = first_name
                End If

                Parametro = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_name
                End If

                Parametro = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                Parametro.Value = email_address

                Parametro = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                Parametro.Value = username

                Parametro = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                Parametro.Value = algorithm

                Parametro = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = salt
                End If

                Parametro = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = password
                End If

                Parametro = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                Parametro.Value = is_active

                Parametro = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                Parametro.Value = is_super_admin

                Parametro = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                ' The DateTime is compared with the default literal; a last_login still at
                ' 1900-01-01 00:00:00 is written as NULL.
                If last_login = "1900-01-01 00:00:00" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_login
                End If

                Parametro = cmd.Parameters.Add("?cliente_id", MySqlDbType.Int32, 11)
                ' cliente_id 0 is written as NULL, matching how CargarFila reads a NULL back as 0.
                If cliente_id = 0 Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = cliente_id
                End If

                Parametro = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                ' created_at is not swapped for NULL, so an object whose dates were never set
                ' writes 1900-01-01 00:00:00 into created_at and updated_at.
                Parametro.Value = created_at

                Parametro = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parametro.Value = updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message; the
                ' original exception type is not kept.
                Throw New Exception(ex.Message)
            End Try
            ' The auto-increment key is written back into id so that a later Update or Delete on
            ' this object targets the new row. With a caller's transaction, id is set before that
            ' transaction is committed.
            Me.id = CStr(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using

    End Function

    'Actualiza un registro en la tabla sf_guard_user
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter()
        Dim Tran As MySqlTransaction
        Using cmd = New MySqlCommand()

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran

            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "UPDATE sf_guard_user SET first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                ' The key is bound as a string of up to 20 characters, taken straight from the id
                ' field.
                Parametro = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                Parametro.Value = id

                Parametro = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                If first_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = first_name
                End If

                Parametro = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_name
                End If

                Parametro = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                Parametro.Value = email_address

                Parametro = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                Parametro.Value = username

                Parametro = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                Parametro.Value = algorithm

                Parametro = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = salt
                End If

                Parametro = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = password
                End If

                Parametro = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                Parametro.Value = is_active

                Parametro = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                Parametro.Value = is_super_admin

                Parametro = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                If last_login = "1900-01-01 00:00:00" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_login
                End If

                Parametro = cmd.Parameters.Add("?cliente_id", MySqlDbType.Int32, 11)
                If cliente_id = 0 Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = cliente_id
                End If

                Parametro = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                Parametro.Value = created_at

                Parametro = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parametro.Value = updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' True is returned whenever no exception occurs, including when the WHERE clause
            ' matched no row.
            Return True
        End Using

    End Function

    'Inserta o actualiza un registro en la tabla sf_guard_user
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySqlParameter()
        Dim Tran As MySqlTransaction
        Using cmd = New MySqlCommand()

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran

            cmd.Connection = _Conexion

            Try
                ' The upsert turns on the key. An empty id is sent as NULL, so MySQL assigns a new
                ' auto-increment value and inserts a row; an id that already exists hits the
                ' duplicate-key branch and updates every other column of that row.
                cmd.CommandText = "INSERT INTO sf_guard_user (id,first_name,last_name,email_address,username,algorithm,salt,password,is_active,is_super_admin,last_login,cliente_id,created_at,updated_at) VALUES (?id,?first_name,?last_name,?email_address,?username,?algorithm,?salt,?password,?is_active,?is_super_admin,?last_login,?cliente_id,?created_at,?updated_at)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE first_name=?first_name,last_name=?last_name,email_address=?email_address,username=?username,algorithm=?algorithm,salt=?salt,password=?password,is_active=?is_active,is_super_admin=?is_super_admin,last_login=?last_login,cliente_id=?cliente_id,created_at=?created_at,updated_at=?updated_at"
                Parametro = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                If id = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = id
                End If

                Parametro = cmd.Parameters.Add("?first_name", MySqlDbType.VarChar, 255)
                If first_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = first_name
                End If

                Parametro = cmd.Parameters.Add("?last_name", MySqlDbType.VarChar, 255)
                If last_name = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_name
                End If

                Parametro = cmd.Parameters.Add("?email_address", MySqlDbType.VarChar, 255)
                Parametro.Value = email_address

                Parametro = cmd.Parameters.Add("?username", MySqlDbType.VarChar, 128)
                Parametro.Value = username

                Parametro = cmd.Parameters.Add("?algorithm", MySqlDbType.VarChar, 128)
                Parametro.Value = algorithm

                Parametro = cmd.Parameters.Add("?salt", MySqlDbType.VarChar, 128)
                If salt = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = salt
                End If

                Parametro = cmd.Parameters.Add("?password", MySqlDbType.VarChar, 128)
                If password = "" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = password
                End If

                Parametro = cmd.Parameters.Add("?is_active", MySqlDbType.Int16, 1)
                Parametro.Value = is_active

                Parametro = cmd.Parameters.Add("?is_super_admin", MySqlDbType.Int16, 1)
                Parametro.Value = is_super_admin

                Parametro = cmd.Parameters.Add("?last_login", MySqlDbType.DateTime, 0)
                If last_login = "1900-01-01 00:00:00" Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = last_login
                End If

                Parametro = cmd.Parameters.Add("?cliente_id", MySqlDbType.Int32, 11)
                If cliente_id = 0 Then
                    Parametro.Value = DBNull.Value
                Else
                    Parametro.Value = cliente_id
                End If

                Parametro = cmd.Parameters.Add("?created_at", MySqlDbType.DateTime, 0)
                Parametro.Value = created_at

                Parametro = cmd.Parameters.Add("?updated_at", MySqlDbType.DateTime, 0)
                Parametro.Value = updated_at

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive inserted id. For example,
            ' an empty id that becomes row 42 sets id to "42", while a report of 0 leaves the
            ' current id unchanged.
            If cmd.LastInsertedId > 0 Then
                Me.id = CStr(cmd.LastInsertedId)
            End If
            ' The Long from LastInsertedId is narrowed with CInt, which throws OverflowException
            ' above Int32.MaxValue. Callers may get 0 back even when a row was written.
            Return CInt(cmd.LastInsertedId)
        End Using

    End Function

    'Elimina un registro de la tabla sf_guard_user a partir de la llave primaria
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySqlParameter()

        Dim Tran As MySqlTransaction
        Using cmd = New MySqlCommand()

            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If

            cmd.Transaction = Tran

            cmd.Connection = _Conexion

            Try
                ' The row is matched only on the string key; an object whose id is still the empty
                ' default matches no row.
                cmd.CommandText = "DELETE FROM sf_guard_user WHERE id=?id"
                Parametro = cmd.Parameters.Add("?id", MySqlDbType.String, 20)
                Parametro.Value = id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' As in Update, True only means no exception occurred, not that a row was deleted.
            Return True
        End Using
    End Function

#End Region

End Class
