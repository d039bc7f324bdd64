''' <summary>
''' Holds one equipo_vehiculo row, which links an equipo to a vehiculo with its dates, serie,
''' intervalo and consumo, and maps it to and from the MySQL table of the same name. Reads build a
''' SELECT from CAMPOS, fill a DataTable and pass each row to CargarFila, which turns NULL columns
''' into 0, empty text or the 1900-01-01 date. Insert, Update, InsertUpdate and Delete each open the
''' connection if it is closed, then either join the caller's transaction or run and finish their
''' own. Equipo, Vehiculo, Chip, lstChip and UltimoPunto are loaded on first read and then cached in
''' their fields. Equipo and UltimoPunto are filled through a database connection, while Vehiculo,
''' Chip and lstChip are taken from the in-memory lists in ClsEnumerados. The v-prefixed read-only
''' properties read through these cached objects, so reading one can trigger a query.
''' </summary>
Public Class equipo_vehiculo
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Private _fechaalta As DateTime
    Public Property fechaalta() As DateTime
        Get
            Return _fechaalta
        End Get
        Set(ByVal value As DateTime)
            _fechaalta = value
        End Set
    End Property
    Private _fechabaja As DateTime
    Public Property fechabaja() As DateTime
        Get
            Return _fechabaja
        End Get
        Set(ByVal value As DateTime)
            _fechabaja = value
        End Set
    End Property
    Private _serie As String
    Public Property serie() As String
        Get
            Return _serie
        End Get
        Set(ByVal value As String)
            _serie = value
        End Set
    End Property
    Private _intervalo As Integer
    Public Property intervalo() As Integer
        Get
            Return _intervalo
        End Get
        Set(ByVal value As Integer)
            _intervalo = value
        End Set
    End Property
    Private _consumo As Integer
    Public Property consumo() As Integer
        Get
            Return _consumo
        End Get
        Set(ByVal value As Integer)
            _consumo = value
        End Set
    End Property
    Private _vehiculo_id As Integer
    Public Property vehiculo_id() As Integer
        Get
            Return _vehiculo_id
        End Get
        Set(ByVal value As Integer)
            _vehiculo_id = value
        End Set
    End Property
    Private _equipo_id As Integer
    Public Property equipo_id() As Integer
        Get
            Return _equipo_id
        End Get
        Set(ByVal value As Integer)
            _equipo_id = value
        End Set
    End Property
    Private _nivel As Integer
    Public Property nivel() As Integer
        Get
            Return _nivel
        End Get
        Set(ByVal value As Integer)
            _nivel = value
        End Set
    End Property
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property
    Private _Equipo As equipo
    ''' <summary>
    ''' Loads only once. The first read creates an equipo and, when equipo_id is positive, fills it
    ''' using _conn, or the session connection from ClsVariablesSesion if _conn is Nothing. Later
    ''' reads return the cached object whatever _conn is passed and even if equipo_id has changed
    ''' since, so assign Nothing to force a reload. With equipo_id 0 the result is an empty equipo,
    ''' never Nothing.
    ''' </summary>
    Public Property Equipo(Optional ByVal _conn As MySql.Data.MySqlClient.MySqlConnection = Nothing) As equipo
        Get
            If (_Equipo Is Nothing) Then
                _Equipo = New equipo
                If (equipo_id > 0) Then
                    If (_conn IsNot Nothing) Then
                        _Equipo.FillByequipo(_equipo_id, _conn)
                    Else
                        _Equipo.FillByequipo(_equipo_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return (_Equipo)
        End Get
        Set(value As equipo)
            _Equipo = value
        End Set
    End Property
    Private _Vehiculo As vehiculo
    ''' <summary>
    ''' Searched in the shared ClsEnumerados lstVehiculo list, not in the database, so a vehiculo
    ''' missing from that list yields an empty vehiculo. Whatever is returned, the empty one
    ''' included, is cached and is not refreshed when vehiculo_id later changes.
    ''' </summary>
    Public Property Vehiculo As vehiculo
        Get
            If (_Vehiculo Is Nothing) Then
                _Vehiculo = New vehiculo
                If (vehiculo_id > 0) Then
                    Dim queryReturn = From v In ClsEnumerados.Instancia.lstVehiculo Where v.id = vehiculo_id
                    ' Count and then First each walk the query over the list; if several entries
                    ' share the id, the first one in list order wins.
                    If (queryReturn.Count > 0) Then
                        _Vehiculo = queryReturn.First
                    End If
                End If
            End If
            Return (_Vehiculo)
        End Get
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
    End Property
    Private _Chip As chip
    ''' <summary>
    ''' Takes the first chip in ClsEnumerados lstChip whose equipo_vehiculo_id equals this row's id.
    ''' A row with id 0 gets an empty chip without any search. Use lstChip to see every match rather
    ''' than only the first.
    ''' </summary>
    Public Property Chip As chip
        Get
            If (_Chip Is Nothing) Then
                _Chip = New chip
                If (Me.id > 0) Then
                    Dim queryReturn = From c In ClsEnumerados.Instancia.lstChip Where c.equipo_vehiculo_id = Me.id
                    If (queryReturn.Count > 0) Then
                        _Chip = queryReturn.First
                    End If
                End If
            End If
            Return (_Chip)
        End Get
        Set(value As chip)
            _Chip = value
        End Set
    End Property
    Private _lstAlarma As List(Of alarma)
    Private _lstChip As List(Of chip)
    ''' <summary>
    ''' Unlike Chip, this has no id check, so for id 0 it gathers every cached chip whose
    ''' equipo_vehiculo_id is 0. The list is a snapshot taken on the first read; chips added to
    ''' ClsEnumerados afterwards appear only after the field is set to Nothing.
    ''' </summary>
    Public Property lstChip() As List(Of chip)
        Get
            If (_lstChip Is Nothing) Then
                _lstChip = New List(Of chip)
                _lstChip = (From c In ClsEnumerados.Instancia.lstChip Where c.equipo_vehiculo_id = Me.id).ToList
            End If
            Return _lstChip
        End Get
        Set(value As List(Of chip))
            _lstChip = value
        End Set
    End Property
    Private _lstHistorial As List(Of historial)
    ''' <summary>
    ''' Column list shared by every SELECT in this class. It needs the table aliased as e, and
    ''' CargarFila reads these same column names, so a column added here must also be read there and
    ''' written by the four write statements.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "e.id,e.fechaalta,e.fechabaja,e.serie,e.intervalo,e.consumo,e.vehiculo_id,e.equipo_id"
        End Get
    End Property
    Private _UltimoPunto As ultimo_punto
    ''' <summary>
    ''' Filled only through the session connection, never through a passed one, and only on the
    ''' first read. After the load, the loaded point's own nivel is set one lower than the value the
    ''' fill left in it. When nivel is 0 the getter returns an empty ultimo_punto.
    ''' </summary>
    Public Property UltimoPunto As ultimo_punto
        Get
            If (_UltimoPunto Is Nothing) Then
                _UltimoPunto = New ultimo_punto
                ' The Integer acts as a Boolean here: 0 skips the load, and any other value allows
                ' it, including the -1 that New stores.
                If (Me.nivel) Then
                    _UltimoPunto.FillByultimo_punto(Me.id, ClsVariablesSesion.Instancia.getConn)
                    _UltimoPunto.nivel -= 1
                End If
            End If
            Return _UltimoPunto
        End Get
        Set(value As ultimo_punto)
            _UltimoPunto = value
        End Set
    End Property
    ''' <summary>
    ''' These defaults match the ones CargarFila uses for NULL columns, so a new object and a row
    ''' read with all NULLs look the same. The 1900-01-01 date serves as the 'no date' marker, and
    ''' the write methods send NULL for fechabaja when it holds this value.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fechaalta = "1900-01-01 00:00:00"
        Me.fechabaja = "1900-01-01 00:00:00"
        Me.serie = ""
        Me.intervalo = 0
        Me.consumo = 0
        Me.vehiculo_id = 0
        Me.equipo_id = 0
        ' VB stores True in an Integer as -1, so every fresh object, including each one built by
        ' CargarLista, starts with nivel -1 and lets UltimoPunto load.
        Me.nivel = True
    End Sub
    ''' <summary>
    ''' Copies the stored columns and EstadoFila only. nivel keeps the -1 set by New, and the cached
    ''' Equipo, Vehiculo, Chip, lstChip and UltimoPunto are not copied, so the clone loads its own
    ''' on first read.
    ''' </summary>
    Public Function Clone() As equipo_vehiculo
        Dim Nuevo As New equipo_vehiculo
        With Nuevo
            .id = Me.id
            .fechaalta = Me.fechaalta
            .fechabaja = Me.fechabaja
            .serie = Me.serie
            .intervalo = Me.intervalo
            .consumo = Me.consumo
            .vehiculo_id = Me.vehiculo_id
            .equipo_id = Me.equipo_id
            .EstadoFila = Me.EstadoFila
        End With
        Return Nuevo
    End Function
    ''' <summary>
    ''' Returns every row of the table. The data adapter opens a closed connection for the fill and
    ''' restores its state afterwards, and an empty table gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of equipo_vehiculo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of equipo_vehiculo)
            With Comando
                .CommandText = ("SELECT " + equipo_vehiculo.CAMPOS + " FROM equipo_vehiculo e")
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return (Lista)
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, filtered on equipo_id through a bound parameter; an id with no rows
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function FillListByEquipo(ByVal equipo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of equipo_vehiculo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of equipo_vehiculo)
            With Comando
                .CommandText = ("SELECT " + equipo_vehiculo.CAMPOS + " FROM equipo_vehiculo e" & vbCrLf)
                .CommandText &= ("WHERE equipo_id = ?equipo_id")
                .Parameters.AddWithValue("?equipo_id", equipo_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return (Lista)
        End Using
    End Function
    ''' <summary>
    ''' Same flow as FillList, filtered on vehiculo_id; for example vehiculo_id 7 returns every link
    ''' ever made to that vehiculo, both open and closed ones, since fechabaja is not filtered.
    ''' </summary>
    Public Shared Function FillListByVehiculo(ByVal vehiculo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of equipo_vehiculo)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of equipo_vehiculo)
            With Comando
                .CommandText = ("SELECT " + equipo_vehiculo.CAMPOS + " FROM equipo_vehiculo e" & vbCrLf)
                .CommandText &= ("WHERE vehiculo_id = ?vehiculo_id")
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return (Lista)
        End Using
    End Function
    ''' <summary>
    ''' Adds one new object per row, in table order. Lista is appended to and never cleared, so a
    ''' caller that passes a list with items keeps them ahead of the new ones.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of equipo_vehiculo))
        If (Dt.Rows.Count > 0) Then
            For Each Fila As DataRow In Dt.Rows
                Dim o As New equipo_vehiculo
                CargarFila(Fila, o)
                Lista.Add(o)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies each CAMPOS column into O and replaces DBNull with the constructor's defaults. Dates
    ''' go through ToString and DateTime.Parse, so they round-trip through the current culture's
    ''' format. nivel and EstadoFila are not columns and stay as they were on O. A column missing
    ''' from the row makes the indexer throw, so Fila must come from a CAMPOS query.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As equipo_vehiculo)
        If (Fila("id") IsNot DBNull.Value) Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If (Fila("fechaalta") IsNot DBNull.Value) Then
            O.fechaalta = DateTime.Parse(Fila("fechaalta").ToString)
        Else
            O.fechaalta = "1900-01-01 00:00:00"
        End If
        If (Fila("fechabaja") IsNot DBNull.Value) Then
            O.fechabaja = DateTime.Parse(Fila("fechabaja").ToString)
        Else
            O.fechabaja = "1900-01-01 00:00:00"
        End If
        If (Fila("serie") IsNot DBNull.Value) Then
            O.serie = Fila("serie")
        Else
            O.serie = ""
        End If
        If (Fila("intervalo") IsNot DBNull.Value) Then
            O.intervalo = Fila("intervalo")
        Else
            O.intervalo = 0
        End If
        If (Fila("consumo") IsNot DBNull.Value) Then
            O.consumo = Fila("consumo")
        Else
            O.consumo = 0
        End If
        If (Fila("vehiculo_id") IsNot DBNull.Value) Then
            O.vehiculo_id = Fila("vehiculo_id")
        Else
            O.vehiculo_id = 0
        End If
        If (Fila("equipo_id") IsNot DBNull.Value) Then
            O.equipo_id = Fila("equipo_id")
        Else
            O.equipo_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills this object in place from the row with the given id. If no row matches, nothing
    ''' changes and the old values remain, and the caller gets no signal of the miss.
    ''' </summary>
    Public Sub FillByequipo_vehiculo(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            With Comando
                .CommandText = ("SELECT " + equipo_vehiculo.CAMPOS + " FROM equipo_vehiculo e WHERE id=?id")
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Adds a new row and copies the generated key into id. A closed _Conexion is opened first.
    ''' With _tran, nothing is rolled back here on failure, so the caller must roll back.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim mParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand
            ' Only opened here, never closed, so the connection stays open after the call whether
            ' it succeeds or fails.
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' si no me pasan transaccion creo una nueva y me hago cargo de commit y rollback
            If (_tran Is Nothing) Then
                Trans = _Conexion.BeginTransaction
            Else ' si la transaccion activa me la pasan ... 
                Trans = _tran
            End If
            myCmd.Transaction = Trans
            myCmd.Connection = _Conexion
            Try
                'asociamos el comando sql
                myCmd.CommandText = ("INSERT INTO equipo_vehiculo (fechaalta,fechabaja,serie,intervalo,consumo,vehiculo_id,equipo_id) VALUES (?fechaalta,?fechabaja,?serie,?intervalo,?consumo,?vehiculo_id,?equipo_id)")
                'vamos cargando cada parametro
                mParam = myCmd.Parameters.Add("?fechaalta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                mParam.Value = fechaalta
                mParam = myCmd.Parameters.Add("?fechabaja", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                ' Only fechabaja is turned into NULL. A fechaalta left at the 1900-01-01 marker is
                ' stored as that real date.
                If (fechabaja = "1900-01-01 00:00:00") Then
                    mParam.Value = DBNull.Value
                Else
                    mParam.Value = fechabaja
                End If
                mParam = myCmd.Parameters.Add("?serie", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                mParam.Value = serie
                mParam = myCmd.Parameters.Add("?intervalo", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                mParam.Value = intervalo
                mParam = myCmd.Parameters.Add("?consumo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                mParam.Value = consumo
                mParam = myCmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = vehiculo_id
                mParam = myCmd.Parameters.Add("?equipo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = equipo_id
                'ejecutamos
                myCmd.ExecuteNonQuery()
                'commiteamos SOLO si la transaccion no me la pasaron
                If (_tran Is Nothing) Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                'En caso de error, y si no me pasaron la transaccion capturo el error y hago el rollback
                If (_tran Is Nothing) Then
                    Trans.Rollback()
                End If
                ' The original exception is replaced by a plain Exception that carries only its
                ' message, so callers cannot catch MySqlException or read its error number from
                ' this method.
                Throw New Exception(ex.Message)
            Finally
            End Try
            'Devolvemos el ultimo Id Insertado
            id = myCmd.LastInsertedId
            ' The key comes from this command's own INSERT after the commit. Return converts it
            ' from Long to the Integer result, the same value just stored in id.
            Return myCmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Writes every column to the row whose key is id. It returns True whenever no exception is
    ''' raised, including when no row has that id, so with id 0 nothing is updated and True is still
    ''' returned.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim mParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' si no me pasan transaccion creo una nueva y me hago cargo de commit y rollback
            If (_tran Is Nothing) Then
                Trans = _Conexion.BeginTransaction
            Else ' si la transaccion activa me la pasan ... 
                Trans = _tran
            End If
            myCmd.Transaction = Trans
            myCmd.Connection = _Conexion
            Try
                'asociamos el comando sql
                myCmd.CommandText = ("UPDATE equipo_vehiculo SET fechaalta=?fechaalta,fechabaja=?fechabaja,serie=?serie,intervalo=?intervalo,consumo=?consumo,vehiculo_id=?vehiculo_id,equipo_id=?equipo_id WHERE id=?id")
                'vamos cargando cada parametro
                mParam = myCmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                ' The connector binds named parameters by name, so adding ?id before the others
                ' does not depend on its place in the SQL.
                mParam.Value = id
                mParam = myCmd.Parameters.Add("?fechaalta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                mParam.Value = fechaalta
                mParam = myCmd.Parameters.Add("?fechabaja", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                ' Same marker rule as Insert, so clearing fechabaja back to the 1900-01-01 value
                ' writes NULL over a stored end date.
                If (fechabaja = "1900-01-01 00:00:00") Then
                    mParam.Value = DBNull.Value
                Else
                    mParam.Value = fechabaja
                End If
                mParam = myCmd.Parameters.Add("?serie", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                mParam.Value = serie
                mParam = myCmd.Parameters.Add("?intervalo", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                mParam.Value = intervalo
                mParam = myCmd.Parameters.Add("?consumo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                mParam.Value = consumo
                mParam = myCmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = vehiculo_id
                mParam = myCmd.Parameters.Add("?equipo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = equipo_id
                'ejecutamos
                myCmd.ExecuteNonQuery()
                'commiteamos SOLO si la transaccion no me la pasaron
                If (_tran Is Nothing) Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                'En caso de error, y si no me pasaron la transaccion capturo el error y hago el rollback
                If (_tran Is Nothing) Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id. With id 0, ?id is sent as NULL, so the auto-increment column assigns a
    ''' new key. With a nonzero id, an existing row with that key gets every other column
    ''' overwritten; otherwise a new row is inserted with exactly that id. For example, id 0 inserts
    ''' and takes the new key, while id 42 rewrites row 42 if it exists.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim mParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' si no me pasan transaccion creo una nueva y me hago cargo de commit y rollback
            If (_tran Is Nothing) Then
                Trans = _Conexion.BeginTransaction
            Else ' si la transaccion activa me la pasan ... 
                Trans = _tran
            End If
            myCmd.Transaction = Trans
            myCmd.Connection = _Conexion
            Try
                'asociamos el comando sql
                myCmd.CommandText = ("INSERT INTO equipo_vehiculo (id,fechaalta,fechabaja,serie,intervalo,consumo,vehiculo_id,equipo_id) VALUES (?id,?fechaalta,?fechabaja,?serie,?intervalo,?consumo,?vehiculo_id,?equipo_id)" & vbCrLf & " ON DUPLICATE KEY UPDATE fechaalta=?fechaalta,fechabaja=?fechabaja,serie=?serie,intervalo=?intervalo,consumo=?consumo,vehiculo_id=?vehiculo_id,equipo_id=?equipo_id")
                'vamos cargando cada parametro
                mParam = myCmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                ' 0 stands for 'not saved yet'; sending it as NULL rather than 0 is what makes the
                ' server generate the key.
                If (id = 0) Then
                    mParam.Value = DBNull.Value
                Else
                    mParam.Value = id
                End If
                mParam = myCmd.Parameters.Add("?fechaalta", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                mParam.Value = fechaalta
                mParam = myCmd.Parameters.Add("?fechabaja", MySql.Data.MySqlClient.MySqlDbType.Date, 0)
                If (fechabaja = "1900-01-01 00:00:00") Then
                    mParam.Value = DBNull.Value
                Else
                    mParam.Value = fechabaja
                End If
                mParam = myCmd.Parameters.Add("?serie", MySql.Data.MySqlClient.MySqlDbType.VarChar, 30)
                mParam.Value = serie
                mParam = myCmd.Parameters.Add("?intervalo", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                mParam.Value = intervalo
                mParam = myCmd.Parameters.Add("?consumo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                mParam.Value = consumo
                mParam = myCmd.Parameters.Add("?vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = vehiculo_id
                mParam = myCmd.Parameters.Add("?equipo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                mParam.Value = equipo_id
                'ejecutamos
                myCmd.ExecuteNonQuery()
                'commiteamos SOLO si la transaccion no me la pasaron
                If (_tran Is Nothing) Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                'En caso de error, y si no me pasaron la transaccion capturo el error y hago el rollback
                If (_tran Is Nothing) Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            'Devolvemos el ultimo Id Insertado
            If (myCmd.LastInsertedId > 0) Then
                ' id is overwritten only when the provider reports a positive key, so when it does
                ' not, the object keeps the id the caller set.
                id = myCmd.LastInsertedId
            End If
            ' This is the raw reported key, so it can differ from id when the guard above kept the
            ' old value; read id afterwards to find the row.
            Return myCmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Deletes by id only and leaves rows in other tables, such as chip, untouched here. True is
    ''' returned even when no row had that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim mParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
        Using myCmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            ' si no me pasan transaccion creo una nueva y me hago cargo de commit y rollback
            If (_tran Is Nothing) Then
                Trans = _Conexion.BeginTransaction
            Else ' si la transaccion activa me la pasan ... 
                Trans = _tran
            End If
            myCmd.Transaction = Trans
            myCmd.Connection = _Conexion
            Try
                'asociamos el comando sql
                myCmd.CommandText = ("DELETE FROM equipo_vehiculo WHERE id=?id")
                'cargamos el parametro Id
                mParam = myCmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                ' This object's fields are not reset after the delete, so id still holds the
                ' removed key, and a later InsertUpdate would recreate a row with that same id.
                mParam.Value = id
                'ejecutamos
                myCmd.ExecuteNonQuery()
                'commiteamos SOLO si la transaccion no me la pasaron
                If (_tran Is Nothing) Then
                    Trans.Commit()
                End If
            Catch ex As Exception
                'En caso de error, y si no me pasaron la transaccion capturo el error y hago el rollback
                If (_tran Is Nothing) Then
                    Trans.Rollback()
                End If
                Throw New Exception(ex.Message)
            Finally
            End Try
            Return True
        End Using
    End Function

    Public ReadOnly Property vMarca As String
        Get
            ' Calls the Equipo getter with no connection, so the first read may query through the
            ' session connection.
            Return Me.Equipo().marca
        End Get
    End Property

    Public ReadOnly Property vDescripcion As String
        Get
            ' Shares the same cached equipo as vMarca, so both reflect one load.
            Return Me.Equipo.descripcion
        End Get
    End Property

    Public ReadOnly Property vChipEmpresa As String
        Get
            ' Goes through Chip, so it shows only the first chip found in the cached list, or the
            ' empty chip's empresa when id is 0.
            Return Me.Chip.empresa
        End Get
    End Property

    Public ReadOnly Property vChipNumero As String
        Get
            ' Same source as vChipEmpresa; both change only when the Chip field is reassigned.
            Return Me.Chip.numero
        End Get
    End Property
    ''' <summary>
    ''' Finds the row whose linked chip's imei matches Imei through SQL LIKE, so % and _ in the
    ''' argument act as wildcards. With several matches, LIMIT 1 without ORDER BY leaves the choice
    ''' of row to the server, and on no match the object is left unchanged.
    ''' </summary>
    Public Sub FillByImei(Imei As String, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            With Comando
                .CommandText = ("SELECT " + equipo_vehiculo.CAMPOS + " FROM equipo_vehiculo e " & vbCrLf)
                .CommandText &= ("JOIN chip c ON c.equipo_vehiculo_id=e.id" & vbCrLf)
                .CommandText &= (" WHERE c.imei LIKE ?imei LIMIT 1")
                .Connection = _Conexion
                .Parameters.AddWithValue("imei", Imei)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If (Dt.Rows.Count > 0) Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
End Class
