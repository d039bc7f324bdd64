''' <summary>
''' Clase que se mapea a la tabla alarma_zona_punto
''' </summary>
Public Class alarma_zona_punto
    ''' <summary>
    ''' Leaves id and alarma_zona_id at 0 and punto at Nothing, so a new object counts as unsaved.
    ''' InsertUpdate sends a 0 id as NULL, and the Alarma_zona getter does not load anything while
    ''' alarma_zona_id is 0.
    ''' </summary>
    Public Sub New()
        Me.id = Nothing
        Me.punto = Nothing
        Me.alarma_zona_id = Nothing
    End Sub
    ''' <summary>
    ''' Copies the three column values and EstadoFila but not the cached Alarma_zona object. The
    ''' copy therefore loads its own zone on first access. punto is assigned to the copy, not
    ''' rebuilt.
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

    ''' <summary>
    ''' EstadoFila is never written to or read from the database in this class; only Clone carries
    ''' it over.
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

    ''' <summary>
    ''' Cache behind the Alarma_zona property. Neither the alarma_zona_id setter nor
    ''' FillByalarma_zona_punto clears it, so once read it keeps the zone loaded for the id held at
    ''' that moment.
    ''' </summary>
    Private _Alarma_zona As alarma_zona
    Property Alarma_zona() As alarma_zona
        Get
            ' Loads lazily on first read through the session's getConn connection and then keeps
            ' the result. When alarma_zona_id is 0, for example after a NULL column, it caches and
            ' returns an empty alarma_zona, so callers get an object and never Nothing.
            If _Alarma_zona Is Nothing Then
                _Alarma_zona = New alarma_zona()
                If Me._alarma_zona_id > 0 Then _Alarma_zona.FillByalarma_zona(Me._alarma_zona_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Alarma_zona
        End Get
        Set(ByVal value As alarma_zona)
            _Alarma_zona = value
        End Set
    End Property

    ''' <summary>
    ''' Every column uses the alias "a", so each query built with this list must name the table
    ''' "alarma_zona_punto a". X() becomes latitud and Y() becomes longitud. This matches the
    ''' writes, which build MySqlGeometry with latitud as X and longitud as Y, so a point reads back
    ''' as it was saved.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,X(a.punto) as latitud,Y(a.punto) as longitud,a.alarma_zona_id"
        End Get
    End Property

    ''' <summary>
    ''' Returns every row of the table, unfiltered and in no stated order. An empty table gives an
    ''' empty list.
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
    ''' Same read as FillList, limited to one parent zone through a bound parameter. A zone with no
    ''' points gives an empty list.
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

    ''' <summary>
    ''' Fills Lista in place, one new object per row, in row order. Lista is not cleared first, so
    ''' existing entries stay ahead of the new ones.
    ''' </summary>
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
    ''' Maps one row onto O. A NULL id or alarma_zona_id becomes 0, since Nothing for Integer is 0.
    ''' punto is built only when both coordinates are non-NULL and is Nothing otherwise. Column
    ''' values are converted implicitly to the property types.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_zona_punto)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = Nothing
        End If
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
    ''' Loads the row with this id into the current object. When no row matches, no error is raised
    ''' and every field keeps its previous value. The cached Alarma_zona is not reset either way.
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
    ''' Inserts punto and alarma_zona_id and lets the server assign id, which is stored in Me.id and
    ''' returned. Update, InsertUpdate and Delete share this transaction rule. With no _tran, the
    ''' method opens the connection if needed and begins, commits or rolls back its own transaction.
    ''' With a caller's _tran, it only executes and leaves commit and rollback to the caller. Any
    ''' failure is rethrown as a plain Exception that carries only the original message.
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
                    ' The geometry comes from punto's latitud and longitud, so punto must be
                    ' assigned before the call.
                    Par.Value = New MySql.Data.Types.MySqlGeometry(Me.punto.latitud, Me.punto.longitud)
                    Par = .Parameters.Add("?alarma_zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                    Par.Value = Me.alarma_zona_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then Tran2.Commit()
                Catch ex As Exception
                    If _tran Is Nothing Then Tran2.Rollback()
                    Throw New Exception(ex.Message)
                End Try
                ' LastInsertedId is a Long; it is narrowed to Integer both here and in the return
                ' value.
                Me.id = .LastInsertedId
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Overwrites punto and alarma_zona_id on the row whose id is Me.id. The affected-row count is
    ''' ignored, so it returns True even when no row has that id; errors show up only as exceptions.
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
    ''' Upsert keyed on id. For example, a new object with id 0 sends id NULL; the server assigns,
    ''' say, 17, and Me.id becomes 17. Calling again with id 17 hits the duplicate key, and row 17's
    ''' punto and alarma_zona_id are updated instead.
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
                    ' Integer Nothing is 0, so this checks for an unsaved object. Sending NULL
                    ' lets the server choose the id, as Insert relies on.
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
                ' The guard keeps the existing Me.id when the driver reports 0. The return value
                ' is the raw reported id, so a 0 is not a failure; failures throw.
                If .LastInsertedId > 0 Then
                    Me.id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        End Using
    End Function

    ''' <summary>
    ''' Deletes only by Me.id; the object keeps all its values. True is returned even if no row
    ''' matched.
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
