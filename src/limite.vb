' Maps rows of the limite table, each a spatial point tied to a zona by zona_id, to objects and
' back. Reads split the point column into two numeric columns with X() and Y(), and CargarFila
' rebuilds a punto from them. Writes turn punto back into Point(...) text that GeomFromText parses
' on the server. Each write either joins a caller's transaction or opens, commits or rolls back
' its own. Zona is loaded lazily through the session connection the first time it is read.
Imports MySql.Data.MySqlClient
Public Class limite
    Public Property id As Integer
    ''' <summary>
    ''' punto is Nothing after construction and for rows with NULL coordinates. Insert, Update and
    ''' InsertUpdate read punto.lat2string and punto.lng2string directly, so punto must be set
    ''' before calling them.
    ''' </summary>
    Public Property punto As punto

    Public Property zona_id As Integer
    Public Property EstadoFila As Char
    Public Sub New()
        id = 0
        zona_id = 0
        punto = Nothing
    End Sub
    ''' <summary>
    ''' A Zona already cached on this object is not carried over, so the clone loads its own on
    ''' first read.
    ''' </summary>
    Public Function Clone() As limite
        Dim cloned As New limite
        With cloned
            .id = id
            .punto = Me.punto
            .zona_id = zona_id
            .EstadoFila = EstadoFila
        End With
        Return cloned
    End Function
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of limite)
        Using com As New MySqlCommand
            Dim Lista As New List(Of limite)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM limite l"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' X is read as latitud and Y as longitud. The writes put lat2string first and lng2string
    ''' second inside Point(...), so a stored point comes back with the same order.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "l.id,X(l.punto) as latitud,Y(l.punto) as longitud,l.zona_id"
        End Get
    End Property
    Private _Zona As zona
    ''' <summary>
    ''' On first read this creates a zona and fills it through the session connection only when
    ''' zona_id is positive; with zona_id 0 an empty zona is returned. The result is cached, so a
    ''' later change to zona_id does not reload it unless Nothing is assigned first.
    ''' </summary>
    Public Property Zona As zona
        Get
            If _Zona Is Nothing Then
                _Zona = New zona
                If _zona_id > 0 Then _Zona.FillByzona(_zona_id, modEntitiesAlrero.ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Zona
        End Get
        Set(value As zona)
            _Zona = value
        End Set
    End Property

    Public Shared Function FillListByZona(zona_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of limite)
        Using com As New MySqlCommand
            Dim Lista As New List(Of limite)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM limite l
"
                ' The line break that ends the previous string keeps the alias l apart from WHERE;
                ' without it the SQL would read lWHERE.
                .CommandText &= "WHERE zona_id = ?zona_id"
                .Parameters.AddWithValue("?zona_id", zona_id)
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of limite))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New limite
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns on the first matching row; an empty table leaves the list untouched.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As limite)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        ' Both coordinates must be non-NULL to build a punto; for example, latitud 10 with a NULL
        ' longitud leaves punto as Nothing. And evaluates both checks, which changes nothing here
        ' because neither has side effects.
        If Fila("latitud") IsNot DBNull.Value And Fila("longitud") IsNot DBNull.Value Then
            O.punto = New punto(Fila("latitud"), Fila("longitud"))
        Else
            O.punto = Nothing
        End If
        If Fila("zona_id") IsNot DBNull.Value Then
            O.zona_id = Fila("zona_id")
        Else
            O.zona_id = 0
        End If
    End Sub
    ''' <summary>
    ''' Loads into the current instance. When no row has this id, every property, including punto,
    ''' keeps its previous value.
    ''' </summary>
    Public Sub FillBylimite(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM limite l WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                com.CommandText = "INSERT INTO limite (punto,zona_id) VALUES (GeomFromText(?punto),?zona_id)"
                ' If lat2string returns "1.5" and lng2string returns "2.5", the parameter is
                ' Point(1.5 2.5). The coordinates therefore travel as text in whatever format
                ' those methods produce, and GeomFromText must be able to parse it.
                com.Parameters.AddWithValue("?punto", "Point(" & punto.lat2string & " " & punto.lng2string & ")")
                par = com.Parameters.Add("?zona_id", MySqlDbType.UInt24, 5)
                par.Value = zona_id
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' Only a transaction created above is rolled back. A caller's transaction is left
                ' for the caller to settle after catching the rethrown Exception.
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' After success, both the id property and the return value hold the key the database
            ' generated.
            id = com.LastInsertedId
            Return com.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Rewrites the point and zona_id of the row matching the current id. It returns True whenever
    ''' no exception occurs, even when no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                com.CommandText = "UPDATE limite SET punto=GeomFromText(?punto),zona_id=?zona_id WHERE id=?id"
                com.Parameters.AddWithValue("?punto", "Point(" & punto.lat2string & " " & punto.lng2string & ")")
                par = com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                par.Value = id
                par = com.Parameters.Add("?zona_id", MySqlDbType.UInt24, 5)
                par.Value = zona_id
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                ' ?punto and ?zona_id each appear twice in this SQL but are added once, and both
                ' occurrences take the same value. With id 0, NULL is sent so a new key is
                ' generated; otherwise an existing row with that id is updated.
                com.CommandText = "INSERT INTO limite (id,punto,zona_id) VALUES (?id,GeomFromText(?punto),?zona_id)
 ON DUPLICATE KEY UPDATE punto=GeomFromText(?punto),zona_id=?zona_id"
                com.Parameters.AddWithValue("?punto", "Point(" & punto.lat2string & " " & punto.lng2string & ")")
                par = com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then par.Value = DBNull.Value Else par.Value = id
                par = com.Parameters.Add("?zona_id", MySqlDbType.UInt24, 5)
                par.Value = zona_id
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id changes only when the server reports a positive generated id, so an object whose
            ' row was updated keeps its id.
            If com.LastInsertedId > 0 Then id = com.LastInsertedId
            Return com.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching the current id. The object keeps its properties, including id, and
    ''' True is returned even when no row matched.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim par As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                com.CommandText = "DELETE FROM limite WHERE id=?id"
                par = com.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                par.Value = id
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function


End Class
