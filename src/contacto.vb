' Maps rows of the contacto table to objects and writes them back through parameterised MySQL
' commands. Reads fill a DataTable using the CAMPOS column list and pass each row to CargarFila.
' Writes open the connection if needed and use the caller's transaction or one of their own.
' Beyond its columns, a contact exposes a lazily loaded cliente, found through entidad_id, and a
' lazily created list of mantenimiento_aviso. The SQL here never reads or writes either of them,
' and Clone does not copy them.
Imports MySql.Data.MySqlClient


Public Class contacto

#Region "Campos"

    Private _id As Integer
    Private _nombre As String
    Private _mail As String
    Private _telefono As String
    Private _entidad_id As Integer
    ''' <summary>
    ''' Not a column: CAMPOS omits it and no statement reads or writes it, so only callers and Clone
    ''' set it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property

    Public Property mail() As String
        Get
            Return _mail
        End Get
        Set(ByVal Value As String)
            _mail = Value
        End Set
    End Property

    Public Property telefono() As String
        Get
            Return _telefono
        End Get
        Set(ByVal Value As String)
            _telefono = Value
        End Set
    End Property

    Public Property entidad_id() As Integer
        Get
            Return _entidad_id
        End Get
        Set(ByVal Value As Integer)
            _entidad_id = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

    Dim _Cliente As cliente
    ''' <summary>
    ''' On first read, builds a new cliente and, only when entidad_id is positive, fills it through
    ''' FillBycliente using the session connection from ClsVariablesSesion.Instancia.getConn. The
    ''' result is cached, so changing entidad_id afterwards does not reload it. With entidad_id 0,
    ''' an unfilled cliente is cached and returned. Assigning Nothing through the setter makes the
    ''' next read build it again.
    ''' </summary>
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _entidad_id > 0 Then _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Cliente
        End Get
        Set(ByVal Value As cliente)
            _Cliente = Value
        End Set
    End Property


    Dim _lstMantenimientoAviso As List(Of mantenimiento_aviso)
    ''' <summary>
    ''' Never returns Nothing, because a new empty list is created on first read. No code in this
    ''' class loads its items from the database.
    ''' </summary>
    Public Property lstMantenimientoAviso() As List(Of mantenimiento_aviso)
        Get
            If _lstMantenimientoAviso Is Nothing Then
                _lstMantenimientoAviso = New List(Of mantenimiento_aviso)
            End If
            Return _lstMantenimientoAviso

        End Get
        Set(ByVal Value As List(Of mantenimiento_aviso))
            _lstMantenimientoAviso = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Every column carries the "c." prefix, so the queries below must alias the contacto table as
    ''' c.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.nombre,c.mail,c.telefono,c.entidad_id"
        End Get
    End Property

    ''' <summary>
    ''' Sets the defaults CargarFila uses for NULL columns. EstadoFila stays at its Char default;
    ''' Cliente and the list stay unset until their first read creates them.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        mail = ""
        telefono = ""
        entidad_id = 0
    End Sub

    ''' <summary>
    ''' Copies the column fields and EstadoFila only. The copy starts with no cached cliente or
    ''' list, so reading Cliente on it triggers its own load, and items added to this contact's list
    ''' are not shared.
    ''' </summary>
    Public Function Clone() As contacto
        Dim o As New contacto
        With o
            .id = Me.id
            .nombre = Me.nombre
            .mail = Me.mail
            .telefono = Me.telefono
            .entidad_id = Me.entidad_id
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Loads every contact, with no filter or ordering. Fill opens a closed connection and restores
    ''' its prior state, and zero rows give an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contacto)
        Using sqlComm As MySqlCommand = New MySqlCommand()
            Dim ListaR As New List(Of contacto)
            With sqlComm
                .CommandText = "SELECT " & CAMPOS & " FROM contacto c"
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(sqlComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ListaR)
            End With

            Return ListaR
        End Using
    End Function

    ''' <summary>
    ''' Returns only contacts whose entidad_id equals the argument, passed as a parameter. An
    ''' argument of 0 matches rows stored with 0 but not NULL ones, because an equality test against
    ''' NULL is never true in SQL.
    ''' </summary>
    Public Shared Function FillListByCliente(entidad_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of contacto)
        Using sqlComm As MySqlCommand = New MySqlCommand()
            Dim ListaR As New List(Of contacto)
            With sqlComm
                ' The line break inside this string literal separates the alias c from the WHERE
                ' appended next; without that whitespace the SQL would read "cWHERE".
                .CommandText = "SELECT " & CAMPOS & " FROM contacto c
"
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                .Parameters.AddWithValue("?entidad_id", entidad_id)
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(sqlComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ListaR)
            End With

            Return ListaR
        End Using
    End Function

    ''' <summary>
    ''' Appends one new contact per row, in row order. With zero rows the list is left unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of contacto))
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            For Each Fila In Dt.Rows
                Dim O As New contacto
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is tested for DBNull before converting, since CInt or CStr on DBNull throws;
    ''' NULL becomes 0 or "". Example: a row with entidad_id NULL loads as entidad_id 0, so reading
    ''' Cliente on that contact skips the FillBycliente call.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As contacto)
        If Not Fila("id") Is DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Not Fila("nombre") Is DBNull.Value Then O.nombre = CStr(Fila("nombre")) Else O.nombre = ""
        If Not Fila("mail") Is DBNull.Value Then O.mail = CStr(Fila("mail")) Else O.mail = ""
        If Not Fila("telefono") Is DBNull.Value Then O.telefono = CStr(Fila("telefono")) Else O.telefono = ""
        If Not Fila("entidad_id") Is DBNull.Value Then O.entidad_id = CInt(Fila("entidad_id")) Else O.entidad_id = 0
    End Sub

    ''' <summary>
    ''' Loads the first matching row into this instance; if nothing matches, every field keeps its
    ''' prior value. An already cached Cliente is not cleared, so it still reflects whatever
    ''' entidad_id it was loaded with.
    ''' </summary>
    Public Sub FillBycontacto(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using sqlComm As MySqlCommand = New MySqlCommand()
            With sqlComm
                .CommandText = "SELECT " & CAMPOS & " FROM contacto c WHERE id=?id"
                .Connection = _Conexion

                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(sqlComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Row As DataRow = Dt.Rows(0)
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts without id, stores the generated key in id and returns it. A transaction is started
    ''' and committed here only when _tran is Nothing; with a caller's transaction, commit and
    ''' rollback stay with the caller. The connection is opened if closed and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "INSERT INTO contacto (nombre,mail,telefono,entidad_id) VALUES (?nombre,?mail,?telefono,?entidad_id)"
                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?mail", MySqlDbType.VarChar, 100)
                param.Value = Me.mail

                param = Command.Parameters.Add("?telefono", MySqlDbType.VarChar, 80)
                param.Value = Me.telefono

                ' entidad_id is sent as it stands, so a contact with entidad_id 0 is stored with
                ' 0, not NULL.
                param = Command.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                ' An owned transaction is rolled back first, then the failure is rethrown as a
                ' plain Exception carrying only the original message.
                Throw New Exception(myex.Message)
            End Try

            ' Reached only on success. The Long LastInsertedId is narrowed into the Integer id.
            Me.id = Command.LastInsertedId
            Return Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Overwrites all four columns of the row keyed by id and returns True; errors throw instead.
    ''' The affected row count is ignored, so an id that matches no row still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "UPDATE contacto SET nombre=?nombre,mail=?mail,telefono=?telefono,entidad_id=?entidad_id WHERE id=?id"
                param = Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id

                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?mail", MySqlDbType.VarChar, 100)
                param.Value = Me.mail

                param = Command.Parameters.Add("?telefono", MySqlDbType.VarChar, 80)
                param.Value = Me.telefono

                param = Command.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)

            End Try

            Return True
        End Using

    End Function

    ''' <summary>
    ''' Upserts this contact. id 0 is sent as NULL; any other id inserts that key or, on a duplicate
    ''' key, updates the four columns. The return value is the raw LastInsertedId.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "INSERT INTO contacto (id,nombre,mail,telefono,entidad_id) VALUES (?id,?nombre,?mail,?telefono,?entidad_id)
 ON DUPLICATE KEY UPDATE nombre=?nombre,mail=?mail,telefono=?telefono,entidad_id=?entidad_id"
                param = Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An Integer compared with Nothing is compared with 0, so this is the id = 0 test.
                If Me.id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.id

                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?mail", MySqlDbType.VarChar, 100)
                param.Value = Me.mail

                param = Command.Parameters.Add("?telefono", MySqlDbType.VarChar, 80)
                param.Value = Me.telefono

                param = Command.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                param.Value = Me.entidad_id

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)

            End Try

            ' id is overwritten only for a positive LastInsertedId, so an id the object already
            ' holds survives a zero report.
            If Command.LastInsertedId > 0 Then Me.id = Command.LastInsertedId
            Return Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row keyed by id and returns True. This object keeps its fields and any cached
    ''' Cliente.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "DELETE FROM contacto WHERE id=?id"
                param = Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try

            Return True
        End Using
    End Function

End Class
