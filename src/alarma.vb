' Maps rows of the MySQL table alarma to objects and writes them back. Reads run a SELECT built
' from CAMPOS, fill a DataTable and pass each row to CargarFila, which turns NULL columns into
' default values. Related objects and lists load lazily on their first read, using the connection
' passed in or the session connection, and stay cached in the private fields. Insert, Update,
' InsertUpdate and Delete share one pattern: open the connection if it is closed, then use the
' caller's transaction or start their own, and commit or roll back only a transaction they
' started. The write methods send empty text, a zero valor and the 1900-01-01 date as NULL, which
' is the reverse of the defaults CargarFila gives on read.
Imports MySql.Data.MySqlClient
Public Class alarma

    Private _id As Integer
    Private _descripcion As String
    Private _mensaje As String
    Private _activo As Integer
    Private _equipo_vehiculo_id As Integer
    Private _nro_evento As Integer
    ''' <summary>
    ''' The date 1900-01-01 00:00:00 here means "no date": it is the default from the constructor
    ''' and from CargarFila, and the write methods send it as NULL.
    ''' </summary>
    Private _procesado As Date
    Private _valor As Decimal
    Private _caracteristica_id As Integer
    ''' <summary>
    ''' Not read from or written to the database by this class. Only Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char

    ''' <summary>
    ''' Cache fields for the lazy properties below. Each stays Nothing until its property is first
    ''' read, or until a setter assigns it.
    ''' </summary>
    Private _Caracteristica As caracteristica
    Private _Equipo_vehiculo As equipo_vehiculo
    Private _alarma_zona As alarma_zona
    Private _AlarmaCaracteristica As alarma_caracteristica
    Private _lstAlarmaDetenido As List(Of alarma_detenido)
    Private _lstAlarmaHistorial As List(Of alarma_historial)
    Private _lstAlerta As List(Of alerta)
    Private _lstGeofence As List(Of geofence)

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property
    Public Property mensaje() As String
        Get
            Return _mensaje
        End Get
        Set(ByVal value As String)
            _mensaje = value
        End Set
    End Property
    Public Property activo() As Integer
        Get
            Return _activo
        End Get
        Set(ByVal value As Integer)
            _activo = value
        End Set
    End Property
    Public Property equipo_vehiculo_id() As Integer
        Get
            Return _equipo_vehiculo_id
        End Get
        Set(ByVal value As Integer)
            _equipo_vehiculo_id = value
        End Set
    End Property
    Public Property nro_evento() As Integer
        Get
            Return _nro_evento
        End Get
        Set(ByVal value As Integer)
            _nro_evento = value
        End Set
    End Property
    Public Property procesado() As Date
        Get
            Return _procesado
        End Get
        Set(ByVal value As Date)
            _procesado = value
        End Set
    End Property
    Public Property valor() As Decimal
        Get
            Return _valor
        End Get
        Set(ByVal value As Decimal)
            _valor = value
        End Set
    End Property
    Public Property caracteristica_id() As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(ByVal value As Integer)
            _caracteristica_id = value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' The first read builds an empty equipo_vehiculo and queries only when equipo_vehiculo_id is
    ''' above 0, so an id of 0 yields an unfilled object. The result is cached, and a later change
    ''' to equipo_vehiculo_id does not refresh it. Assign Nothing through the setter to force a
    ''' reload on the next read.
    ''' </summary>
    Public Property Equipo_vehiculo(Optional ByVal conn As MySqlConnection = Nothing) As equipo_vehiculo
        Get
            If _Equipo_vehiculo Is Nothing Then
                _Equipo_vehiculo = New equipo_vehiculo
                If _equipo_vehiculo_id > 0 Then
                    If conn IsNot Nothing Then
                        _Equipo_vehiculo.FillByequipo_vehiculo(_equipo_vehiculo_id, conn)
                    Else

                        ' With no connection argument, the shared connection from
                        ' ClsVariablesSesion is used. Every lazy property below follows this same
                        ' fallback.
                        _Equipo_vehiculo.FillByequipo_vehiculo(_equipo_vehiculo_id, ClsVariablesSesion.Instancia.getConn)

                    End If
                End If
            End If
            Return _Equipo_vehiculo
        End Get
        Set(ByVal value As equipo_vehiculo)
            _Equipo_vehiculo = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike Equipo_vehiculo and Caracteristica, there is no id guard here, so an unsaved alarma
    ''' with id 0 still runs FillByalarma with 0.
    ''' </summary>
    Public Property alarma_zona(Optional ByVal conn As MySqlConnection = Nothing) As alarma_zona
        Get

            If _alarma_zona Is Nothing Then
                _alarma_zona = New alarma_zona

                If conn IsNot Nothing Then
                    _alarma_zona.FillByalarma(id, conn)
                Else

                    _alarma_zona.FillByalarma(id, ClsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _alarma_zona
        End Get
        Set(ByVal value As alarma_zona)
            _alarma_zona = value
        End Set
    End Property

    Public Property Caracteristica(Optional ByVal conn As MySqlConnection = Nothing) As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                ' Same guard as Equipo_vehiculo: a caracteristica_id of 0 or less leaves an empty,
                ' unqueried caracteristica in the cache.
                If _caracteristica_id > 0 Then
                    If conn IsNot Nothing Then
                        _Caracteristica.FillBycaracteristica(_caracteristica_id, conn)
                    Else

                        _Caracteristica.FillBycaracteristica(_caracteristica_id, ClsVariablesSesion.Instancia.getConn)

                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(ByVal Value As caracteristica)
            _Caracteristica = Value
        End Set
    End Property
    ''' <summary>
    ''' FillListByAlarma is called on an instance here. The filled instance, not a returned list, is
    ''' what gets cached.
    ''' </summary>
    Public Property AlarmaCaracteristica(Optional ByVal conn As MySqlConnection = Nothing) As alarma_caracteristica
        Get
            If _AlarmaCaracteristica Is Nothing Then
                _AlarmaCaracteristica = New alarma_caracteristica
                If conn Is Nothing Then
                    _AlarmaCaracteristica.FillListByAlarma(id, ClsVariablesSesion.Instancia.getConn)
                Else
                    _AlarmaCaracteristica.FillListByAlarma(id, conn)
                End If
            End If
            Return _AlarmaCaracteristica
        End Get
        Set(ByVal Value As alarma_caracteristica)
            _AlarmaCaracteristica = Value
        End Set
    End Property

    Public Property lstAlarmaDetenido(Optional ByVal conn As MySqlConnection = Nothing) As List(Of alarma_detenido)
        Get
            If _lstAlarmaDetenido Is Nothing Then
                ' This empty list is immediately replaced by whatever FillListByAlarma returns, so
                ' the cache holds that returned object.
                _lstAlarmaDetenido = New List(Of alarma_detenido)

                If conn Is Nothing Then
                    _lstAlarmaDetenido = alarma_detenido.FillListByAlarma(id, ClsVariablesSesion.Instancia.getConn)
                Else
                    _lstAlarmaDetenido = alarma_detenido.FillListByAlarma(id, conn)
                End If
            End If
            Return _lstAlarmaDetenido
        End Get
        Set(ByVal Value As List(Of alarma_detenido))
            _lstAlarmaDetenido = Value
        End Set
    End Property

    ''' <summary>
    ''' Never queries the database. It only hands out an empty list on first read, or the list
    ''' assigned through the setter.
    ''' </summary>
    Public Property lstAlarmaHistorial As List(Of alarma_historial)
        Get
            If _lstAlarmaHistorial Is Nothing Then
                _lstAlarmaHistorial = New List(Of alarma_historial)

            End If
            Return _lstAlarmaHistorial
        End Get
        Set(ByVal value As List(Of alarma_historial))
            _lstAlarmaHistorial = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded on first read by alarma id with no id guard, so id 0 still queries. Later reads
    ''' return the cached list until the setter replaces it.
    ''' </summary>
    Public Property lstAlerta(Optional ByVal conn As MySqlConnection = Nothing) As List(Of alerta)
        Get
            If _lstAlerta Is Nothing Then
                _lstAlerta = New List(Of alerta)
                If Not conn Is Nothing Then
                    _lstAlerta = alerta.FillListByAlarma(id, conn)
                Else
                    _lstAlerta = alerta.FillListByAlarma(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstAlerta
        End Get
        Set(ByVal Value As List(Of alerta))
            _lstAlerta = Value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy pattern as lstAlerta, loading geofence rows for this alarma id on first read.
    ''' </summary>
    Public Property lstGeofence(Optional ByVal conn As MySqlConnection = Nothing) As List(Of geofence)
        Get
            If _lstGeofence Is Nothing Then
                _lstGeofence = New List(Of geofence)
                If Not conn Is Nothing Then
                    _lstGeofence = geofence.FillListByAlarma(id, conn)
                Else
                    _lstGeofence = geofence.FillListByAlarma(id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _lstGeofence
        End Get
        Set(ByVal Value As List(Of geofence))
            _lstGeofence = Value
        End Set
    End Property

#Region "CAMPOS & CONET"
    ''' <summary>
    ''' Column list shared by every SELECT in this class, each aliasing the table as a. CargarFila
    ''' reads the columns by these names, so a new column must be added both here and there.
    ''' </summary>
    Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.descripcion,a.mensaje,a.activo,a.equipo_vehiculo_id,a.nro_evento,a.procesado,a.valor,a.caracteristica_id"
        End Get
    End Property
#End Region

#Region "CONSTRUCTORES"
    ''' <summary>
    ''' These defaults equal the values the write methods send as NULL. A fresh object inserted
    ''' unchanged therefore stores NULL for descripcion, mensaje, procesado and valor.
    ''' </summary>
    Public Sub New()
        id = 0
        descripcion = ""
        mensaje = ""
        activo = 0
        equipo_vehiculo_id = 0
        nro_evento = 0
        ' The text is converted to Date by Visual Basic's implicit conversion. The write methods
        ' compare against the same literal, so both sides must keep the same value.
        procesado = "1900-01-01 00:00:00"
        valor = 0
        caracteristica_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields, including EstadoFila. The cached related objects and lists,
    ''' asuntoExtra and detalleExtra are not copied, so the clone loads its related data again on
    ''' first read.
    ''' </summary>
    Public Function Clone() As alarma
        Dim obj As New alarma
        With obj
            .id = id
            .descripcion = descripcion
            .mensaje = mensaje
            .activo = activo
            .equipo_vehiculo_id = equipo_vehiculo_id
            .nro_evento = nro_evento
            .procesado = procesado
            .valor = valor
            .caracteristica_id = caracteristica_id
            .EstadoFila = EstadoFila
        End With
        Return obj
    End Function
#End Region

#Region "********************************    Metodos de Llenado    ******************************************"
    ''' <summary>
    ''' Returns only rows with activo=1. The data adapter opens and closes the connection itself
    ''' when it is passed in closed.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alarma)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of alarma)
            With cmd
                ' There is no parameter in this query. The activo filter is fixed in the text.
                .CommandText = "SELECT " & CAMPOS.ToString() & " FROM alarma a WHERE activo=1"
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                alarma.CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Filters by vehicle equipment and activo=1. An id with no matching rows returns an empty
    ''' list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByEquipo_vehiculo(ByVal equipo_vehiculo_id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of alarma)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of alarma)
            With cmd
                .CommandText = "SELECT " & CAMPOS.ToString() & " FROM alarma a" & vbCrLf
                .CommandText &= "WHERE equipo_vehiculo_id = ?equipo_vehiculo_id AND activo=1"
                ' The value is sent as a parameter, not concatenated into the SQL text.
                .Parameters.AddWithValue("?equipo_vehiculo_id", equipo_vehiculo_id)
                .Connection = _Conexion
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                alarma.CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the list given by the caller and does not clear it first. An empty table leaves
    ''' the list as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New alarma
                alarma.CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes every mapped field of O. For each column, a NULL becomes the same default the
    ''' constructor uses, so loaded and new objects share one set of empty values.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = CStr(Fila("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Fila("mensaje") IsNot DBNull.Value Then
            O.mensaje = CStr(Fila("mensaje"))
        Else
            O.mensaje = ""
        End If
        If Fila("activo") IsNot DBNull.Value Then
            O.activo = CInt(Fila("activo"))
        Else
            O.activo = 0
        End If
        If Fila("equipo_vehiculo_id") IsNot DBNull.Value Then
            O.equipo_vehiculo_id = CInt(Fila("equipo_vehiculo_id"))
        Else
            O.equipo_vehiculo_id = 0
        End If
        If Fila("nro_evento") IsNot DBNull.Value Then
            O.nro_evento = CInt(Fila("nro_evento"))
        Else
            O.nro_evento = 0
        End If
        If Fila("procesado") IsNot DBNull.Value Then
            ' The value is turned into text and parsed back with the current culture's date rules.
            ' For example, a stored 2020-03-04 10:00 shows as its culture-formatted text and
            ' parses back to the same moment.
            O.procesado = Date.Parse(Fila("procesado").ToString)
        Else
            O.procesado = "1900-01-01 00:00:00"
        End If
        If Fila("valor") IsNot DBNull.Value Then
            O.valor = CDec(Fila("valor"))
        Else
            O.valor = 0
        End If
        If Fila("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = CInt(Fila("caracteristica_id"))
        Else
            O.caracteristica_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Fills this instance in place from the row with the given id, with no activo filter. If no
    ''' row matches, all fields keep their previous values, and no error is raised.
    ''' </summary>
    Public Sub FillByalarma(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS.ToString() & " FROM alarma a WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    ' Only the first row is used. Because id is the lookup key, at most one row is
                    ' expected.
                    alarma.CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
#End Region

#Region "METODOS DE ACTUALIZACION"
    ''' <summary>
    ''' The id column is omitted so that the database assigns it. After a successful insert, the new
    ''' id is stored in id and also returned.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            ' A closed connection is opened here and left open afterwards. Closing it is up to the
            ' caller.
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            ' Without a caller transaction, this method owns one and commits or rolls it back
            ' itself. With a caller transaction, committing is left to the caller, so several
            ' writes can be grouped.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO alarma (descripcion,mensaje,activo,equipo_vehiculo_id,nro_evento,procesado,valor,caracteristica_id) VALUES (?descripcion,?mensaje,?activo,?equipo_vehiculo_id,?nro_evento,?procesado,?valor,?caracteristica_id)"
                Parametro = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                ' An empty descripcion is stored as NULL. CargarFila reads NULL back as "", so the
                ' value survives a round trip.
                If descripcion = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = descripcion
                End If
                Parametro = cmd.Parameters.Add("?mensaje", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                If mensaje = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = mensaje
                End If
                ' activo, nro_evento and caracteristica_id are typed as unsigned 16-bit
                ' parameters, so negative values cannot be represented.
                Parametro = cmd.Parameters.Add("?activo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = activo
                Parametro = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                Parametro.Value = equipo_vehiculo_id
                Parametro = cmd.Parameters.Add("?nro_evento", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = nro_evento
                Parametro = cmd.Parameters.Add("?procesado", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If procesado = "1900-01-01 00:00:00" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = procesado
                End If
                Parametro = cmd.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                ' A valor of 0 is stored as NULL. Reading it back yields 0 again through
                ' CargarFila.
                If valor = 0 Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = valor
                End If
                Parametro = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = caracteristica_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                ' Rethrows a plain Exception that carries only the message. The original exception
                ' type and stack trace are not kept.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is a Long, and it is narrowed to Integer when assigned to id.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every column of the row whose key equals id, using the same NULL rules as Insert.
    ''' It returns True whenever no exception occurs, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE alarma SET descripcion=?descripcion,mensaje=?mensaje,activo=?activo,equipo_vehiculo_id=?equipo_vehiculo_id,nro_evento=?nro_evento,procesado=?procesado,valor=?valor,caracteristica_id=?caracteristica_id WHERE id=?id"
                ' Parameters are added by name, so the order they are added in need not match
                ' their order in the SQL text.
                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = id
                Parametro = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If descripcion = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = descripcion
                End If
                Parametro = cmd.Parameters.Add("?mensaje", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                If mensaje = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = mensaje
                End If
                Parametro = cmd.Parameters.Add("?activo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = activo
                Parametro = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                Parametro.Value = equipo_vehiculo_id
                Parametro = cmd.Parameters.Add("?nro_evento", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = nro_evento
                Parametro = cmd.Parameters.Add("?procesado", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If procesado = "1900-01-01 00:00:00" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = procesado
                End If
                Parametro = cmd.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                If valor = 0 Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = valor
                End If
                Parametro = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = caracteristica_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function


    ''' <summary>
    ''' An upsert. With id 0, the id is sent as NULL so the database generates a new key and
    ''' inserts. With a nonzero id, the row is inserted with that key, or, if the key already
    ''' exists, its other columns are updated.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Integer
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO alarma (id,descripcion,mensaje,activo,equipo_vehiculo_id,nro_evento,procesado,valor,caracteristica_id) VALUES (?id,?descripcion,?mensaje,?activo,?equipo_vehiculo_id,?nro_evento,?procesado,?valor,?caracteristica_id)" & vbCrLf & _
" ON DUPLICATE KEY UPDATE descripcion=?descripcion,mensaje=?mensaje,activo=?activo,equipo_vehiculo_id=?equipo_vehiculo_id,nro_evento=?nro_evento,procesado=?procesado,valor=?valor,caracteristica_id=?caracteristica_id"

                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' Sending NULL rather than 0 lets the key column assign a fresh value for a new
                ' record.
                If id = 0 Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = id
                End If
                Parametro = cmd.Parameters.Add("?descripcion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If descripcion = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = descripcion
                End If
                Parametro = cmd.Parameters.Add("?mensaje", MySql.Data.MySqlClient.MySqlDbType.VarChar, 250)
                If mensaje = "" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = mensaje
                End If
                Parametro = cmd.Parameters.Add("?activo", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = activo
                Parametro = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                Parametro.Value = equipo_vehiculo_id
                Parametro = cmd.Parameters.Add("?nro_evento", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = nro_evento
                Parametro = cmd.Parameters.Add("?procesado", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If procesado = "1900-01-01 00:00:00" Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = procesado
                End If
                Parametro = cmd.Parameters.Add("?valor", MySql.Data.MySqlClient.MySqlDbType.Decimal, 7)
                If valor = 0 Then
                    Parametro.Value = System.DBNull.Value
                Else
                    Parametro.Value = valor
                End If
                Parametro = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                Parametro.Value = caracteristica_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' The id is replaced only when the reported value is above 0, so a reported 0 leaves
            ' the current id in place. The method still returns the raw reported value.
            If cmd.LastInsertedId > 0 Then
                id = cmd.LastInsertedId
            End If
            Return cmd.LastInsertedId
        End Using
    End Function


    ''' <summary>
    ''' Deletes the row whose key equals id. It returns True whenever no exception occurs, including
    ''' when no row matched. This object's fields and caches are left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim Parametro As New MySql.Data.MySqlClient.MySqlParameter
        Dim tran As MySql.Data.MySqlClient.MySqlTransaction
        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' Only the alarma row itself is deleted here. Rows of the related lists are not
                ' removed by this method.
                cmd.CommandText = "DELETE FROM alarma WHERE id=?id"
                Parametro = cmd.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                Parametro.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region

    ''' <summary>
    ''' An in-memory value only. It is not in CAMPOS, not read or written by any query here, and not
    ''' copied by Clone.
    ''' </summary>
    Private _asuntoExtra As String
    Public Property asuntoExtra As String
        Get
            Return _asuntoExtra
        End Get
        Set(value As String)
            _asuntoExtra = value
        End Set
    End Property
    ''' <summary>
    ''' Like asuntoExtra, it exists only on this object and is never persisted or cloned by this
    ''' class.
    ''' </summary>
    Private _detalleExtra As String
    Public Property detalleExtra As String
        Get
            Return _detalleExtra
        End Get
        Set(value As String)
            _detalleExtra = value
        End Set
    End Property
End Class
