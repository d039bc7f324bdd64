' Maps rows of the MySQL table mantenimiento to objects and writes them back. Reads run a SELECT
' built from CAMPOS into a DataTable, then pass it through CargarLista and CargarFila, which turn
' DBNull columns into the same defaults the constructor uses. Insert, Update, InsertUpdate and
' Delete share one transaction pattern: open the connection if it is closed, then use the caller's
' transaction or start their own, and commit or roll back only their own. Vehiculo and
' lstMantenimientoServicio load on first read through ClsVariablesSesion.Instancia.getConn, so id
' and vehiculo_id should be set before those properties are read.
Imports MySql.Data.MySqlClient
Public Class mantenimiento

    ''' <summary>
    ''' Starts at zero in the constructor. InsertUpdate sends zero as NULL so the server picks the
    ''' key, and Insert overwrites it with the generated key.
    ''' </summary>
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal values As Int32)
            _id = values
        End Set
    End Property

    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal values As Date)
            _fecha = values
        End Set
    End Property

    Private _odometro_servicio As Int32
    Public Property odometro_servicio() As Int32
        Get
            Return _odometro_servicio
        End Get
        Set(ByVal values As Int32)
            _odometro_servicio = values
        End Set
    End Property

    Private _observacion As String
    Public Property observacion() As String
        Get
            Return _observacion
        End Get
        Set(ByVal values As String)
            _observacion = values
        End Set
    End Property

    Private _importe As Decimal
    Public Property importe() As Decimal
        Get
            Return _importe
        End Get
        Set(ByVal values As Decimal)
            _importe = values
        End Set
    End Property

    Private _vehiculo_id As Int32
    Public Property vehiculo_id() As Int32
        Get
            Return _vehiculo_id
        End Get
        Set(ByVal values As Int32)
            _vehiculo_id = values
        End Set
    End Property


    ''' <summary>
    ''' Neither the constructor nor CargarFila assigns this; Clone is the only member here that
    ''' copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Vehiculo As vehiculo

    ''' <summary>
    ''' Loads lazily and caches. The first read creates a vehiculo and fills it only when
    ''' vehiculo_id is above zero, so with vehiculo_id 0 it returns an empty vehiculo. Changing
    ''' vehiculo_id afterwards does not reload it unless the setter is first given Nothing.
    ''' </summary>
    Public Property Vehiculo() As vehiculo
        Get
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                If _vehiculo_id > 0 Then
                    _Vehiculo.FillByvehiculo(_vehiculo_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Vehiculo
        End Get
        Set(ByVal value As vehiculo)
            _Vehiculo = value
        End Set
    End Property

    Private _lstMantenimientoServicio As List(Of mantenimiento_servicio)

    ''' <summary>
    ''' Loads lazily by Me.id on the first read and caches the result. If id is still 0 at that
    ''' moment, the query for id 0 is what gets cached.
    ''' </summary>
    Public Property lstMantenimientoServicio() As List(Of mantenimiento_servicio)
        Get
            If _lstMantenimientoServicio Is Nothing Then
                _lstMantenimientoServicio = New List(Of mantenimiento_servicio)
                _lstMantenimientoServicio = mantenimiento_servicio.FillListByMantenimiento(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstMantenimientoServicio
        End Get
        Set(ByVal value As List(Of mantenimiento_servicio))
            _lstMantenimientoServicio = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias m, so each SELECT using this must alias the table as m.
    ''' CargarFila reads these same six column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "m.id,m.fecha,m.odometro_servicio,m.observacion,m.importe,m.vehiculo_id"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match CargarFila's DBNull fallbacks, so a new object and a row of NULLs hold
    ''' the same values. VB converts the string assigned to fecha into a Date of 1900-01-01 at
    ''' midnight.
    ''' </summary>
    Public Sub New()
        id = 0
        fecha = "1900-01-01 00:00:00"
        odometro_servicio = 0
        observacion = ""
        importe = 0.00
        vehiculo_id = 0
    End Sub


''' <summary>
''' Copies only the scalar fields and EstadoFila. The cached Vehiculo and service list are not
''' copied, so the clone reloads them on first access.
''' </summary>
Public Function Clone() As mantenimiento
    Dim O As New mantenimiento
    With O
    .id = Me.id
    .fecha = Me.fecha
    .odometro_servicio = Me.odometro_servicio
    .observacion = Me.observacion
    .importe = Me.importe
    .vehiculo_id = Me.vehiculo_id
    .EstadoFila = Me.EstadoFila
    End With
    Return O
End Function

    ''' <summary>
    ''' Returns every row in the table. A DataAdapter's Fill opens a closed connection and closes it
    ''' again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of mantenimiento)
        Using cmd = New MySqlCommand
            Dim lst As New List(Of mantenimiento)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento m"
                .Connection = _Conexion
                Dim dad As New MySqlDataAdapter(cmd)
                Dim dtRecords As New DataTable
                dad.Fill(dtRecords)
                CargarLista(dtRecords, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Filters by the vehiculo_id column through a parameter. A vehicle with no maintenance rows
    ''' yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillListByVehiculo(vehiculo_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of mantenimiento)
        Using cmd = New MySqlCommand
            Dim lst As New List(Of mantenimiento)
            With cmd
                .CommandText = "SELECT " & mantenimiento.CAMPOS & " FROM mantenimiento m" & vbCrLf &
                    "WHERE vehiculo_id = ?vehiculo_id"
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                .Connection = _Conexion
                Dim dad As New MySqlDataAdapter(cmd)
                Dim dtRecords As New DataTable
                dad.Fill(dtRecords)
                CargarLista(dtRecords, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to Lista without clearing it, so rows from several calls would accumulate in one
    ''' list. An empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of mantenimiento))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New mantenimiento
                Call CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

   ''' <summary>
   ''' Each column is checked for DBNull separately. For example, a row with importe NULL and
   ''' observacion NULL gives importe 0.00 and observacion "". The date goes through ToString and
   ''' then Date.Parse, so both steps use the current culture.
   ''' </summary>
   Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As mantenimiento)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If

        If Fila.Item("fecha") IsNot DBNull.Value Then
            O.fecha = Date.Parse(Fila.Item("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If

        If Fila.Item("odometro_servicio") IsNot DBNull.Value Then
            O.odometro_servicio = Fila.Item("odometro_servicio")
        Else
            O.odometro_servicio = 0
        End If

        If Fila.Item("observacion") IsNot DBNull.Value Then
            O.observacion = Fila.Item("observacion")
        Else
            O.observacion = ""
        End If

        If Fila.Item("importe") IsNot DBNull.Value Then
            O.importe = Fila.Item("importe")
        Else
            O.importe = 0.00
        End If

        If Fila.Item("vehiculo_id") IsNot DBNull.Value Then
            O.vehiculo_id = Fila.Item("vehiculo_id")
        Else
            O.vehiculo_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Fills this object in place. If no row has the given Id, the object keeps whatever values it
    ''' already had.
    ''' </summary>
    Public Sub FillBymantenimiento(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using cmd = New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento m WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)

                Dim dad As New MySqlDataAdapter(cmd)
                Dim dtRecords As New DataTable
                dad.Fill(dtRecords)

                If dtRecords.Rows.Count > 0 Then
                    Call CargarFila(dtRecords.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Without _tran, this begins a transaction and commits it itself. With _tran, the caller owns
    ''' the commit, and the row stays uncommitted until the caller commits. Any failure rolls back
    ''' only a transaction started here, and the caller then sees a System.Exception carrying the
    ''' original message.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' id is left out of the column list, so the server generates the key that is read
                ' back after execution.
                cmd.CommandText = "INSERT INTO mantenimiento (fecha,odometro_servicio,observacion,importe,vehiculo_id) VALUES (?fecha,?odometro_servicio,?observacion,?importe,?vehiculo_id)"
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = Me.fecha
                param = cmd.Parameters.Add("?odometro_servicio", MySqlDbType.UInt24, 5)
                param.Value = Me.odometro_servicio
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                ' An empty observacion is stored as NULL. CargarFila turns NULL back into "", so
                ' both round-trip to the same value.
                If Me.observacion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.observacion
                End If
                ' These sizes set the parameter metadata; the values come straight from the
                ' properties.
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                param.Value = Me.importe
                param = cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try
            ' Read after the commit or after the caller's transaction resumes. Both the property
            ' and the return value receive the generated key.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row has this id, because the
    ''' affected-row count is not checked.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "UPDATE mantenimiento SET fecha=?fecha,odometro_servicio=?odometro_servicio,observacion=?observacion,importe=?importe,vehiculo_id=?vehiculo_id WHERE id=?id"
                ' The row is matched by id, so id must already hold the saved key; an unsaved
                ' object with id 0 matches nothing.
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = Me.fecha
                param = cmd.Parameters.Add("?odometro_servicio", MySqlDbType.UInt24, 5)
                param.Value = Me.odometro_servicio
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If Me.observacion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.observacion
                End If
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                param.Value = Me.importe
                param = cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function

    ''' <summary>
    ''' Works as an upsert. When id is 0 it is sent as NULL, which inserts a new row with a
    ''' generated key. An existing id hits the duplicate key, and the other five columns are
    ''' overwritten instead.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' The ON DUPLICATE KEY UPDATE clause reuses the same named parameters, so each
                ' value is bound only once.
                cmd.CommandText = "INSERT INTO mantenimiento (id,fecha,odometro_servicio,observacion,importe,vehiculo_id) VALUES (?id,?fecha,?odometro_servicio,?observacion,?importe,?vehiculo_id)" & vbCrLf &
                    " ON DUPLICATE KEY UPDATE fecha=?fecha,odometro_servicio=?odometro_servicio,observacion=?observacion,importe=?importe,vehiculo_id=?vehiculo_id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.id
                End If
                param = cmd.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                param.Value = Me.fecha
                param = cmd.Parameters.Add("?odometro_servicio", MySqlDbType.UInt24, 5)
                param.Value = Me.odometro_servicio
                param = cmd.Parameters.Add("?observacion", MySqlDbType.VarChar, 250)
                If Me.observacion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.observacion
                End If
                param = cmd.Parameters.Add("?importe", MySqlDbType.Decimal, 7)
                param.Value = Me.importe
                param = cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                param.Value = Me.vehiculo_id
                cmd.ExecuteNonQuery()

                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try
            ' Only a positive generated key replaces id, so when the driver reports zero the
            ' current id stays. The raw figure is returned either way, so callers cannot treat
            ' zero as a failure.
            If cmd.LastInsertedId > 0 Then Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes by id and returns True whenever no exception occurs, even if no row matched. The
    ''' object itself keeps its id and field values afterwards.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            cmd.Transaction = tran
            cmd.Connection = _Conexion
            Try
                ' Deleting the row does not clear this object's cached Vehiculo or service list.
                cmd.CommandText = "DELETE FROM mantenimiento WHERE id=?id"
                param = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                param.Value = Me.id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then
                    tran.Commit()
                End If
            Catch ex As Exception
                If _tran Is Nothing Then
                    tran.Rollback()
                End If
                Throw New System.Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
