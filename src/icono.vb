' Maps rows of the icono table to objects and back. FillList and FillByicono select the CAMPOS
' columns and pass each row to CargarFila, which turns database NULLs into 0 or an empty string.
' Insert, Update, InsertUpdate and Delete each write one row from the instance's current
' properties. They run inside a caller's transaction or inside one they open and settle
' themselves, and rethrow any failure as a plain Exception carrying only the message.
Imports MySql.Data.MySqlClient
Public Class icono
    Public Property id As Integer
    Public Property nombre As String
    Public Property grados As Integer
    Public Property tamano As String
    ''' <summary>
    ''' Clone copies this value, but no query here reads or writes it, so it holds only what callers
    ''' set; a new instance starts with the default Char.
    ''' </summary>
    Public Property EstadoFila As Char
    Private _lstVehiculoIcono As List(Of vehiculo_icono)
    ''' <summary>
    ''' The getter creates an empty list on first read, and again after the setter stores Nothing,
    ''' so callers can Add without a null check. No query here fills it and Clone does not copy it.
    ''' </summary>
    Public Property lstVehiculoIcono As List(Of vehiculo_icono)
        Get
            If _lstVehiculoIcono Is Nothing Then _lstVehiculoIcono = New List(Of vehiculo_icono)
            Return _lstVehiculoIcono
        End Get
        Set(value As List(Of vehiculo_icono))
            _lstVehiculoIcono = value
        End Set
    End Property

    ''' <summary>
    ''' Both SELECTs use this list, so each FROM clause must alias the table as i. CargarFila reads
    ''' these columns by name, so renaming one here means renaming it there too.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "i.id,i.nombre,i.grados,i.tamano"
        End Get
    End Property
    Public Sub New()
        id = 0
        nombre = ""
        grados = 0
        tamano = ""
    End Sub
    ''' <summary>
    ''' The clone gets its own empty lstVehiculoIcono on first read rather than sharing the source's
    ''' list.
    ''' </summary>
    Public Function Clone() As icono
        Dim cloned As New icono
        With cloned
            .id = id
            .nombre = nombre
            .grados = grados
            .tamano = tamano
            .EstadoFila = EstadoFila
        End With
        Return cloned
    End Function
    ''' <summary>
    ''' The connection is not opened here, because MySqlDataAdapter.Fill opens a closed connection
    ''' for the query and closes it again. An empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of icono)
        Using com As New MySqlCommand
            Dim Lista As New List(Of icono)
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM icono i"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(com)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of icono))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New icono
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each column is checked against DBNull before assignment, since assigning DBNull to an
    ''' Integer or String would throw. For example, a row with id 7 and a NULL nombre gives id 7 and
    ''' nombre "".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As icono)
        If Fila("id") IsNot DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If
        If Fila("grados") IsNot DBNull.Value Then
            O.grados = Fila("grados")
        Else
            O.grados = 0
        End If
        If Fila("tamano") IsNot DBNull.Value Then
            O.tamano = Fila("tamano")
        Else
            O.tamano = ""
        End If
    End Sub
    ''' <summary>
    ''' Loads into the current instance. When no row has this id, every property keeps its previous
    ''' value, and nothing tells the caller the lookup missed.
    ''' </summary>
    Public Sub FillByicono(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using com As New MySqlCommand
            With com
                .CommandText = "SELECT " & CAMPOS & " FROM icono i WHERE id=?id"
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
            ' BeginTransaction requires an open connection, so a closed one is opened first; it is
            ' left open afterwards.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' A passed-in transaction is committed or rolled back by its owner. Otherwise this
            ' method creates one and settles it below.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                com.CommandText = "INSERT INTO icono (nombre,grados,tamano) VALUES (?nombre,?grados,?tamano)"
                par = com.Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                par.Value = nombre
                par = com.Parameters.Add("?grados", MySqlDbType.UInt16, 3)
                par.Value = grados
                par = com.Parameters.Add("?tamano", MySqlDbType.VarChar, 7)
                par.Value = tamano
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                ' Only a transaction created here is rolled back. The error is rethrown as a plain
                ' Exception holding the original message, so the original exception type does not
                ' reach callers.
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
    ''' Writes all three columns to the row matching the current id. It returns True whenever no
    ''' exception occurs, including when no row matched.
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
                com.CommandText = "UPDATE icono SET nombre=?nombre,grados=?grados,tamano=?tamano WHERE id=?id"
                par = com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                par.Value = id
                par = com.Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                par.Value = nombre
                par = com.Parameters.Add("?grados", MySqlDbType.UInt16, 3)
                par.Value = grados
                par = com.Parameters.Add("?tamano", MySqlDbType.VarChar, 7)
                par.Value = tamano
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        End Using
    End Function
    ''' <summary>
    ''' With id 0, the id parameter is sent as NULL so the database assigns a new key. With a
    ''' nonzero id, an existing row with that key is updated instead of raising a duplicate-key
    ''' error.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim par As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using com As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            com.Transaction = Tran
            com.Connection = _Conexion
            Try
                com.CommandText = "INSERT INTO icono (id,nombre,grados,tamano) VALUES (?id,?nombre,?grados,?tamano)
 ON DUPLICATE KEY UPDATE nombre=?nombre,grados=?grados,tamano=?tamano"
                par = com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then par.Value = DBNull.Value Else par.Value = id
                par = com.Parameters.Add("?nombre", MySqlDbType.VarChar, 60)
                par.Value = nombre
                par = com.Parameters.Add("?grados", MySqlDbType.UInt16, 3)
                par.Value = grados
                par = com.Parameters.Add("?tamano", MySqlDbType.VarChar, 7)
                par.Value = tamano
                com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the server reports a positive generated id, so an object
            ' whose row was updated keeps its id.
            If com.LastInsertedId > 0 Then id = com.LastInsertedId
            Return com.LastInsertedId
        End Using
    End Function
    ''' <summary>
    ''' Removes the row matching the current id. The object's properties, including id, stay
    ''' unchanged, and True is returned even when no row matched.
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
                com.CommandText = "DELETE FROM icono WHERE id=?id"
                par = com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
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
