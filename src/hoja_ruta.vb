' Maps rows of the MySQL table hoja_ruta to objects of this class and writes them back. Static
' readers run a SELECT built from CAMPOS, fill a DataTable and pass each row through CargarLista
' and CargarFila, which turn database nulls into 0 or the 1900-01-01 placeholder date. Instance
' readers load one matching row into the current object. Insert, Update, InsertUpdate and Delete
' share one pattern: they open the connection if needed, join the caller's transaction or start
' and finish their own, and rethrow failures. The related vehicle and point-of-interest list load
' on first access and are then cached.
Imports MySql.Data.MySqlClient

Public Class hoja_ruta
    'Propiedades de campos
    Private _id As Integer
    Public Property id() As Integer
        Set(ByVal Value As Integer)
            _id = Value
        End Set
        Get
            Return (_id)
        End Get
    End Property
    Private _fecha As DateTime
    Public Property fecha() As DateTime
        Set(ByVal Value As DateTime)
            _fecha = Value
        End Set
        Get
            Return (_fecha)
        End Get
    End Property
    Private _vehiculo_id As Integer
    Public Property vehiculo_id() As Integer
        Set(ByVal Value As Integer)
            _vehiculo_id = Value
        End Set
        Get
            Return (_vehiculo_id)
        End Get
    End Property

    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Set(value As Char)
            _EstadoFila = value
        End Set
        Get
            Return _EstadoFila
        End Get
    End Property

    ''' <summary>
    ''' Cached vehicle, loaded on first read of Vehiculo and kept afterwards, so changing
    ''' vehiculo_id later does not reload it.
    ''' </summary>
    Private _Vehiculo As vehiculo
    Public Property Vehiculo() As vehiculo
        Set(value As vehiculo)
            _Vehiculo = value
        End Set
        Get
            ' With vehiculo_id 0 or below the getter returns a new, unfilled vehiculo instead of
            ' querying; the database is read only for a positive id, using the session connection.
            If _Vehiculo Is Nothing Then
                _Vehiculo = New vehiculo
                If _vehiculo_id > 0 Then
                    _Vehiculo.FillByvehiculo(_vehiculo_id, ClsVariablesSesion.Instancia.getConn)

                End If
            End If
            Return _Vehiculo
        End Get
    End Property
    Private _lstHojaRutaPuntoInteres As List(Of hoja_ruta_punto_interes)
    ''' <summary>
    ''' The optional connection is used only on the first read, while the cache is empty; later
    ''' reads return the stored list and ignore any connection passed. Without one, the session
    ''' connection is used.
    ''' </summary>
    Public Property lstHojaRutaPuntoInteres(Optional ByVal _conn As MySqlConnection = Nothing) As List(Of hoja_ruta_punto_interes)
        Set(value As List(Of hoja_ruta_punto_interes))
            _lstHojaRutaPuntoInteres = value
        End Set
        Get
            If _lstHojaRutaPuntoInteres Is Nothing Then
                _lstHojaRutaPuntoInteres = New List(Of hoja_ruta_punto_interes)
                If _conn Is Nothing Then
                    _conn = ClsVariablesSesion.Instancia.getConn
                End If
                ' Loads by the current id, so reading this before id is set or loaded queries with
                ' id 0.
                _lstHojaRutaPuntoInteres = hoja_ruta_punto_interes.FillListByHoja_ruta(Me.id, _conn)
            End If
            Return _lstHojaRutaPuntoInteres
        End Get
    End Property


    'valores por defecto
    Sub New()
        Me.id = 0
        Me.fecha = "1900-01-01 00:00:00"
        Me.vehiculo_id = 0
    End Sub


    'metodo clone
    Function Clone() As hoja_ruta
        Dim copyFrom As New hoja_ruta
        With copyFrom
            .id = Me.id
            .fecha = Me.fecha
            .vehiculo_id = Me.vehiculo_id
            .EstadoFila = Me.EstadoFila
        End With
        Return copyFrom
    End Function
    'TODOS los campos de la tabla
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "h.id,h.fecha,h.vehiculo_id"
        End Get
    End Property


    ''' <summary>
    ''' The caller owns the connection; the data adapter opens and closes it itself if it was
    ''' closed.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta)
        Using comando As New MySqlCommand
            Dim lista As New List(Of hoja_ruta)
            With comando
                .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta h"
                .Connection = _Conexion
                Dim adaptador As New MySqlDataAdapter(comando)
                Dim Dt As New DataTable

                adaptador.Fill(Dt)

                CargarLista(Dt, lista)

            End With
            Return lista
        End Using


    End Function
    ''' <summary>
    ''' Returns an empty list when the vehicle has no route sheets.
    ''' </summary>
    Shared Function FillListByVehiculo(ByVal vehiculo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta)
        Using comando As New MySqlCommand
            Dim lista As New List(Of hoja_ruta)
            With comando
                .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta h" + ControlChars.CrLf
                .CommandText += "WHERE vehiculo_id = ?vehiculo_id"
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                .Connection = _Conexion
                Dim adaptador As New MySqlDataAdapter(comando)
                Dim Dt As New DataTable

                adaptador.Fill(Dt)

                CargarLista(Dt, lista)

            End With
            Return lista
        End Using


    End Function

    ''' <summary>
    ''' Adds to the list it is given and does not clear it first; an empty table leaves the list as
    ''' it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of hoja_ruta))
        If Dt.Rows.Count > 0 Then
            For Each fila As DataRow In Dt.Rows
                Dim O As New hoja_ruta
                CargarFila(fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is checked for DBNull on its own, so a null id or vehiculo_id becomes 0 and a
    ''' null date becomes the 1900-01-01 placeholder.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As hoja_ruta)

        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Not Fila("fecha") Is DBNull.Value Then
            ' The date goes through its string form and Date.Parse, not a direct cast.
            O.fecha = Date.Parse(Fila("fecha").ToString)
        Else
            O.fecha = "1900-01-01 00:00:00"
        End If

        If Not Fila("vehiculo_id") Is DBNull.Value Then
            O.vehiculo_id = Fila("vehiculo_id")
        Else
            O.vehiculo_id = 0
        End If
    End Sub


    'manejamos una sola llave primaria

    Sub FillByhoja_ruta(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comando As New MySqlCommand
            With comando
                .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta h WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim adaptador As New MySqlDataAdapter(comando)
                Dim Dt As New DataTable
                adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using


    End Sub

    ''' <summary>
    ''' Matches on the exact date value passed; only the first matching row is loaded, and with no
    ''' match the object is left unchanged.
    ''' </summary>
    Sub FillByVehiculoFecha(ByVal VehiculoId As Integer, ByVal Fecha As DateTime, ByRef _Conexion As MySqlConnection)
        Using comando As New MySqlCommand
            With comando
                .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta h WHERE vehiculo_id=?vehiculo_id AND fecha=?fecha"
                .Connection = _Conexion
                .Parameters.AddWithValue("vehiculo_id", VehiculoId)
                .Parameters.AddWithValue("fecha", Fecha)
                Dim adaptador As New MySqlDataAdapter(comando)
                Dim Dt As New DataTable
                adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' The connection is opened here if needed and left open for the caller. With no transaction
    ''' passed, the method runs and commits its own; with one passed, committing or rolling back is
    ''' left to the caller.
    ''' </summary>
    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim campo As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comando.Transaction = tran
            comando.Connection = _Conexion


            Try   'ejecuta lAS INSERCIONES comando

                ' id is left out, so the database assigns it; it is read back afterwards through
                ' LastInsertedId.
                comando.CommandText = "INSERT INTO hoja_ruta (fecha,vehiculo_id) VALUES (?fecha,?vehiculo_id)"
                campo = comando.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                campo.Value = Me.fecha
                campo = comando.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                campo.Value = Me.vehiculo_id
                comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The original error is replaced by a new Exception that carries only its message.
                Throw New Exception(ex.Message)
            End Try
            ' Stores the generated key on the object, so a later Update or Delete targets the new
            ' row.
            Me.id = comando.LastInsertedId
            Return comando.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Returns True whenever no error is raised, including when no row has this id.
    ''' </summary>
    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim campo As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comando.Transaction = tran
            comando.Connection = _Conexion
            Try

                ' Rows are chosen by id alone; the object must already hold a loaded or inserted
                ' id.
                comando.CommandText = "UPDATE hoja_ruta SET fecha=?fecha,vehiculo_id=?vehiculo_id WHERE id=?id"
                campo = comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                campo.Value = Me.id
                campo = comando.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                campo.Value = Me.fecha
                campo = comando.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                campo.Value = Me.vehiculo_id
                comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)

            End Try

            Return True

        End Using
    End Function

    ''' <summary>
    ''' Inserts a new row or overwrites the existing one with the same key, using the same
    ''' transaction handling as Insert.
    ''' </summary>
    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim campo As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comando As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If

            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comando.Transaction = tran
            comando.Connection = _Conexion

            Try   'INSERCIONES

                comando.CommandText = "INSERT INTO hoja_ruta (id,fecha,vehiculo_id) VALUES (?id,?fecha,?vehiculo_id)" + ControlChars.CrLf + _
                    " ON DUPLICATE KEY UPDATE fecha=?fecha,vehiculo_id=?vehiculo_id"
                campo = comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL so the database generates the key. For example id 0
                ' inserts a new row and the object takes the new key (say 15); id 7, if it already
                ' exists, hits the duplicate key and only fecha and vehiculo_id are changed.
                If Me.id = 0 Then
                    campo.Value = DBNull.Value
                Else
                    campo.Value = Me.id
                End If

                campo = comando.Parameters.Add("?fecha", MySqlDbType.Date, 0)
                campo.Value = Me.fecha
                campo = comando.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
                campo.Value = Me.vehiculo_id
                comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)

            End Try
            ' Only a positive LastInsertedId replaces id, so the object keeps its own id when no
            ' new key is reported.
            If comando.LastInsertedId > 0 Then
                Me.id = comando.LastInsertedId
            End If
            Return comando.LastInsertedId

        End Using
    End Function

    ''' <summary>
    ''' Deletes by the current id and returns True whenever no error is raised, even if no row
    ''' matched; the object's fields are left as they were.
    ''' </summary>
    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim campo As New MySqlParameter
        Dim tran As MySqlTransaction
        Using comando As New MySqlCommand
            ' Same connection and transaction handling as Insert: own transaction only when none
            ' is passed.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            comando.Transaction = tran
            comando.Connection = _Conexion
            Try
                comando.CommandText = "DELETE FROM hoja_ruta WHERE id=?id"
                campo = comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                campo.Value = Me.id
                comando.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)

            End Try

            Return True

        End Using
    End Function

End Class
