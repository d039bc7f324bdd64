' Maps rows of the agenda_ruta MySQL table to objects and writes them back. Reads go through
' FillList, FillListByVehiculo or FillByagenda_ruta: each fills a DataTable and passes the rows to
' CargarFila, which sets the fields by column name. Writes go through Insert, Update, InsertUpdate
' and Delete. Each of these opens the connection if it is closed, then either joins the caller's
' transaction or starts, commits and rolls back one of its own. The date 1900-01-01 is put in
' place of a NULL date when reading, and the writers turn it back into NULL for fin only. The
' related vehiculo is loaded lazily through the session connection the first time Vehiculo is
' read.
Imports MySql.Data.MySqlClient
Public Class agenda_ruta
    ''' <summary>
    ''' Key of the row; stays 0 until a read, Insert or InsertUpdate sets it, and Update and Delete
    ''' match on it.
    ''' </summary>
    Private _id As Integer
    ''' <summary>
    ''' Lunes to domingo hold one integer per weekday; CargarFila turns a NULL column into 0, so
    ''' NULL and 0 look the same here.
    ''' </summary>
    Private _lunes As Integer
    Private _martes As Integer
    Private _miercoles As Integer
    Private _jueves As Integer
    Private _viernes As Integer
    Private _sabado As Integer
    Private _domingo As Integer
    Private _turno As String
    Private _hora_generacion As Integer
    Private _inicio As Date
    Private _fin As Date
    Private _vehiculo_id As Integer
    ''' <summary>
    ''' Not read or written by any query here; only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the Vehiculo property; Clone does not copy it.
    ''' </summary>
    Private _Vehiculo As vehiculo
    ''' <summary>
    ''' Never loaded or saved by this class; it only holds whatever callers put into it.
    ''' </summary>
    Private _lstAgendaPunto As List(Of agenda_punto)

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
    Public Property lunes() As Integer
        Get
            Return _lunes
        End Get
        Set(value As Integer)
            _lunes = value
        End Set
    End Property
    Public Property martes() As Integer
        Get
            Return _martes
        End Get
        Set(value As Integer)
            _martes = value
        End Set
    End Property
    Public Property miercoles() As Integer
        Get
            Return _miercoles
        End Get
        Set(value As Integer)
            _miercoles = value
        End Set
    End Property
    Public Property jueves() As Integer
        Get
            Return _jueves
        End Get
        Set(value As Integer)
            _jueves = value
        End Set
    End Property
    Public Property viernes() As Integer
        Get
            Return _viernes
        End Get
        Set(value As Integer)
            _viernes = value
        End Set
    End Property
    Public Property sabado() As Integer
        Get
            Return _sabado
        End Get
        Set(value As Integer)
            _sabado = value
        End Set
    End Property
    Public Property domingo() As Integer
        Get
            Return _domingo
        End Get
        Set(value As Integer)
            _domingo = value
        End Set
    End Property
    Public Property turno() As String
        Get
            Return _turno
        End Get
        Set(value As String)
            _turno = value
        End Set
    End Property
    Public Property hora_generacion() As Integer
        Get
            Return _hora_generacion
        End Get
        Set(value As Integer)
            _hora_generacion = value
        End Set
    End Property
    Public Property inicio() As Date
        Get
            Return _inicio
        End Get
        Set(value As Date)
            _inicio = value
        End Set
    End Property
    Public Property fin() As Date
        Get
            Return _fin
        End Get
        Set(value As Date)
            _fin = value
        End Set
    End Property
    Public Property vehiculo_id() As Integer
        Get
            Return _vehiculo_id
        End Get
        Set(value As Integer)
            _vehiculo_id = value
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
    Public Property Vehiculo() As vehiculo
        Get
            ' The vehicle is created on the first read and cached. Later changes to vehiculo_id do
            ' not reload it unless the setter assigns a new object or Nothing.
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                ' With vehiculo_id 0, which is also what a NULL column gives, an empty vehiculo is
                ' returned and no query runs.
                If _vehiculo_id > 0 Then _Vehiculo.FillByvehiculo(_vehiculo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Vehiculo
        End Get
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
    End Property
    Public Property lstAgendaPunto() As List(Of agenda_punto)
        Get
            ' Never returns Nothing: a missing list is replaced by an empty one that stays
            ' attached to this object.
            If _lstAgendaPunto Is Nothing Then _lstAgendaPunto = New List(Of agenda_punto)
            Return _lstAgendaPunto
        End Get
        Set(value As List(Of agenda_punto))
            _lstAgendaPunto = value
        End Set
    End Property

    ''' <summary>
    ''' Every SELECT here must alias the table as "a", because these columns are qualified with it.
    ''' CargarFila reads the results by the unqualified column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.lunes,a.martes,a.miercoles,a.jueves,a.viernes,a.sabado," +
                    "a.domingo,a.turno,a.hora_generacion,a.inicio,a.fin,a.vehiculo_id"
        End Get
    End Property
    ''' <summary>
    ''' Gives every field a non-Nothing default, so a fresh object can be passed straight to Insert
    ''' or InsertUpdate.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.lunes = 0
        Me.martes = 0
        Me.miercoles = 0
        Me.jueves = 0
        Me.viernes = 0
        Me.sabado = 0
        Me.domingo = 0
        Me.turno = ""
        Me.hora_generacion = 0
        ' The string is converted implicitly to a Date. Both dates start as 1900-01-01 midnight,
        ' which the writers compare against when deciding whether to send NULL for fin.
        Me.inicio = "1900-01-01 00:00:00"
        Me.fin = "1900-01-01 00:00:00"
        Me.vehiculo_id = 0

    End Sub
    ''' <summary>
    ''' Copies only the scalar fields and EstadoFila. The clone's Vehiculo reloads lazily from
    ''' vehiculo_id on first read, and its lstAgendaPunto starts empty.
    ''' </summary>
    Public Function Clone() As agenda_ruta
        Dim O As New agenda_ruta
        With O
            .id = Me.id
            .lunes = Me.lunes
            .martes = Me.martes
            .miercoles = Me.miercoles
            .jueves = Me.jueves
            .viernes = Me.viernes
            .sabado = Me.sabado
            .domingo = Me.domingo
            .turno = Me.turno
            .hora_generacion = Me.hora_generacion
            .inicio = Me.inicio
            .fin = Me.fin
            .vehiculo_id = Me.vehiculo_id

            .EstadoFila = Me.EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Returns every row with no filter, or an empty list when the table is empty. The adapter
    ''' opens a closed connection for the fill and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList( _
        ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta)
        Using Comm As New MySqlCommand
            Dim ReturnList As New List(Of agenda_ruta)
            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM agenda_ruta a"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' The list is built only after the whole result is in the DataTable, so no reader
                ' stays open on the connection.
                CargarLista(Dt, ReturnList)
            End With
            Return ReturnList
        End Using
    End Function


    Public Shared Function FillListByVehiculo( _
        ByVal vehiculo_id As Integer, _
        ByRef _Conexion As MySqlConnection) As List(Of agenda_ruta)
        Using Comm As New MySqlCommand
            Dim ReturnList As New List(Of agenda_ruta)
            With Comm
                ' The line break keeps the alias "a" apart from WHERE. Without it the text would
                ' read "aWHERE" and the query would fail.
                .CommandText = "SELECT " + CAMPOS + " FROM agenda_ruta a" + vbNewLine

                .CommandText &= "WHERE vehiculo_id = ?vehiculo_id"
                ' The value goes in as a parameter, so vehiculo_id never becomes part of the SQL
                ' text.
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ReturnList)
            End With
            Return ReturnList
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list it is given and does not clear it. An empty table leaves the list
    ''' untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of agenda_ruta))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O = New agenda_ruta
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies one DataRow into an existing object. Each NULL becomes the field's default: 0 for the
    ''' integers, "" for turno, and 1900-01-01 for the dates. For example, a row with vehiculo_id
    ''' NULL gives vehiculo_id 0, so the Vehiculo getter later returns an empty vehiculo without
    ''' querying.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As agenda_ruta)
        With O
            If Fila("id") IsNot DBNull.Value Then
                .id = CInt(Fila("id"))
            Else
                ' Nothing assigned to an Integer is 0.
                .id = Nothing
            End If
            If Fila("lunes") IsNot DBNull.Value Then
                .lunes = CInt(Fila("lunes"))
            Else
                .lunes = Nothing
            End If
            If Fila("martes") IsNot DBNull.Value Then
                .martes = CInt(Fila("martes"))
            Else
                .martes = Nothing
            End If
            If Fila("miercoles") IsNot DBNull.Value Then
                .miercoles = CInt(Fila("miercoles"))
            Else
                .miercoles = Nothing
            End If
            If Fila("jueves") IsNot DBNull.Value Then
                .jueves = CInt(Fila("jueves"))
            Else
                .jueves = Nothing
            End If
            If Fila("viernes") IsNot DBNull.Value Then
                .viernes = CInt(Fila("viernes"))
            Else
                .viernes = Nothing
            End If
            If Fila("sabado") IsNot DBNull.Value Then
                .sabado = CInt(Fila("sabado"))
            Else
                .sabado = Nothing
            End If
            If Fila("domingo") IsNot DBNull.Value Then
                .domingo = CInt(Fila("domingo"))
            Else
                .domingo = Nothing
            End If
            If Fila("turno") IsNot DBNull.Value Then
                .turno = CStr(Fila("turno"))
            Else
                .turno = ""
            End If
            If Fila("hora_generacion") IsNot DBNull.Value Then
                .hora_generacion = CInt(Fila("hora_generacion"))
            Else
                .hora_generacion = Nothing
            End If
            If Fila("inicio") IsNot DBNull.Value Then
                ' The column value is formatted as text and parsed back with the current culture
                ' settings, instead of being cast to a Date directly.
                .inicio = Date.Parse((Fila("inicio").ToString))
            Else
                .inicio = "1900-01-01 00:00:00"
            End If
            If Fila("fin") IsNot DBNull.Value Then
                .fin = Date.Parse((Fila("fin").ToString))
            Else
                .fin = "1900-01-01 00:00:00"
            End If
            If Fila("vehiculo_id") IsNot DBNull.Value Then
                .vehiculo_id = CInt(Fila("vehiculo_id"))
            Else
                .vehiculo_id = Nothing
            End If

        End With
    End Sub
    ''' <summary>
    ''' Loads the row with the given Id into this object. If no row matches, every field keeps its
    ''' previous value, so callers cannot tell a miss from a hit by the fields alone. Only the first
    ''' row returned is used.
    ''' </summary>
    Public Sub FillByagenda_ruta(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Comm As New MySqlCommand
            With Comm
                .CommandText = "SELECT " + CAMPOS + " FROM agenda_ruta a WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then _
                    CargarFila(Dt.Rows(0), Me)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts this object as a new row without sending id, then stores the id the database reports
    ''' in Me.id and returns it. When the caller passes _tran, the caller owns the commit or
    ''' rollback, and the id is set before that commit.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _
                _Conexion.Open()
            ' Without an outer transaction, the insert runs in its own transaction and is
            ' committed right after ExecuteNonQuery.
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO " &
                "agenda_ruta (lunes,martes,miercoles,jueves,viernes,sabado," +
                "domingo,turno,hora_generacion,inicio,fin,vehiculo_id) VALUES (?lunes,?martes,?miercoles,?jueves,?viernes,?sabado," +
                "?domingo,?turno,?hora_generacion,?inicio,?fin,?vehiculo_id)"
                ' Parameter types and sizes are fixed here and do not come from the table
                ' definition; the same set is repeated in Update and InsertUpdate.
                param = comm.Parameters.Add("?lunes", MySqlDbType.Int16, 4)
                param.Value = Me.lunes
                param = comm.Parameters.Add("?martes", MySqlDbType.Int16, 4)
                param.Value = Me.martes
                param = comm.Parameters.Add("?miercoles", MySqlDbType.Int16, 4)
                param.Value = Me.miercoles
                param = comm.Parameters.Add("?jueves", MySqlDbType.Int16, 4)
                param.Value = Me.jueves
                param = comm.Parameters.Add("?viernes", MySqlDbType.Int16, 4)
                param.Value = Me.viernes
                param = comm.Parameters.Add("?sabado", MySqlDbType.Int16, 4)
                param.Value = Me.sabado
                param = comm.Parameters.Add("?domingo", MySqlDbType.Int16, 4)
                param.Value = Me.domingo
                param = comm.Parameters.Add("?turno", MySqlDbType.Enum, 0)
                param.Value = Me.turno
                param = comm.Parameters.Add("?hora_generacion", MySqlDbType.UInt16, 3)
                param.Value = Me.hora_generacion
                param = comm.Parameters.Add("?inicio", MySqlDbType.Date, 0)
                param.Value = Me.inicio
                param = comm.Parameters.Add("?fin", MySqlDbType.Date, 0)
                ' Only fin is sent as NULL when it still holds the 1900-01-01 default. Inicio is
                ' sent as is, so a default inicio is stored as that date.
                If Me.fin = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.fin
                End If
                param = comm.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id


                comm.ExecuteNonQuery()
                If _tran Is Nothing Then _
                Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _
                Tran.Rollback()
                ' A rollback happens only for a transaction this method started. The caller then
                ' gets a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the commit, from the same command that ran the INSERT.
            Me.id = CInt(comm.LastInsertedId)
            Return CInt(comm.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Writes every column of the row whose id equals Me.id. It returns True whenever no exception
    ''' is raised, including when no row matched, because the affected-row count is discarded.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _
                _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "UPDATE agenda_ruta SET " & _
                "lunes=?lunes,martes=?martes,miercoles=?miercoles,jueves=?jueves,viernes=?viernes,sabado=?sabado,domingo=?domingo," +
                "turno=?turno,hora_generacion=?hora_generacion," +
                "inicio=?inicio,fin=?fin,vehiculo_id=?vehiculo_id" +
                 " WHERE id=?id"
                ' ?id is added first but used last in the SQL. Parameters are bound by name, so
                ' the order they are added in does not matter.
                param = comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                param.Value = Me.id
                param = comm.Parameters.Add("?lunes", MySqlDbType.Int16, 4)
                param.Value = Me.lunes
                param = comm.Parameters.Add("?martes", MySqlDbType.Int16, 4)
                param.Value = Me.martes
                param = comm.Parameters.Add("?miercoles", MySqlDbType.Int16, 4)
                param.Value = Me.miercoles
                param = comm.Parameters.Add("?jueves", MySqlDbType.Int16, 4)
                param.Value = Me.jueves
                param = comm.Parameters.Add("?viernes", MySqlDbType.Int16, 4)
                param.Value = Me.viernes
                param = comm.Parameters.Add("?sabado", MySqlDbType.Int16, 4)
                param.Value = Me.sabado
                param = comm.Parameters.Add("?domingo", MySqlDbType.Int16, 4)
                param.Value = Me.domingo
                param = comm.Parameters.Add("?turno", MySqlDbType.Enum, 0)
                param.Value = Me.turno
                param = comm.Parameters.Add("?hora_generacion", MySqlDbType.UInt16, 3)
                param.Value = Me.hora_generacion
                param = comm.Parameters.Add("?inicio", MySqlDbType.Date, 0)
                param.Value = Me.inicio
                param = comm.Parameters.Add("?fin", MySqlDbType.Date, 0)
                ' The same fin rule as in Insert: the 1900-01-01 default goes out as NULL, and any
                ' other date is written as is.
                If Me.fin = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.fin
                End If
                param = comm.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id
                comm.ExecuteNonQuery()
                If _tran Is Nothing Then _
                Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _
                Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Inserts the row or, if the key already exists, updates it in one statement. Each named
    ''' parameter serves both the VALUES list and the UPDATE clause. The method returns the id the
    ''' driver reports, and it overwrites Me.id only when that value is positive.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _
                _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "INSERT INTO " &
                "agenda_ruta (id,lunes,martes,miercoles,jueves,viernes,sabado," +
                "domingo,turno,hora_generacion,inicio,fin,vehiculo_id) VALUES (?id,?lunes,?martes,?miercoles,?jueves,?viernes,?sabado," +
                "?domingo,?turno,?hora_generacion,?inicio,?fin,?vehiculo_id)" +
                vbNewLine +
                " ON DUPLICATE KEY UPDATE " &
                "lunes=?lunes,martes=?martes,miercoles=?miercoles,jueves=?jueves,viernes=?viernes,sabado=?sabado,domingo=?domingo," +
                "turno=?turno,hora_generacion=?hora_generacion," +
                "inicio=?inicio,fin=?fin,vehiculo_id=?vehiculo_id"

                param = comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database chooses the key. For example, a new
                ' object with id 0 inserts a row, and if the driver reports 57, Me.id becomes 57.
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If
                param = comm.Parameters.Add("?lunes", MySqlDbType.Int16, 4)
                param.Value = Me.lunes
                param = comm.Parameters.Add("?martes", MySqlDbType.Int16, 4)
                param.Value = Me.martes
                param = comm.Parameters.Add("?miercoles", MySqlDbType.Int16, 4)
                param.Value = Me.miercoles
                param = comm.Parameters.Add("?jueves", MySqlDbType.Int16, 4)
                param.Value = Me.jueves
                param = comm.Parameters.Add("?viernes", MySqlDbType.Int16, 4)
                param.Value = Me.viernes
                param = comm.Parameters.Add("?sabado", MySqlDbType.Int16, 4)
                param.Value = Me.sabado
                param = comm.Parameters.Add("?domingo", MySqlDbType.Int16, 4)
                param.Value = Me.domingo
                param = comm.Parameters.Add("?turno", MySqlDbType.Enum, 0)
                param.Value = Me.turno
                param = comm.Parameters.Add("?hora_generacion", MySqlDbType.UInt16, 3)
                param.Value = Me.hora_generacion
                param = comm.Parameters.Add("?inicio", MySqlDbType.Date, 0)
                param.Value = Me.inicio
                param = comm.Parameters.Add("?fin", MySqlDbType.Date, 0)
                ' The same fin rule as in Insert and Update: the 1900-01-01 default becomes NULL.
                If Me.fin = "1900-01-01 00:00:00" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.fin
                End If
                param = comm.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id

                comm.ExecuteNonQuery()
                If _tran Is Nothing Then _
                Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _
                Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' When the driver reports 0, Me.id keeps its current value; for example, an object
            ' with id 12 keeps 12 even though the method then returns 0.
            If comm.LastInsertedId > 0 Then Me.id = CInt(comm.LastInsertedId)
            Return CInt(comm.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes the row whose id equals Me.id and returns True unless an exception is raised. Me.id
    ''' and the other fields are left as they were, so calling Insert afterwards creates a new row.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _
                _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            comm.Transaction = Tran
            comm.Connection = _Conexion
            Try
                comm.CommandText = "DELETE FROM agenda_ruta WHERE id=?id"
                ' With Me.id 0 the statement runs and commits like any other; only a row whose id
                ' is 0 could be deleted.
                param = comm.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                param.Value = Me.id
                comm.ExecuteNonQuery()
                ' As in the other writers, the commit happens here only when this method started
                ' the transaction. Otherwise the deletion stays pending in the caller's
                ' transaction.
                If _tran Is Nothing Then _
                Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then _
                Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
