''' <summary>
''' Clase que se mapea a la tabla alarma_zona_punto
''' </summary>
Public Class alarma_zona_punto
    ''' <summary>
    ''' Assigning Nothing to an Integer stores 0, so a new object has id 0 and alarma_zona_id 0. It
    ''' also skips the lazy load in Alarma_zona.
    ''' </summary>
    Public Sub New()
        Me.id = Nothing
        Me.punto = Nothing
        Me.alarma_zona_id = Nothing
    End Sub
    ''' <summary>
    ''' EstadoFila is copied too, but no query in this class reads or writes it. The cached
    ''' Alarma_zona is not copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As alarma_zona_punto
        Dim O As New alarma_zona_punto()
        With O
            .id = Me.id
            .punto = Me.punto
            .alarma_zona_id = Me.alarma_zona_id
            .EstadoFila = Me.EstadoFila
        End With
        Return O
    End Function

    Private _id As Integer
    Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Private _punto As punto
    Property punto() As punto
        Get
            Return _punto
        End Get
        Set(ByVal value As punto)
            _punto = value
        End Set
    End Property

    Private _alarma_zona_id As Integer
    Property alarma_zona_id() As Integer
        Get
            Return _alarma_zona_id
        End Get
        Set(ByVal value As Integer)
            _alarma_zona_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on the first get and then cached. If alarma_zona_id changes later, the cache is not
    ''' reloaded. An id of 0 or less yields an empty alarma_zona and makes no database call.
    ''' </summary>
    Private _Alarma_zona As alarma_zona
    Property Alarma_zona() As alarma_zona
        Get
            If _Alarma_zona Is Nothing Then
                _Alarma_zona = New alarma_zona()
                ' Uses the session connection, not one passed by the caller, so this can run
                ' outside the caller's transaction.
                If Me._alarma_zona_id > 0 Then _Alarma_zona.FillByalarma_zona(Me._alarma_zona_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Alarma_zona
        End Get
        Set(ByVal value As alarma_zona)
            _Alarma_zona = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here aliases the table as "a", so these column names only work with that alias.
    ''' CargarFila reads the aliases latitud and longitud, so renaming them here breaks loading.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' X() and Y() split the stored spatial point into two numeric columns. X becomes
            ' latitud and Y becomes longitud, and CargarFila rebuilds the punto in that order.
            Return "a.id,X(a.punto) as latitud,Y(a.punto) as longitud,a.alarma_zona_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list when the table has no rows. A closed connection is opened and closed
    ''' again by the data adapter's Fill.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alarma_zona_punto)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of alarma_zona_punto)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona_punto a"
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
    ''' Empty list when the zone has no points. Rows come back in whatever order the server returns
    ''' them, as no ORDER BY is given.
    ''' </summary>
    Public Shared Function FillListByAlarma_zona(ByVal alarma_zona_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alarma_zona_punto)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of alarma_zona_punto)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona_punto a" & vbCrLf
                .CommandText &= "WHERE alarma_zona_id = ?alarma_zona_id"
                .Parameters.AddWithValue("?alarma_zona_id", alarma_zona_id)
                .Connection = _Conexion
                Dim Da As New MySql.Data.MySqlClient.MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, L)
            End With
            Return L
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_zona_punto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New alarma_zona_punto
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A NULL id or alarma_zona_id becomes 0, the same value as "no row".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_zona_punto)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = Nothing
        End If
        ' A punto is built only when both coordinates are present. If either is NULL, punto stays
        ' Nothing.
        If Fila.Item("latitud") IsNot DBNull.Value And Fila.Item("longitud") IsNot DBNull.Value Then
            O.punto = New punto(Fila.Item("latitud"), Fila.Item("longitud"))
        Else
            O.punto = Nothing
        End If
        If Fila.Item("alarma_zona_id") IsNot DBNull.Value Then
            O.alarma_zona_id = Fila.Item("alarma_zona_id")
        Else
            O.alarma_zona_id = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads into this instance. If no row matches, every field keeps its previous value, so check
    ''' id afterwards to see whether the load succeeded.
    ''' </summary>
    Public Sub FillByalarma_zona_punto(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona_punto a WHERE id=?id"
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
    ''' Without _tran, this opens its own transaction and commits or rolls it back. With _tran, the
    ''' caller must commit or roll back. A closed connection is opened and left open.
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
                    .CommandText = "INSERT INTO alarma_zona_punto (punto,alarma_zona_id) VALUES (?punto,?alarma_zona_id)"
                    Par = .Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.Geometry)
                    Par.Value = New MySql.Data.Types.MySqlGeometry(Me.punto.latitud, Me.punto.longitud)
                    Par = .Parameters.Add("?alarma_zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_zona_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' Read after the commit. The generated key arrives as a 64-bit value and is
                ' narrowed to Integer.
                Me.id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row matches id, because the
    ''' affected-row count is ignored.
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
                    .CommandText = "UPDATE alarma_zona_punto SET punto=?punto,alarma_zona_id=?alarma_zona_id WHERE id=?id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.id
                    Par = .Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.Geometry)
                    Par.Value = New MySql.Data.Types.MySqlGeometry(Me.punto.latitud, Me.punto.longitud)
                    Par = .Parameters.Add("?alarma_zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_zona_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Upsert. With id 0, the id is sent as NULL so the table generates a new key. With any other
    ''' id, a row that has that key is updated in place.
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
                    .CommandText = "INSERT INTO alarma_zona_punto (id,punto,alarma_zona_id) VALUES (?id,?punto,?alarma_zona_id)" & vbCrLf &
                                   " ON DUPLICATE KEY UPDATE punto=?punto,alarma_zona_id=?alarma_zona_id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    If Me.id = Nothing Then
                        Par.Value = DBNull.Value
                    Else
                        Par.Value = Me.id
                    End If
                    Par = .Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.Geometry)
                    Par.Value = New MySql.Data.Types.MySqlGeometry(Me.punto.latitud, Me.punto.longitud)
                    Par = .Parameters.Add("?alarma_zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_zona_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' id is overwritten only when the driver reports a positive generated key, so an
                ' update keeps the current id. The return value can then be 0.
                If .LastInsertedId > 0 Then
                    Me.id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns True even when no row had this id.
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
                    .CommandText = "DELETE FROM alarma_zona_punto WHERE id=?id"
                    Par = .Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        End Using
    End Function

End Class

''' <summary>
''' Clase que se mapea a la tabla alerta
''' </summary>
Public Class alerta
    ''' <summary>
    ''' All fields are Integer, so each starts at 0. A contacto_id or alarma_id of 0 makes the lazy
    ''' properties return empty objects without querying.
    ''' </summary>
    Public Sub New()
        Me.id = Nothing
        Me.mail = Nothing
        Me.telefono = Nothing
        Me.contacto_id = Nothing
        Me.alarma_id = Nothing
    End Sub
    ''' <summary>
    ''' The cached Alarma and Contacto objects are not copied, so the clone loads its own on first
    ''' access.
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
    ''' Written as Int16 by Insert, Update and InsertUpdate, so the value must stay within
    ''' -32768..32767.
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

    Private _contacto_id As Integer
    Property contacto_id() As Integer
        Get
            Return _contacto_id
        End Get
        Set(ByVal value As Integer)
            _contacto_id = value
        End Set
    End Property

    Private _alarma_id As Integer
    Property alarma_id() As Integer
        Get
            Return _alarma_id
        End Get
        Set(ByVal value As Integer)
            _alarma_id = value
        End Set
    End Property

    Private _EstadoFila As Char
    Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded once from the session connection and then cached. A later change to alarma_id does
    ''' not reload it.
    ''' </summary>
    Private _Alarma As alarma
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
                        ' With no connection given, this falls back to the session connection,
                        ' which may not be the one holding the caller's transaction.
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
    ''' Every SELECT aliases the table as "a". CargarFila reads these exact column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.mail,a.telefono,a.contacto_id,a.alarma_id"
        End Get
    End Property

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
    ''' <summary>
    ''' Empty list when the alarm has no alerts. No ORDER BY is given, so the order is the server's.
    ''' </summary>
    Public Shared Function FillListByAlarma(ByVal alarma_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alerta)
        Using Cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim L As New List(Of alerta)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alerta a" & vbCrLf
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
    ''' Each NULL column becomes 0. A NULL mail or telefono therefore cannot be told apart from 0.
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
    ''' Loads into this instance. If no row matches, the fields keep their previous values.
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
    ''' Without _tran, this uses and commits its own transaction. With _tran, committing is left to
    ''' the caller. The connection is opened if needed and not closed.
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
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' The generated key is read after the commit and narrowed from 64 bits to Integer.
                Me.id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' True whenever no exception occurs, even if id matched no row.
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
                Return True
            End With
        End Using
    End Function

    ''' <summary>
    ''' Upsert. id 0 is sent as NULL so a new key is generated. A nonzero id that already exists
    ''' updates that row's four columns.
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
                ' Keeps the current id when the row was updated rather than inserted. The returned
                ' value may then be 0.
                If .LastInsertedId > 0 Then
                    Me.id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' True even when no row had this id.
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
                Return True
            End With
        End Using
    End Function

End Class
