' Maps rows of the geofence table, a centre point with a radius tied to an alarma, to geofence
' objects and writes them back through MySql.Data. Reads go through CAMPOS, which splits the point
' column into latitud (X) and longitud (Y), then CargarLista and CargarFila turn each DataRow into
' an object. Writes send the point as WKT text to GeomFromText with latitude as X and longitude as
' Y, so it reads back the same way. Insert, Update, InsertUpdate and Delete own a transaction only
' when the caller passes none. The Alarma property loads the linked alarma lazily through the
' session connection.
Imports MySql.Data.MySqlClient

Public Class geofence
    Private _id As Integer
    Private _punto As punto
    Private _radio As Integer
    Private _alarma_id As Integer
    Private _EstadoFila As Char
    ''' <summary>
    ''' Cache for the Alarma property. It is not reset when alarma_id changes or when FillBygeofence
    ''' reloads the row.
    ''' </summary>
    Private _Alarma As alarma

    Public Property id As Integer
        Get
            Return _id
        End Get

        Set(Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property punto As punto
        Get
            Return _punto
        End Get

        Set(Value As punto)
            _punto = Value
        End Set
    End Property
    Public Property radio As Integer
        Get
            Return _radio
        End Get

        Set(Value As Integer)
            _radio = Value
        End Set
    End Property
    Public Property alarma_id As Integer
        Get
            Return _alarma_id
        End Get

        Set(Value As Integer)
            _alarma_id = Value
        End Set
    End Property
    ''' <summary>
    ''' EstadoFila is not stored in the database by this class; only Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property

#Region "Modelos Relacionados"
    Public Property Alarma() As alarma
        Get
            ' On first read, builds an empty alarma and fills it through the session's getConn
            ' only when alarma_id is above 0, then caches it. With alarma_id 0, callers get an
            ' empty alarma, never Nothing.
            If _Alarma Is Nothing Then
                _Alarma = New alarma
                If _alarma_id > 0 Then
                    _Alarma.FillByalarma(_alarma_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Alarma
        End Get
        Set(ByVal Value As alarma)
            _Alarma = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Every column uses the alias "g", so each query built with this list must name the table
    ''' "geofence g". X() becomes latitud and Y() becomes longitud.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "g.id,X(g.punto) as latitud,Y(g.punto) as longitud,g.radio,g.alarma_id"
        End Get
    End Property

    ''' <summary>
    ''' Zeros mark an unsaved object: InsertUpdate sends id 0 as NULL, and Alarma does not load for
    ''' alarma_id 0. punto stays unset here, and every write method reads its lat2string and
    ''' lng2string.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.radio = 0
        Me.alarma_id = 0
    End Sub
    ''' <summary>
    ''' Copies the column values and EstadoFila but not the cached Alarma, which the copy loads on
    ''' its own first access.
    ''' </summary>
    Public Function Clone() As geofence
        Dim cloned As New geofence()
        With cloned
            .id = Me.id
            .punto = Me.punto
            .radio = Me.radio
            .alarma_id = Me.alarma_id

            .EstadoFila = Me.EstadoFila
        End With
        Return cloned
    End Function

    ''' <summary>
    ''' Returns all rows, unfiltered and in no stated order; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of geofence)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of geofence)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM geofence g"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Filters by alarma_id through a bound parameter. An alarma with no geofences gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function FillListByAlarma(alarma_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of geofence)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of geofence)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM geofence g" & vbCrLf
                .CommandText &= "WHERE alarma_id = ?alarma_id"
                .Parameters.AddWithValue("?alarma_id", alarma_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row to Lista without clearing it first.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of geofence))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New geofence
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL numeric column becomes 0. punto is built only when both coordinates are non-NULL and
    ''' is Nothing otherwise. CInt and CDbl throw if a value cannot be converted.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As geofence)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("radio") IsNot DBNull.Value Then
            O.radio = CInt(Fila("radio"))
        Else
            O.radio = 0
        End If
        If Fila("alarma_id") IsNot DBNull.Value Then
            O.alarma_id = CInt(Fila("alarma_id"))
        Else
            O.alarma_id = 0
        End If

        If Fila("latitud") IsNot DBNull.Value And Fila("longitud") IsNot DBNull.Value Then
            O.punto = New punto(CDbl(Fila("latitud")), CDbl(Fila("longitud")))
        Else
            O.punto = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Loads the row with this id into Me. When none matches, no error is raised and the object
    ''' keeps its previous values.
    ''' </summary>
    Public Sub FillBygeofence(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM geofence g WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts the row, lets the server assign id, stores it in Me.id and returns it. With no
    ''' _tran, the method owns a transaction that it commits, or rolls back on failure. With a
    ''' caller's _tran, it only executes and leaves commit and rollback to the caller. Failures come
    ''' back as a plain Exception carrying only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim MyParam As New MySqlParameter
        Dim pTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' Only a Closed connection is opened; a connection in any other state is used as it
            ' is.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                pTran = _Conexion.BeginTransaction
            Else
                pTran = _tran
            End If
            Cmd.Transaction = pTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "INSERT INTO geofence (punto,radio,alarma_id) VALUES (GeomFromText(?punto),?radio,?alarma_id)"
                MyParam = Cmd.Parameters.Add("?punto", MySqlDbType.VarChar, 100)
                ' The WKT text "Point(lat lng)" is built from lat2string and lng2string and parsed
                ' by the server's GeomFromText. Those two must therefore produce numbers the
                ' server can read.
                MyParam.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                ' Declared as an unsigned 24-bit parameter, whose range is 0 to 16777215.
                MyParam = Cmd.Parameters.Add("?radio", MySqlDbType.UInt24, 5)
                MyParam.Value = Me.radio
                MyParam = Cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.alarma_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' CInt narrows the Long id and raises OverflowException above 2147483647.
            Me.id = CInt(Cmd.LastInsertedId)
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Rewrites punto, radio and alarma_id on the row whose id is Me.id. The affected-row count is
    ''' ignored, so True comes back even when no row has that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim MyParam As New MySqlParameter
        Dim pTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                pTran = _Conexion.BeginTransaction
            Else
                pTran = _tran
            End If
            Cmd.Transaction = pTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "UPDATE geofence SET punto=GeomFromText(?punto),radio=?radio,alarma_id=?alarma_id WHERE id=?id"
                MyParam = Cmd.Parameters.Add("?punto", MySqlDbType.VarChar, 100)
                MyParam.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                ' Parameters are matched by name, so the order in which they are added need not
                ' follow the SQL text.
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.id
                MyParam = Cmd.Parameters.Add("?radio", MySqlDbType.UInt24, 5)
                MyParam.Value = Me.radio
                MyParam = Cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.alarma_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Upsert keyed on id. An id of 0 is sent as NULL, so the server inserts and assigns a new id.
    ''' A non-zero id that already exists updates that row's punto, radio and alarma_id instead.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim MyParam As New MySqlParameter
        Dim pTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                pTran = _Conexion.BeginTransaction
            Else
                pTran = _tran
            End If
            Cmd.Transaction = pTran
            Cmd.Connection = _Conexion
            Try
                ' ?punto appears twice, in VALUES and in UPDATE, and the one named parameter
                ' serves both places.
                Cmd.CommandText = "INSERT INTO geofence (id,punto,radio,alarma_id) VALUES (?id,GeomFromText(?punto),?radio,?alarma_id)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE punto=GeomFromText(?punto),radio=?radio,alarma_id=?alarma_id"
                MyParam = Cmd.Parameters.Add("?punto", MySqlDbType.VarChar, 100)
                MyParam.Value = "Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")"
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If Me.id = 0 Then
                    MyParam.Value = DBNull.Value
                Else
                    MyParam.Value = Me.id
                End If
                MyParam = Cmd.Parameters.Add("?radio", MySqlDbType.UInt24, 5)
                MyParam.Value = Me.radio
                MyParam = Cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.alarma_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The guard keeps the current id when the driver reports 0. The return value is the
            ' raw reported id, so a 0 does not mean failure; failures throw.
            If Cmd.LastInsertedId > 0 Then Me.id = CInt(Cmd.LastInsertedId)
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes only by Me.id; the object keeps its values. True is returned even if no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim MyParam As New MySqlParameter
        Dim pTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                pTran = _Conexion.BeginTransaction
            Else
                pTran = _tran
            End If
            Cmd.Transaction = pTran
            Cmd.Connection = _Conexion
            Try
                Cmd.CommandText = "DELETE FROM geofence WHERE id=?id"
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
End Class
