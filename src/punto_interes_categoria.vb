' Maps rows of the punto_interes_categoria table to objects holding id, nombre and tipo, and
' writes them back. Reads use the shared column list with table alias p: FillList and
' FillBypunto_interes_categoria fill a DataTable, and CargarFila copies each row into an instance,
' turning NULLs into 0 or empty strings. Insert, Update, InsertUpdate and Delete send the
' instance's current property values. Each runs either inside a transaction the caller passes in
' or inside one it begins, commits and rolls back itself.
Imports MySql.Data.MySqlClient

Public Class punto_interes_categoria
#Region "Campos"
    Private _id As Integer
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(value As String)
            _nombre = value
        End Set
    End Property

    Private _tipo As String
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(value As String)
            _tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Clone is the only member of this class that assigns it. Nothing here loads it from a row or
    ''' sends it to the database, and a new instance leaves it at the Char default.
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


#End Region
#Region "Otros"
    ''' <summary>
    ''' Column list shared by every SELECT in this class. It refers to the table through alias p, so
    ''' any query that uses it must give the table that alias.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.nombre,p.tipo"
        End Get
    End Property
#End Region
#Region "Constructores"
    ''' <summary>
    ''' Starts with id 0, which InsertUpdate treats as having no key yet and sends as NULL.
    ''' </summary>
    Sub New()
        id = 0
        nombre = ""
        tipo = ""
    End Sub
    ''' <summary>
    ''' Copies field by field into a fresh instance. Every member is a value type or an immutable
    ''' string, so later changes to the copy do not reach the source.
    ''' </summary>
    Public Function Clone() As punto_interes_categoria
        Dim target As New punto_interes_categoria
        With target
            .id = id
            .nombre = nombre
            .tipo = tipo

            .EstadoFila = EstadoFila
        End With
        Return target
    End Function
#End Region
#Region "Shared"
    ''' <summary>
    ''' Returns every row of the table, with no filter or ordering, as new instances. An empty table
    ''' gives an empty list, not Nothing. The adapter's Fill opens the connection itself when it is
    ''' closed and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of punto_interes_categoria)
        Using Com = New MySqlCommand()
            Dim Lista As New List(Of punto_interes_categoria)
            Dim Cmd = Com
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM punto_interes_categoria p"
            Cmd.Connection = _Conexion
            Dim Da = New MySqlDataAdapter(Com)

            Dim Dt = New DataTable
            Da.Fill(Dt)

            CargarLista(Dt, Lista)
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Appends to the list the caller supplies rather than creating one, so existing entries are
    ''' kept. The early return on zero rows leaves that list untouched.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of punto_interes_categoria))
        If Not Dt.Rows.Count > 0 Then
            Return
        End If

        For Each Fila As DataRow In Dt.Rows
            Dim O = New punto_interes_categoria
            CargarFila(Fila, O)
            Lista.Add(O)
        Next
    End Sub
#End Region
#Region "Fill's"
    ''' <summary>
    ''' Reads columns by name, so the query must select id, nombre and tipo under those names. A
    ''' NULL becomes 0 or an empty string instead of being carried into the object.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As punto_interes_categoria)

        If Not Fila("id") Is DBNull.Value Then
            O.id = Fila("id")
        Else
            O.id = 0
        End If

        If Not Fila("nombre") Is DBNull.Value Then
            O.nombre = Fila("nombre")
        Else
            O.nombre = ""
        End If

        If Not Fila("tipo") Is DBNull.Value Then
            O.tipo = Fila("tipo")
        Else
            O.tipo = ""
        End If

    End Sub
    ''' <summary>
    ''' Loads the first matching row into this instance. When no row has that id, nothing is
    ''' assigned and the instance keeps whatever values it already had.
    ''' </summary>
    Public Sub FillBypunto_interes_categoria(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Com = New MySqlCommand()
            Dim Cmd = Com
            Cmd.CommandText = "SELECT " & CAMPOS & " FROM punto_interes_categoria p WHERE id=?id"
            Cmd.Connection = _Conexion
            Cmd.Parameters.AddWithValue("id", Id)
            Dim Da = New MySqlDataAdapter(Com)
            Dim Dt = New DataTable
            Da.Fill(Dt)
            If Dt.Rows.Count > 0 Then
                Dim Fila As DataRow = Dt.Rows(0)
                CargarFila(Fila, Me)
            End If
        End Using
    End Sub
#End Region
#Region "DbAcciones"
    ''' <summary>
    ''' Inserts nombre and tipo and lets the database assign the key, which is written back to id
    ''' and returned. Without a transaction argument it opens its own and commits or rolls it back.
    ''' With one, committing and rolling back are left to the caller. A closed connection is opened
    ''' here and left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "INSERT INTO punto_interes_categoria (nombre,tipo) VALUES (?nombre,?tipo)"
                VarPar = Com.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                VarPar.Value = nombre
                VarPar = Com.Parameters.Add("?tipo", MySqlDbType.Enum)
                VarPar.Value = tipo
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' Read after the commit. LastInsertedId comes from this command's own execution, so it
            ' is the key generated by the insert above.
            id = Com.LastInsertedId
            Return Com.LastInsertedId
        Finally
            Com.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes nombre and tipo to the row whose key equals id. It returns True whenever the
    ''' statement runs without an exception, even if no row had that id.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "UPDATE punto_interes_categoria SET nombre=?nombre,tipo=?tipo WHERE id=?id"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                VarPar.Value = id
                VarPar = Com.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                VarPar.Value = nombre
                VarPar = Com.Parameters.Add("?tipo", MySqlDbType.Enum)
                VarPar.Value = tipo
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        Finally
            Com.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Upsert keyed on id. With id 0 the key is sent as NULL, so the database generates one and a
    ''' new row is inserted. With a non-zero id, an existing row with that key gets nombre and tipo
    ''' overwritten; otherwise a row is inserted under that key.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "INSERT INTO punto_interes_categoria (id,nombre,tipo) VALUES (?id,?nombre,?tipo)
 ON DUPLICATE KEY UPDATE nombre=?nombre,tipo=?tipo"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                If id = 0 Then
                    VarPar.Value = DBNull.Value
                Else
                    VarPar.Value = id
                End If

                VarPar = Com.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
                VarPar.Value = nombre
                VarPar = Com.Parameters.Add("?tipo", MySqlDbType.Enum)
                VarPar.Value = tipo
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            ' id is replaced only when the driver reports a positive key. When it reports 0, id
            ' keeps its value, while the raw reported value is still returned.
            If Com.LastInsertedId > 0 Then
                id = Com.LastInsertedId
            End If

            Return Com.LastInsertedId
        Finally
            Com.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row whose key equals id. It returns True whenever no exception occurs, whether
    ''' or not a row was actually deleted.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean

        Dim VarPar As New MySqlParameter
        Dim Tran As MySqlTransaction
        Dim Com = New MySqlCommand()
        Try
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            Com.Transaction = Tran
            Com.Connection = _Conexion

            Try
                Com.CommandText = "DELETE FROM punto_interes_categoria WHERE id=?id"
                VarPar = Com.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                VarPar.Value = id
                Com.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try

            Return True
        Finally
            Com.Dispose()
        End Try
    End Function

#End Region

End Class
