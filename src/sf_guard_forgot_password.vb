Imports MySql.Data
Imports MySql.Data.MySqlClient

''' <summary>
''' One instance maps one row of sf_guard_forgot_password. Missing strings are held as "" and
''' missing dates as 1900-01-01, both in the constructor and when a column is DBNull, so a new
''' object and a row full of nulls look the same.
''' </summary>
Public Class sf_guard_forgot_password

#Region "Propiedades"
    Private _id As String
    Public Property id() As String
        Get
            Return _id
        End Get
        Set(ByVal value As String)
            Me._id = value
        End Set
    End Property
    Private _user_id As String
    Public Property user_id() As String
        Get
            Return _user_id
        End Get
        Set(ByVal value As String)
            Me._user_id = value
        End Set
    End Property
    Private _unique_key As String
    Public Property unique_key() As String
        Get
            Return _unique_key
        End Get
        Set(ByVal value As String)
            Me._unique_key = value
        End Set
    End Property
    Private _expires_at As Date
    Public Property expires_at() As Date
        Get
            Return _expires_at
        End Get
        Set(ByVal value As Date)
            Me._expires_at = value
        End Set
    End Property
    Private _created_at As Date
    Public Property created_at() As Date
        Get
            Return _created_at
        End Get
        Set(ByVal value As Date)
            Me._created_at = value
        End Set
    End Property
    Private _updated_at As Date
    Public Property updated_at() As Date
        Get
            Return _updated_at
        End Get
        Set(ByVal value As Date)
            Me._updated_at = value
        End Set
    End Property
    ''' <summary>
    ''' Define el estado de la instancia segun la fila que represneta dentro de la BD
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            Me._EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Hace referencia a la FK: user_id que apunta al ID de la tabla sf_guard_user
    ''' </summary>
    Private _Sf_guard_user As sf_guard_user
    ''' <summary>
    ''' Lazy load. The first read builds an empty sf_guard_user and queries it only when user_id is
    ''' above 0, using the session connection. The result is cached, so changing user_id later does
    ''' not reload it unless this property is first set to Nothing.
    ''' </summary>
    Public Property Sf_guard_user() As sf_guard_user
        Get
            If _Sf_guard_user Is Nothing Then
                _Sf_guard_user = New sf_guard_user
                If Val(_user_id) > 0 Then
                    _Sf_guard_user.FillBysf_guard_user(CInt(_user_id), ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Sf_guard_user
        End Get
        Set(ByVal value As sf_guard_user)
            _Sf_guard_user = value
        End Set
    End Property

    ''' <summary>
    ''' The column list uses the alias s, so every query that uses it must alias the table as s.
    ''' CargarFila reads these exact column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.user_id,s.unique_key,s.expires_at,s.created_at,s.updated_at"
        End Get
    End Property
#End Region

    Sub New()
        '' Campos String 
        id = ""
        user_id = ""
        unique_key = ""

        '' Campos de Fecha
        expires_at = CDate("1900-01-01 00:00:00")
        created_at = CDate("1900-01-01 00:00:00")
        updated_at = CDate("1900-01-01 00:00:00")
    End Sub
    ''' <summary>
    ''' Devuelve una copia del objeto 'sf_guard_forgot_password'
    ''' </summary>
    ''' <returns>Retorna un nuevo objeto "sf_guard_forgot_password"</returns>
    Public Function Clone() As sf_guard_forgot_password
        ' Copies the field values and EstadoFila, but not the cached Sf_guard_user, so the copy
        ' loads its own on first access.
        Dim O As New sf_guard_forgot_password
        With O
            .id = id
            .user_id = user_id
            .unique_key = unique_key
            .expires_at = expires_at
            .created_at = created_at
            .updated_at = updated_at
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Devuelve todos las filas de la BD Mapeadas en una lista de Objetos: sf_guard_forgot_password
    ''' </summary>
    ''' <param name="_Conexion">Requiere de una Conexion Activa</param>
    ''' <returns>List(Of sf_guard_forgot_password) </returns>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of sf_guard_forgot_password)
        Using cmd As New MySqlCommand

            Dim Lista As New List(Of sf_guard_forgot_password)

            With cmd
                ' No filter, so the whole table is read into memory. Fill opens a closed
                ' connection and closes it again.
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Devuelve una lista de sf_guard_forgot_password (Filtrado por la FK user_id)
    ''' </summary>
    ''' <param name="user_id">Requiere de la FK user_id</param>
    ''' <param name="_Conexion">Requiere de una Conexion Activa</param>
    ''' <returns>List(Of sf_guard_forgot_password) </returns>
    Public Shared Function FillListBySf_guard_user(user_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of sf_guard_forgot_password)
        Using cmd As New MySqlCommand

            Dim Lista As New List(Of sf_guard_forgot_password)

            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s" & vbCrLf
                ' The user id is passed as a parameter instead of being concatenated into the SQL.
                .CommandText += "WHERE user_id = ?user_id"
                .Parameters.AddWithValue("?user_id", user_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With

            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Carga la Lista de datos para la coleccion 
    ''' </summary>
    ''' <param name="Dt">Requiere de un DataTable para cargar los datos</param>
    ''' <param name="Lista">Requiere de una Lista(of sf_guard_forgot_password)</param>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of sf_guard_forgot_password))
        ' Rows are appended to the given list, which is never cleared. An empty table leaves it
        ' unchanged.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                '' Crear el objeto temporal
                Dim o As New sf_guard_forgot_password
                CargarFila(Fila, o)
                '' Adicionar el dato a la lista
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Carga Una Fila de datos en el Objeto
    ''' </summary>
    ''' <param name="Fila">Requiere DataRow con los datos</param>
    ''' <param name="O">Requiere Objeto sf_guard_forgot_password para cargar los datos</param>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As sf_guard_forgot_password)
        ''for String 
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = ""
        End If
        If Fila("user_id") IsNot DBNull.Value Then
            O.user_id = Fila("user_id")
        Else
            O.user_id = ""
        End If
        If Fila("unique_key") IsNot DBNull.Value Then
            O.unique_key = Fila("unique_key")
        Else
            O.unique_key = ""
        End If
        '' For Dates
        If Fila("expires_at") IsNot DBNull.Value Then
            ' The date goes through ToString and Date.Parse with the current culture, so both
            ' steps must run under the same culture.
            O.expires_at = Date.Parse(Fila("expires_at").ToString)
        Else
            O.expires_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("created_at") IsNot DBNull.Value Then
            O.created_at = Date.Parse(Fila("created_at").ToString)
        Else
            O.created_at = CDate("1900-01-01 00:00:00")
        End If
        If Fila("updated_at") IsNot DBNull.Value Then
            O.updated_at = Date.Parse(Fila("updated_at").ToString)
        Else
            O.updated_at = CDate("1900-01-01 00:00:00")
        End If
    End Sub

    ''' <summary>
    ''' Carga una fila de datos en la classe actual, filtrado por su id
    ''' </summary>
    ''' <param name="Id">Requiere del Id de la classe</param>
    ''' <param name="_Conexion">Requiere una conexión activa</param>
    Public Sub FillBysf_guard_forgot_password(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        ' When no row matches, the current object keeps the values it already had.
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM sf_guard_forgot_password s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserta el objeto en la BD
    ''' </summary>
    ''' <param name="_Conexion">Requiere de Conexión Activa</param>
    ''' <param name="_tran">Requiere de la Transacción para hacer rollback en caso de error. (Opcional)</param>
    ''' <returns>Retorna el ID del objeto insertado.</returns>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer

        Dim par As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection is opened if needed and left open afterwards; closing it is up to the
            ' caller.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' Ownership rule: commit and rollback happen only on a transaction begun here. A
            ' transaction passed in by the caller is never committed or rolled back by this
            ' method; the caller must finish it.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO sf_guard_forgot_password (user_id,unique_key,expires_at,created_at,updated_at) VALUES (?user_id,?unique_key,?expires_at,?created_at,?updated_at)"

                    par = .Parameters.Add("?user_id", MySqlDbType.String, 20)
                    par.Value = user_id
                    par = .Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                    ' An empty unique_key is stored as NULL. CargarFila turns NULL back into "",
                    ' so the round trip keeps the value.
                    If unique_key = "" Then par.Value = DBNull.Value Else par.Value = unique_key
                    par = .Parameters.Add("?expires_at", MySqlDbType.DateTime)
                    par.Value = expires_at
                    par = .Parameters.Add("?created_at", MySqlDbType.DateTime)
                    par.Value = created_at
                    par = .Parameters.Add("?updated_at", MySqlDbType.DateTime)
                    par.Value = updated_at

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then tran.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    ' Callers receive a plain Exception carrying only the message; the original
                    ' exception type is not kept.
                    Throw New Exception(ex.Message)
                End Try
                ' The id comes from the database, because the INSERT leaves the id column out. The
                ' Return narrows the Long to Integer, so an id above 2,147,483,647 throws
                ' OverflowException after the row is already committed.
                id = .LastInsertedId
                Return .LastInsertedId

            End With
        End Using
    End Function

    ''' <summary>
    ''' Actualiza el objeto sf_guard_forgot_password  en la BD
    ''' </summary>
    ''' <param name="_Conexion">Requiere de Conexión Activa</param>
    ''' <param name="_tran">Requiere de la Transacción para hacer rollback en caso de error. (Opcional)</param>
    ''' <returns>Cuando la actualización ha sido Exitosa retorna True</returns>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try

                    ' Every column is overwritten, created_at included, so the object must be
                    ' fully loaded before calling. True is returned even when no row matches id.
                    .CommandText = "UPDATE sf_guard_forgot_password SET user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at WHERE id=?id"
                    par = .Parameters.Add("?id", MySqlDbType.String, 20)
                    par.Value = id

                    par = .Parameters.Add("?user_id", MySqlDbType.String, 20)
                    par.Value = user_id
                    par = .Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                    ' Same rule as Insert: an empty unique_key is written as NULL.
                    If unique_key = "" Then par.Value = DBNull.Value Else par.Value = unique_key
                    par = .Parameters.Add("?expires_at", MySqlDbType.DateTime)
                    par.Value = expires_at
                    par = .Parameters.Add("?created_at", MySqlDbType.DateTime)
                    par.Value = created_at
                    par = .Parameters.Add("?updated_at", MySqlDbType.DateTime)
                    par.Value = updated_at

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then tran.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserta o Actualizada un objeto sf_guard_forgot_password  en la BD según nulo.
    ''' </summary>
    ''' <param name="_Conexion">Requiere de Conexión Activa</param>
    ''' <param name="_tran">Requiere de la Transacción para hacer rollback en caso de error. (Opcional)</param>
    ''' <returns>Retorna el ID del objeto</returns>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If

            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try

                    .CommandText = "INSERT INTO sf_guard_forgot_password (id,user_id,unique_key,expires_at,created_at,updated_at) VALUES (?id,?user_id,?unique_key,?expires_at,?created_at,?updated_at)" & vbCrLf _
                       & " ON DUPLICATE KEY UPDATE user_id=?user_id,unique_key=?unique_key,expires_at=?expires_at,created_at=?created_at,updated_at=?updated_at"

                    par = .Parameters.Add("?id", MySqlDbType.String, 20)
                    ' An empty id is sent as NULL, so the row goes down the insert path. An id
                    ' that matches an existing key turns the statement into the UPDATE branch.
                    If id = "" Then par.Value = DBNull.Value Else par.Value = id
                    par = .Parameters.Add("?user_id", MySqlDbType.String, 20)
                    par.Value = user_id
                    par = .Parameters.Add("?unique_key", MySqlDbType.VarChar, 255)
                    If unique_key = "" Then par.Value = DBNull.Value Else par.Value = unique_key
                    par = .Parameters.Add("?expires_at", MySqlDbType.DateTime)
                    par.Value = expires_at
                    par = .Parameters.Add("?created_at", MySqlDbType.DateTime)
                    par.Value = created_at
                    par = .Parameters.Add("?updated_at", MySqlDbType.DateTime)
                    par.Value = updated_at

                    .ExecuteNonQuery()

                    If _tran Is Nothing Then tran.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                ' When no new id is reported (0), id keeps its current value and the function
                ' returns 0.
                If .LastInsertedId > 0 Then id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Borra un objeto sf_guard_forgot_password en la BD
    ''' </summary>
    ''' <param name="_Conexion">Requiere de Conexión Activa</param>
    ''' <param name="_tran">Requiere de la Transacción para hacer rollback en caso de error. (Opcional)</param>
    ''' <returns>Cuando la eliminación a sido Exitosa retorna True</returns>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand

            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction()
            Else
                tran = _tran
            End If
            With cmd
                .Transaction = tran
                .Connection = _Conexion
                Try

                    .CommandText = "DELETE FROM sf_guard_forgot_password WHERE id=?id"
                    par = .Parameters.Add("?id", MySqlDbType.String, 20)
                    par.Value = id

                    .ExecuteNonQuery()
                    If _tran Is Nothing Then tran.Commit()

                Catch ex As Exception
                    If _tran Is Nothing Then tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try

                ' True only means no exception was raised; a missing id deletes nothing and still
                ' returns True.
                Return True
            End With
        End Using
    End Function

End Class
