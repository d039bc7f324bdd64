''' <summary>
''' Clase que se mapea a la tabla alerta
''' </summary>
Public Class alerta
    ''' <summary>
    ''' Every id field starts at 0, since Nothing assigned to an Integer becomes 0. EstadoFila keeps
    ''' its Char default. The Contacto and Alarma getters treat a contacto_id or alarma_id of 0 as
    ''' having no related row to load.
    ''' </summary>
    Public Sub New()
        Me.id = Nothing
        Me.mail = Nothing
        Me.telefono = Nothing
        Me.contacto_id = Nothing
        Me.alarma_id = Nothing
    End Sub
    ''' <summary>
    ''' Copies the five column values and EstadoFila into a new object. The cached Alarma and
    ''' Contacto objects are not copied, so the clone loads its own on first access, using the ids
    ''' copied into it.
    ''' </summary>
    Public Function Clone() As alerta
        Dim O As New alerta()
        With O
            .id = Me.id
            .mail = Me.mail
            .telefono = Me.telefono
            .contacto_id = Me.contacto_id
            .alarma_id = Me.alarma_id
            .EstadoFila = Me.EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Primary key of the row. It stays 0 until FillByalerta, FillList, Insert or InsertUpdate sets
    ''' it. Update and Delete send it as the WHERE key.
    ''' </summary>
    Private _id As Integer
    Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Held as an Integer but sent to MySQL as Int16 by Insert, Update and InsertUpdate, the same
    ''' as telefono.
    ''' </summary>
    Private _mail As Integer
    Property mail() As Integer
        Get
            Return _mail
        End Get
        Set(ByVal value As Integer)
            _mail = value
        End Set
    End Property

    Private _telefono As Integer
    Property telefono() As Integer
        Get
            Return _telefono
        End Get
        Set(ByVal value As Integer)
            _telefono = value
        End Set
    End Property

    ''' <summary>
    ''' Key used by the Contacto getter to load the related contact; only a positive value triggers
    ''' a load. Sent to MySQL as UInt32.
    ''' </summary>
    Private _contacto_id As Integer
    Property contacto_id() As Integer
        Get
            Return _contacto_id
        End Get
        Set(ByVal value As Integer)
            _contacto_id = value
        End Set
    End Property

    ''' <summary>
    ''' Key used by the Alarma getter to load the related alarm; only a positive value triggers a
    ''' load. Sent to MySQL as UInt32.
    ''' </summary>
    Private _alarma_id As Integer
    Property alarma_id() As Integer
        Get
            Return _alarma_id
        End Get
        Set(ByVal value As Integer)
            _alarma_id = value
        End Set
    End Property

    ''' <summary>
    ''' Row state marker. In this class only Clone touches it, by copying it; no query reads or
    ''' writes it.
    ''' </summary>
    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Alarma As alarma
    ''' <summary>
    ''' Lazily loaded alarm. On first read a new alarma is created and, only when alarma_id is
    ''' positive, filled through the session connection from ClsVariablesSesion; with an id of 0 an
    ''' unfilled alarma is returned. Either way the object is cached, so a later change to alarma_id
    ''' does not reload it. Assigning Nothing through the setter makes the next read load it again.
    ''' </summary>
    Property Alarma() As alarma
        Get
            If _Alarma Is Nothing Then
                _Alarma = New alarma()
                If Me._alarma_id > 0 Then _Alarma.FillByalarma(Me._alarma_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Alarma
        End Get
        Set(ByVal value As alarma)
            _Alarma = value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind Contacto. As with _Alarma, assigning Nothing through the setter makes the next
    ''' read load the contact again, and a contacto_id of 0 yields an unfilled contacto.
    ''' </summary>
    Private _contacto As contacto
    ''' <summary>
    ''' The contact of this alert. conn is used only on the first access, when the contact is
    ''' loaded. After that, the cached object is returned whatever connection is passed.
    ''' </summary>
    Property Contacto(Optional ByVal conn As MySql.Data.MySqlClient.MySqlConnection = Nothing) As contacto
        Get
            If _contacto Is Nothing Then
                _contacto = New contacto()
                If Me._contacto_id > 0 Then
                    If Not conn Is Nothing Then
                        _contacto.FillBycontacto(Me._contacto_id, conn)
                    Else
                        ' With no connection argument, the session connection is used for the
                        ' one-time load.
                        _contacto.FillBycontacto(Me._contacto_id, ClsVariablesSesion.Instancia.getConn)

                    End If
                End If
            End If
            Return _contacto
        End Get
        Set(ByVal value As contacto)
            _contacto = value
        End Set
    End Property

    ''' <summary>
    ''' Column list shared by every SELECT here. Its columns carry the alias a, so any query using
    ''' it must name the table as "alerta a". The result columns still come back as id, mail and so
    ''' on, which are the names CargarFila reads.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.mail,a.telefono,a.contacto_id,a.alarma_id"
        End Get
    End Property

    ''' <summary>
    ''' Loads every row of alerta, with no filter and no ordering. The connection need not be open
    ''' beforehand, because the data adapter opens and closes it around Fill when it starts closed.
    ''' An empty table yields an empty list, never Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alerta)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of alerta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alerta a"
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, L)
            End With
            Return L
        End Using
    End Function
    Public Shared Function FillListByAlarma(ByVal alarma_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alerta)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of alerta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alerta a" & vbCrLf
                ' The alarm id is bound as a parameter rather than joined into the SQL text. An
                ' alarm with no alerts gives an empty list.
                .CommandText &= "WHERE alarma_id = ?alarma_id"
                .Parameters.AddWithValue("?alarma_id", alarma_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, L)
            End With
            Return L
        End Using
    End Function

    ''' <summary>
    ''' Appends one new alerta per row to Lista, in the order the rows came back. Lista is only
    ''' added to, never cleared, so any existing items stay ahead of the new ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alerta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New alerta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the five columns into O by name, so the row must contain all of them, as CAMPOS
    ''' provides. A DBNull becomes Nothing, which for these Integer properties is 0. A NULL
    ''' contacto_id or alarma_id therefore reads later as having no related row.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alerta)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = Nothing
        End If
        If Fila.Item("mail") IsNot DBNull.Value Then
            O.mail = Fila.Item("mail")
        Else
            O.mail = Nothing
        End If
        If Fila.Item("telefono") IsNot DBNull.Value Then
            O.telefono = Fila.Item("telefono")
        Else
            O.telefono = Nothing
        End If
        If Fila.Item("contacto_id") IsNot DBNull.Value Then
            O.contacto_id = Fila.Item("contacto_id")
        Else
            O.contacto_id = Nothing
        End If
        If Fila.Item("alarma_id") IsNot DBNull.Value Then
            O.alarma_id = Fila.Item("alarma_id")
        Else
            O.alarma_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills this instance from the row with the given id through CargarFila. If no row matches,
    ''' nothing is assigned and no error is raised, so the object keeps whatever values it had
    ''' before the call.
    ''' </summary>
    Public Sub FillByalerta(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alerta a WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Dr As DataRow = Dt.Rows(0)
                    CargarFila(Dr, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the four data columns without id, then stores the key reported by LastInsertedId in
    ''' id and returns it. The connection is opened if needed and is left open. Without a caller
    ''' transaction, one is begun here and then committed or rolled back here. When the caller
    ''' passes one, this method neither commits nor rolls it back, and that stays the caller's job.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim Par As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran2 As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran2 = _Conexion.BeginTransaction()
            Else
                Tran2 = _tran
            End If
            With Cmd
                .Transaction = Tran2
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO alerta (mail,telefono,contacto_id,alarma_id) VALUES (?mail,?telefono,?contacto_id,?alarma_id)"
                    Par = .Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.mail
                    Par = .Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.telefono
                    Par = .Parameters.Add("?contacto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.contacto_id
                    Par = .Parameters.Add("?alarma_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    ' Only a transaction begun in this method is rolled back. The error is then
                    ' rethrown as a plain Exception carrying only the original message, so callers
                    ' cannot catch MySqlException specifically.
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Reached only after ExecuteNonQuery succeeded, because every failure path above
                ' throws.
                Me.id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Overwrites all four data columns of the row whose key equals id. Connection and transaction
    ''' handling are the same as in Insert.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Par As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran2 As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran2 = _Conexion.BeginTransaction()
            Else
                Tran2 = _tran
            End If
            With Cmd
                .Transaction = Tran2
                .Connection = _Conexion
                Try
                    .CommandText = "UPDATE alerta SET mail=?mail,telefono=?telefono,contacto_id=?contacto_id,alarma_id=?alarma_id WHERE id=?id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.id
                    Par = .Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.mail
                    Par = .Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.telefono
                    Par = .Parameters.Add("?contacto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.contacto_id
                    Par = .Parameters.Add("?alarma_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' True is returned whenever no exception occurs. That includes the case where no
                ' row has this id and nothing changed, because affected rows are never checked.
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Insert-or-update in one statement. With id 0 the key is sent as NULL, so the server
    ''' generates one and a new row is added. With a nonzero id, that row is inserted, or, if the
    ''' key already exists, its four data columns are updated. Connection and transaction handling
    ''' match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim Par As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran2 As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran2 = _Conexion.BeginTransaction()
            Else
                Tran2 = _tran
            End If
            With Cmd
                .Transaction = Tran2
                .Connection = _Conexion
                Try
                    .CommandText = "INSERT INTO alerta (id,mail,telefono,contacto_id,alarma_id) VALUES (?id,?mail,?telefono,?contacto_id,?alarma_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE mail=?mail,telefono=?telefono,contacto_id=?contacto_id,alarma_id=?alarma_id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    ' For an Integer, comparing with Nothing is the same test as comparing with 0.
                    If Me.id = Nothing Then
                        Par.Value = DBNull.Value
                    Else
                        Par.Value = Me.id
                    End If
                    Par = .Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.mail
                    Par = .Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.Int16, 4)
                    Par.Value = Me.telefono
                    Par = .Parameters.Add("?contacto_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.contacto_id
                    Par = .Parameters.Add("?alarma_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Only a positive LastInsertedId replaces id, so a result of 0 leaves the current
                ' id untouched. For example, a new object with id 0 whose row receives key 57 ends
                ' with id = 57 and the method returns 57.
                If .LastInsertedId > 0 Then
                    Me.id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id, under the same connection and transaction rules as
    ''' Insert. The object keeps all its values, including id, after the delete.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Par As New MySql.Data.MySqlClient.MySqlParameter()
        Dim Tran2 As MySql.Data.MySqlClient.MySqlTransaction
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand()
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran2 = _Conexion.BeginTransaction()
            Else
                Tran2 = _tran
            End If
            With Cmd
                .Transaction = Tran2
                .Connection = _Conexion
                Try
                    .CommandText = "DELETE FROM alerta WHERE id=?id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' True whenever no exception occurs, even if no row matched id.
                Return True
            End With
        End Using
    End Function

End Class
