' Maps rows of the MySQL table equipo to and from equipo objects, and links each one to its
' equipo_vehiculo records. The shared FillList and the instance FillByequipo both run a SELECT
' over CAMPOS and pass every row through CargarFila. Insert, Update, InsertUpdate and Delete all
' follow one pattern: open the connection if needed, use the caller's transaction or start their
' own, commit or roll back only a transaction they started, and leave the connection open.
' vEquipoHabilitado reads the lazily loaded vehicle links.
Imports MySql.Data.MySqlClient
Public Class equipo
    Property id As Integer
    Property descripcion As String
    Property marca As String
    Property modelo As String
    Property tipo As String
    Property EstadoFila As Char
    ''' <summary>
    ''' Backing cache for lstEquipoVehiculo; Nothing means it has not been loaded yet.
    ''' </summary>
    Private _lstEquipoVehiculo As List(Of equipo_vehiculo)
    Public Property lstEquipoVehiculo As List(Of equipo_vehiculo)
        Get
            ' Loads only on first read, from the shared in-memory ClsEnumerados list and not from
            ' the database. The result is filtered by the id at that moment, so if id changes
            ' later the cached list still holds the old id's links.
            If _lstEquipoVehiculo Is Nothing Then
                _lstEquipoVehiculo = New List(Of equipo_vehiculo)
                _lstEquipoVehiculo = ClsEnumerados.Instancia.lstEquipoVehiculo.Where(Function(ev) ev.equipo_id = id).ToList
            End If
            Return _lstEquipoVehiculo
        End Get
        Set(value As List(Of equipo_vehiculo))
            _lstEquipoVehiculo = value
        End Set
    End Property
    Sub New()
        id = 0
        descripcion = ""
        marca = ""
        modelo = ""
        tipo = ""
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields; the clone's link cache starts as Nothing and loads on its own
    ''' first read.
    ''' </summary>
    Public Function Clone() As equipo
        Dim n As New equipo
        With n
            .id = id
            .descripcion = descripcion
            .marca = marca
            .modelo = modelo
            .tipo = tipo
            .EstadoFila = EstadoFila
        End With
        Return n
    End Function

#Region "llenado de listas con filtros"
    ''' <summary>
    ''' Column list that uses the alias e, so any query built with it must alias the table equipo as
    ''' e; CargarFila reads these same column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.descripcion,e.marca,e.modelo,e.tipo"
        End Get
    End Property

    ''' <summary>
    ''' Loads every row of equipo with no filter. The data adapter opens a closed connection for the
    ''' fill and closes it again, so the caller may pass the connection in either state.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of equipo)
        Using cmd = New MySqlCommand()
            Dim Lista As New List(Of equipo)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM equipo e"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of equipo))
        ' With no rows the list comes back empty rather than Nothing.
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New equipo
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As equipo)
        ' Database NULLs become defaults: a NULL id gives 0, and NULL text columns give "", which
        ' matches what the constructor sets.
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = Nothing
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = Fila("descripcion")
        Else
            O.descripcion = ""
        End If
        If Fila("marca") IsNot DBNull.Value Then
            O.marca = Fila("marca")
        Else
            O.marca = ""
        End If
        If Fila("modelo") IsNot DBNull.Value Then
            O.modelo = Fila("modelo")
        Else
            O.modelo = ""
        End If
        If Fila("tipo") IsNot DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If
    End Sub

    ''' <summary>
    ''' Fills the current instance from the row whose id matches. If no row matches, every field
    ''' keeps its previous value, and a link list already cached is not reloaded.
    ''' </summary>
    Public Sub FillByequipo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd = New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM equipo e WHERE id=?id"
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
#End Region

#Region "Metodos de insercion y edicion"
    ''' <summary>
    ''' Returns the new auto-increment id and also stores it in id. If _tran is Nothing, the method
    ''' commits its own transaction; otherwise the caller must commit or roll back.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using cmd As New MySqlCommand
            ' The connection must be open before BeginTransaction, so it is opened here. It is not
            ' closed afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then vTrans = _Conexion.BeginTransaction Else vTrans = _tran
            cmd.Transaction = vTrans
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO equipo (descripcion,marca,modelo,tipo) VALUES (?descripcion,?marca,?modelo,?tipo)"
                oParam = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                ' Empty descripcion, modelo and tipo are written as NULL, but marca is always sent
                ' as is, so an empty marca is stored as "" and not as NULL.
                If descripcion = "" Then oParam.Value = DBNull.Value Else oParam.Value = descripcion
                oParam = cmd.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                oParam.Value = marca
                oParam = cmd.Parameters.Add("?modelo", MySqlDbType.VarChar, 60)
                If modelo = "" Then oParam.Value = DBNull.Value Else oParam.Value = modelo
                ' Parameter sizes (80, 60, 60, 14) follow the column widths that the command
                ' declares for each text field.
                oParam = cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 14)
                If tipo = "" Then oParam.Value = DBNull.Value Else oParam.Value = tipo
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then vTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then vTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row has a matching id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then vTrans = _Conexion.BeginTransaction Else vTrans = _tran
            cmd.Transaction = vTrans
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE equipo SET descripcion=?descripcion,marca=?marca,modelo=?modelo,tipo=?tipo WHERE id=?id"
                oParam = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                oParam.Value = id
                oParam = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                If descripcion = "" Then oParam.Value = DBNull.Value Else oParam.Value = descripcion
                oParam = cmd.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                oParam.Value = marca
                oParam = cmd.Parameters.Add("?modelo", MySqlDbType.VarChar, 60)
                If modelo = "" Then oParam.Value = DBNull.Value Else oParam.Value = modelo
                oParam = cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 14)
                If tipo = "" Then oParam.Value = DBNull.Value Else oParam.Value = tipo
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then vTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then vTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts or overwrites in one statement. With id = 0, NULL is sent so the table generates the
    ''' key and a new row is always added. With a non-zero id, a row that already has that key is
    ''' updated in place.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim oParam As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then vTrans = _Conexion.BeginTransaction Else vTrans = _tran
            cmd.Transaction = vTrans
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO equipo (id,descripcion,marca,modelo,tipo) VALUES (?id,?descripcion,?marca,?modelo,?tipo)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE descripcion=?descripcion,marca=?marca,modelo=?modelo,tipo=?tipo"
                oParam = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                If id = 0 Then oParam.Value = DBNull.Value Else oParam.Value = id
                oParam = cmd.Parameters.Add("?descripcion", MySqlDbType.VarChar, 80)
                If descripcion = "" Then oParam.Value = DBNull.Value Else oParam.Value = descripcion
                oParam = cmd.Parameters.Add("?marca", MySqlDbType.VarChar, 60)
                oParam.Value = marca
                oParam = cmd.Parameters.Add("?modelo", MySqlDbType.VarChar, 60)
                If modelo = "" Then oParam.Value = DBNull.Value Else oParam.Value = modelo
                oParam = cmd.Parameters.Add("?tipo", MySqlDbType.VarChar, 14)
                If tipo = "" Then oParam.Value = DBNull.Value Else oParam.Value = tipo
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then vTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then vTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id. For example, after inserting with id 0
            ' the generated key is stored, while a value of 0 leaves the current id unchanged.
            If cmd.LastInsertedId > 0 Then
                Me.id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by the current id and returns True even if no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim oParam As New MySqlParameter
        Dim vTrans As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then vTrans = _Conexion.BeginTransaction Else vTrans = _tran
            cmd.Transaction = vTrans
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM equipo WHERE id=?id"
                oParam = cmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                oParam.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then vTrans.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then vTrans.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

    ''' <summary>
    ''' False when the equipment has no vehicle links, or when any link has fechabaja equal to
    ''' "1900-01-01"; True only when it has at least one link and none of them has that date.
    ''' </summary>
    Public ReadOnly Property vEquipoHabilitado As Boolean
        Get
            ' The plain Or evaluates both sides, so reading the list here always triggers the lazy
            ' load. For example, with two links, one of them dated "1900-01-01", Find returns that
            ' link and the result is False.
            If lstEquipoVehiculo.Find(Function(x) x.fechabaja = "1900-01-01") IsNot Nothing Or lstEquipoVehiculo.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

End Class
