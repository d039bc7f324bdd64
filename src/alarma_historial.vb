' Maps rows of the alarma_historial table to objects and writes them back through MySQL commands.
' Reads select the CAMPOS column list into a DataTable, and CargarLista or CargarFila turns each
' row into an object, using defaults for NULL columns. Insert, Update, InsertUpdate and Delete
' follow one pattern: they open the connection if it is closed, then use the caller's transaction
' or start their own, and commit or roll back only a transaction they started. On writes, the
' 1900-01-01 date and the empty string become NULL, mirroring the defaults used on reads. The
' Alarma property loads the related alarma record lazily and caches it.
Imports MySql.Data.MySqlClient
Imports System
Imports System.Collections.Generic
Imports System.Data

Public Class alarma_historial

    Private _id As Integer
    Private _fechahora As DateTime
    ''' <summary>
    ''' Stored in the table as a geometry column; it is read back through the latitud and longitud
    ''' columns that CAMPOS builds with X() and Y().
    ''' </summary>
    Private _punto As punto
    Private _velocidad As Decimal
    Private _curso As Integer
    Private _procesado As DateTime
    Private _ubicacion As String
    ''' <summary>
    ''' Unsigned, so CargarFila's CULng conversion throws on a negative database value instead of
    ''' storing it.
    ''' </summary>
    Private _distancia As UInt64
    Private _alarma_id As Integer
    ''' <summary>
    ''' Neither the constructor nor CargarFila sets this; among the shown members only Clone copies
    ''' it.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal value As DateTime)
            _fechahora = value
        End Set
    End Property

    Public Property punto() As punto
        Get
            Return _punto
        End Get
        Set(ByVal value As punto)
            _punto = value
        End Set
    End Property

    Public Property velocidad() As Decimal
        Get
            Return _velocidad
        End Get
        Set(ByVal value As Decimal)
            _velocidad = value
        End Set
    End Property

    Public Property curso() As Integer
        Get
            Return _curso
        End Get
        Set(ByVal value As Integer)
            _curso = value
        End Set
    End Property

    Public Property procesado() As DateTime
        Get
            Return _procesado
        End Get
        Set(ByVal value As DateTime)
            _procesado = value
        End Set
    End Property

    Public Property ubicacion() As String
        Get
            Return _ubicacion
        End Get
        Set(ByVal value As String)
            _ubicacion = value
        End Set
    End Property

    Public Property distancia() As UInt64
        Get
            Return _distancia
        End Get
        Set(ByVal value As UInt64)
            _distancia = value
        End Set
    End Property

    Public Property alarma_id() As Integer
        Get
            Return _alarma_id
        End Get
        Set(ByVal value As Integer)
            _alarma_id = value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    ''' <summary>
    ''' Cache behind the Alarma property; Nothing means the related record has not been loaded yet.
    ''' </summary>
    Private _Alarma As alarma
    ''' <summary>
    ''' Loads the related alarma on first access only and returns the cached object afterwards, so
    ''' the conn argument matters only on that first call. If alarma_id is 0 or negative, it returns
    ''' an empty alarma without querying. The cached object is kept even if alarma_id changes later.
    ''' </summary>
    Public Property Alarma(Optional ByVal conn As MySqlConnection = Nothing) As alarma
        Get
            If _Alarma Is Nothing Then
                _Alarma = New alarma
                If _alarma_id > 0 Then
                    If conn IsNot Nothing Then
                        _Alarma.FillByalarma(_alarma_id, conn)
                    Else
                        ' Without an explicit connection, it falls back to the session's shared
                        ' connection.
                        _Alarma.FillByalarma(_alarma_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _Alarma
        End Get
        Set(ByVal value As alarma)
            _Alarma = value
        End Set
    End Property

    ''' <summary>
    ''' Every query built from this must alias the table as "a". X() and Y() split the point into
    ''' latitud and longitud, which are the column names CargarFila expects, so renaming either side
    ''' breaks loading.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.id,a.fechahora,X(a.punto) as latitud,Y(a.punto) as longitud,a.velocidad,a.curso,a.procesado,a.ubicacion,a.distancia,a.alarma_id"
        End Get
    End Property

    ''' <summary>
    ''' 1900-01-01 is the "no date" marker: CargarFila assigns it for NULL dates, and the write
    ''' methods turn it back into NULL. Since punto starts as Nothing, it must be set before Insert,
    ''' Update or InsertUpdate, which build the point text from it.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.fechahora = CDate("1900-01-01 00:00:00")
        Me.punto = Nothing
        Me.velocidad = 0
        Me.curso = 0
        Me.procesado = CDate("1900-01-01 00:00:00")
        Me.ubicacion = ""
        Me.distancia = 0
        Me.alarma_id = 0
    End Sub

    ''' <summary>
    ''' Copies the stored columns plus EstadoFila but not the cached Alarma, so the copy reloads the
    ''' related alarma on first access.
    ''' </summary>
    Public Function Clone() As alarma_historial
        Dim o As New alarma_historial
        With o
            .id = Me.id
            .fechahora = Me.fechahora
            .punto = Me.punto
            .velocidad = Me.velocidad
            .curso = Me.curso
            .procesado = Me.procesado
            .ubicacion = Me.ubicacion
            .distancia = Me.distancia
            .alarma_id = Me.alarma_id
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

#Region "Metodos Generador"

    ''' <summary>
    ''' Returns every row without filtering; an empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of alarma_historial)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of alarma_historial)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_historial a"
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
    ''' Returns only the history rows of one alarm, passing the id as a parameter rather than
    ''' concatenating it into the SQL.
    ''' </summary>
    Public Shared Function FillListByAlarma(ByVal alarma_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of alarma_historial)
        Using cmd As New MySqlCommand
            Dim Lista As New List(Of alarma_historial)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_historial a" & vbCrLf
                .CommandText &= "WHERE alarma_id = ?alarma_id"
                .Parameters.AddWithValue("?alarma_id", alarma_id)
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
    ''' Appends to the list it is given, so any items already in it are kept; the Count check just
    ''' skips the loop for an empty table.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_historial))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New alarma_historial
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is tested for DBNull and given the same default the constructor uses, so a NULL
    ''' column and an unset property look alike. A missing column name throws, which ties this
    ''' method to the columns CAMPOS selects.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_historial)
        If Not Fila.Item("id") Is DBNull.Value Then
            O.id = CInt(Fila.Item("id"))
        Else
            O.id = 0
        End If

        If Not Fila.Item("fechahora") Is DBNull.Value Then
            ' The value is converted to text and parsed back, so the result depends on
            ' DateTime.Parse reading the string produced by ToString under the current culture.
            O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = CDate("1900-01-01 00:00:00")
        End If

        ' A point is created only when both coordinates are present; if either is NULL, punto
        ' stays Nothing and a later write that needs it would fail.
        If Not Fila.Item("latitud") Is DBNull.Value And Not Fila.Item("longitud") Is DBNull.Value Then
            O.punto = New punto(CDbl(Fila.Item("latitud")), CDbl(Fila.Item("longitud")))
        Else
            O.punto = Nothing
        End If

        If Not Fila.Item("velocidad") Is DBNull.Value Then
            O.velocidad = CDec(Fila.Item("velocidad"))
        Else
            O.velocidad = 0
        End If

        If Not Fila.Item("curso") Is DBNull.Value Then
            O.curso = CInt(Fila.Item("curso"))
        Else
            O.curso = 0
        End If

        If Not Fila.Item("procesado") Is DBNull.Value Then
            O.procesado = DateTime.Parse(Fila.Item("procesado").ToString)
        Else
            O.procesado = CDate("1900-01-01 00:00:00")
        End If

        If Not Fila.Item("ubicacion") Is DBNull.Value Then
            O.ubicacion = CStr(Fila.Item("ubicacion"))
        Else
            O.ubicacion = ""
        End If

        If Not Fila.Item("distancia") Is DBNull.Value Then
            O.distancia = CULng(Fila.Item("distancia"))
        Else
            O.distancia = 0
        End If

        If Not Fila.Item("alarma_id") Is DBNull.Value Then
            O.alarma_id = CInt(Fila.Item("alarma_id"))
        Else
            O.alarma_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Fills this instance from the row with the given id. If no row matches, every property keeps
    ''' its previous value, so a fresh object still has id 0.
    ''' </summary>
    Public Sub FillByalarma_historial(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_historial a WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Omits id so the database generates it, then stores the generated value in id and returns it.
    ''' A caller-supplied transaction is neither committed nor rolled back here, leaving that to the
    ''' caller; the connection is opened when closed but is not closed here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO alarma_historial (fechahora,punto,velocidad,curso,procesado,ubicacion,distancia,alarma_id) "
                cmd.CommandText &= "VALUES (?fechahora,GeomFromText(?punto),?velocidad,?curso,?procesado,?ubicacion,?distancia,?alarma_id)"
                Parameter = cmd.Parameters.Add("?punto", MySqlDbType.VarChar)
                ' Builds WKT text as "Point(latitude longitude)", putting latitude in the X
                ' position, which is what CAMPOS expects when it reads X as latitud.
                Parameter.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                Parameter = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                ' The sentinel date becomes NULL. For example, an object whose fechahora was never
                ' set stores NULL rather than 1900-01-01.
                If Me.fechahora = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.fechahora
                End If
                Parameter = cmd.Parameters.Add("?velocidad", MySqlDbType.Decimal, 6)
                Parameter.Value = Me.velocidad
                Parameter = cmd.Parameters.Add("?curso", MySqlDbType.Int24, 6)
                Parameter.Value = Me.curso
                Parameter = cmd.Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
                If Me.procesado = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.procesado
                End If
                Parameter = cmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 150)
                ' An empty string is written as NULL, and CargarFila turns NULL back into "", so
                ' the two forms round-trip to the same value.
                If Me.ubicacion = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.ubicacion
                End If
                Parameter = cmd.Parameters.Add("?distancia", MySqlDbType.UInt64, 20)
                Parameter.Value = Me.distancia
                Parameter = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                Parameter.Value = Me.alarma_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    Tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    Tran.Rollback()
                End If
                ' Callers receive a plain Exception that carries only the original message, after
                ' any transaction owned by this call has been rolled back.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is read after the Try block, once the insert has succeeded and any
            ' transaction owned by this call has been committed.
            Me.id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose key equals id, so id must already be set, for example
    ''' by Insert or one of the Fill methods. It returns True whenever no exception occurs, even if
    ''' no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE alarma_historial SET fechahora=?fechahora,punto=GeomFromText(?punto),velocidad=?velocidad,curso=?curso,procesado=?procesado,ubicacion=?ubicacion,distancia=?distancia,alarma_id=?alarma_id WHERE id=?id"
                Parameter = cmd.Parameters.Add("?punto", MySqlDbType.VarChar)
                Parameter.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                ' The key parameter; all other parameters mirror Insert, including the NULL
                ' mapping for sentinel dates and empty ubicacion.
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = Me.id
                Parameter = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                If Me.fechahora = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.fechahora
                End If
                Parameter = cmd.Parameters.Add("?velocidad", MySqlDbType.Decimal, 6)
                Parameter.Value = Me.velocidad
                Parameter = cmd.Parameters.Add("?curso", MySqlDbType.Int24, 6)
                Parameter.Value = Me.curso
                Parameter = cmd.Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
                If Me.procesado = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.procesado
                End If
                Parameter = cmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 150)
                If Me.ubicacion = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.ubicacion
                End If
                Parameter = cmd.Parameters.Add("?distancia", MySqlDbType.UInt64, 20)
                Parameter.Value = Me.distancia
                Parameter = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                Parameter.Value = Me.alarma_id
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
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts or overwrites in one statement. With id 0, NULL is sent so the database assigns a
    ''' new key. With a nonzero id, an existing row with that key is updated in place through ON
    ''' DUPLICATE KEY UPDATE.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO alarma_historial (id,fechahora,punto,velocidad,curso,procesado,ubicacion,distancia,alarma_id) "
                cmd.CommandText &= "VALUES (?id,?fechahora,GeomFromText(?punto),?velocidad,?curso,?procesado,?ubicacion,?distancia,?alarma_id)" & vbCrLf
                ' The update branch reuses the same named parameters as the VALUES list, so each
                ' value is bound once and used in both places.
                cmd.CommandText &= " ON DUPLICATE KEY UPDATE fechahora=?fechahora,punto=GeomFromText(?punto),velocidad=?velocidad,curso=?curso,procesado=?procesado,ubicacion=?ubicacion,distancia=?distancia,alarma_id=?alarma_id"
                Parameter = cmd.Parameters.Add("?punto", MySqlDbType.VarChar)
                Parameter.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.id
                End If
                Parameter = cmd.Parameters.Add("?fechahora", MySqlDbType.DateTime, 0)
                If Me.fechahora = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.fechahora
                End If
                Parameter = cmd.Parameters.Add("?velocidad", MySqlDbType.Decimal, 6)
                Parameter.Value = Me.velocidad
                Parameter = cmd.Parameters.Add("?curso", MySqlDbType.Int24, 6)
                Parameter.Value = Me.curso
                Parameter = cmd.Parameters.Add("?procesado", MySqlDbType.DateTime, 0)
                If Me.procesado = CDate("1900-01-01 00:00:00") Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.procesado
                End If
                Parameter = cmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 150)
                If Me.ubicacion = "" Then
                    Parameter.Value = DBNull.Value
                Else
                    Parameter.Value = Me.ubicacion
                End If
                Parameter = cmd.Parameters.Add("?distancia", MySqlDbType.UInt64, 20)
                Parameter.Value = Me.distancia
                Parameter = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                Parameter.Value = Me.alarma_id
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
            ' When the command reports no generated id (0), the current id is kept, though the
            ' method still returns that 0 to the caller.
            If cmd.LastInsertedId > 0 Then Me.id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id. It returns True whenever no exception occurs, whether
    ''' or not a row was deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "DELETE FROM alarma_historial WHERE id=?id"
                Parameter = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Parameter.Value = Me.id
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
            Return True
        End Using
    End Function

#End Region

#Region "Metodos Adicionales"

    ''' <summary>
    ''' Loads the row with the highest id through the session's shared connection rather than one
    ''' passed in. On an empty table, the object stays unchanged.
    ''' </summary>
    Public Sub FillUltimo()
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM alarma_historial a WHERE id=(SELECT MAX(id) FROM alarma_historial)"
                .Connection = ClsVariablesSesion.Instancia.getConn
                .Parameters.AddWithValue("id", Me.id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Looks for a history entry of an alarm matching the given vehicle equipment and
    ''' characteristic, with exactly this distancia and a time at or after FechaHora. The inner join
    ''' on alerta means only alarms with at least one alerta row qualify.
    ''' </summary>
    Public Sub FillByAlarmaYaDisparada(ByVal Distancia As UInt64, ByVal CaracteristicaID As Int32, ByVal EquipoVehiculoID As Int32, ByVal FechaHora As DateTime, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & "  FROM alarma_historial a" & vbCrLf
                .CommandText &= " JOIN alarma ala ON ala.id=a.alarma_id" & vbCrLf
                .CommandText &= " JOIN alerta ale ON a.alarma_id=ale.alarma_id" & vbCrLf
                ' Compares distancia for equality, so only an entry recorded at exactly the same
                ' distance counts as a match.
                .CommandText &= " WHERE ala.equipo_vehiculo_id=?equipo_vehiculo_id AND a.distancia=?distancia AND ala.caracteristica_id=?caracteristica_id AND a.fechahora>=?fechahora" & vbCrLf
                .Connection = _Conexion
                .Parameters.AddWithValue("equipo_vehiculo_id", EquipoVehiculoID)
                .Parameters.AddWithValue("distancia", Distancia)
                .Parameters.AddWithValue("caracteristica_id", CaracteristicaID)
                .Parameters.AddWithValue("fechahora", FechaHora)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' The query has no ORDER BY, so when several rows match, which one fills this
                ' object is not fixed. When none match, the object keeps its values, and a fresh
                ' instance's id stays 0.
                If dt.Rows.Count > 0 Then
                    CargarFila(dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

#End Region

End Class
