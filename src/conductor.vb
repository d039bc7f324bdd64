' Maps rows of the conductor table to objects and writes them back through parameterised MySQL
' commands. Reads go through FillList or FillByconductor: each fills a DataTable using the CAMPOS
' column list and hands every row to CargarFila. Writes go through Insert, Update, InsertUpdate
' and Delete, which share one pattern. Each opens the connection if it is closed, then uses the
' caller's transaction or starts its own. It runs one statement and commits or rolls back only a
' transaction it started itself. A fixed sentinel date, set by the constructor and by CargarFila,
' stands in for a NULL date.
Imports MySql.Data.MySqlClient


Public Class conductor

#Region "Campos"

    Private _id As Integer
    Private _nombre As String
    Private _domicilio As String
    Private _fecha_asignacion_vehiculo As DateTime
    Private _vencimiento_licencia As DateTime
    ''' <summary>
    ''' EstadoFila lives only in memory. CAMPOS leaves it out, CargarFila never sets it and no
    ''' statement writes it, so it holds whatever a caller or Clone assigned, or the Char default.
    ''' </summary>
    Private _EstadoFila As Char

    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property

    Public Property domicilio() As String
        Get
            Return _domicilio
        End Get
        Set(ByVal Value As String)
            _domicilio = Value
        End Set
    End Property

    Public Property fecha_asignacion_vehiculo() As DateTime
        Get
            Return _fecha_asignacion_vehiculo
        End Get
        Set(ByVal Value As DateTime)
            _fecha_asignacion_vehiculo = Value
        End Set
    End Property

    Public Property vencimiento_licencia() As DateTime
        Get
            Return _vencimiento_licencia
        End Get
        Set(ByVal Value As DateTime)
            _vencimiento_licencia = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Every column carries the "c." prefix, so any query using this list must alias the conductor
    ''' table as c, as the SELECTs below do.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.nombre,c.domicilio,c.fecha_asignacion_vehiculo,c.vencimiento_licencia"
        End Get
    End Property

    ''' <summary>
    ''' These defaults match what CargarFila assigns for NULL columns, so a new object and one
    ''' loaded from an all-NULL row hold the same values. The date strings are converted to DateTime
    ''' on assignment. EstadoFila stays at its Char default.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        domicilio = ""
        fecha_asignacion_vehiculo = "1900-01-01 00:00:00"
        vencimiento_licencia = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Copies every field, including EstadoFila, into a fresh object, so edits to the copy leave
    ''' this instance untouched.
    ''' </summary>
    Public Function Clone() As conductor
        Dim o As New conductor
        With o
            .id = Me.id
            .nombre = Me.nombre
            .domicilio = Me.domicilio
            .fecha_asignacion_vehiculo = Me.fecha_asignacion_vehiculo
            .vencimiento_licencia = Me.vencimiento_licencia
            .EstadoFila = Me.EstadoFila
        End With
        Return o
    End Function

    ''' <summary>
    ''' Loads every row of the table, with no filter or ordering. The adapter's Fill opens a closed
    ''' connection and returns it to the state it found, so the caller may pass an open or a closed
    ''' connection. An empty table yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As List(Of conductor)
        Using sqlComm As MySqlCommand = New MySqlCommand()
            Dim ListaR As New List(Of conductor)
            With sqlComm
                .CommandText = "SELECT " & CAMPOS & " FROM conductor c"
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(sqlComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, ListaR)
            End With

            Return ListaR
        End Using
    End Function

    ''' <summary>
    ''' Builds one new object per row through CargarFila and appends it in row order. With zero rows
    ''' the list is left as passed in.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of conductor))
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            For Each Fila In Dt.Rows
                Dim O As New conductor
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each column is tested for DBNull first, because CInt or CStr on DBNull would throw; NULL
    ''' becomes 0, "" or the sentinel date. Dates are rebuilt by parsing the value's string form
    ''' with DateTime.Parse, so they pass through the current culture's format. Example: a row with
    ''' id 7 and nombre NULL loads as id 7 with nombre "".
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As conductor)
        If Not Fila("id") Is DBNull.Value Then O.id = CInt(Fila("id")) Else O.id = 0
        If Not Fila("nombre") Is DBNull.Value Then O.nombre = CStr(Fila("nombre")) Else O.nombre = ""
        If Not Fila("domicilio") Is DBNull.Value Then O.domicilio = CStr(Fila("domicilio")) Else O.domicilio = ""
        If Not Fila("fecha_asignacion_vehiculo") Is DBNull.Value Then O.fecha_asignacion_vehiculo = DateTime.Parse(Fila("fecha_asignacion_vehiculo").ToString()) Else O.fecha_asignacion_vehiculo = "1900-01-01 00:00:00"
        If Not Fila("vencimiento_licencia") Is DBNull.Value Then O.vencimiento_licencia = DateTime.Parse(Fila("vencimiento_licencia").ToString()) Else O.vencimiento_licencia = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Loads into this instance instead of returning a new object, taking only the first returned
    ''' row. If no row matches Id, every field keeps its previous value, so a caller that must
    ''' detect a miss has to check a field such as id afterwards.
    ''' </summary>
    Public Sub FillByconductor(ByVal Id As Integer, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using sqlComm As MySqlCommand = New MySqlCommand()
            With sqlComm
                .CommandText = "SELECT " & CAMPOS & " FROM conductor c WHERE id=?id"
                .Connection = _Conexion

                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(sqlComm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Row As DataRow = Dt.Rows(0)
                    CargarFila(Row, Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the current values without id, then stores the generated key in id and returns it.
    ''' When _tran is Nothing the method owns a transaction and commits it; when a transaction is
    ''' passed in, commit and rollback stay with the caller. The connection is opened if closed and
    ''' is not closed here.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "INSERT INTO conductor (nombre,domicilio,fecha_asignacion_vehiculo,vencimiento_licencia) VALUES (?nombre,?domicilio,?fecha_asignacion_vehiculo,?vencimiento_licencia)"
                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 30)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?domicilio", MySqlDbType.VarChar, 100)
                param.Value = Me.domicilio

                param = Command.Parameters.Add("?fecha_asignacion_vehiculo", MySqlDbType.Date, 0)
                ' A fecha_asignacion_vehiculo still equal to the sentinel date is sent as NULL
                ' instead of that date.
                If Me.fecha_asignacion_vehiculo = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = Me.fecha_asignacion_vehiculo

                param = Command.Parameters.Add("?vencimiento_licencia", MySqlDbType.Date, 0)
                param.Value = Me.vencimiento_licencia

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                ' An owned transaction is rolled back first. The failure then reaches callers as a
                ' plain Exception carrying only the message, without the original exception type
                ' or stack trace.
                Throw New Exception(myex.Message)
            End Try

            ' Placed after the Try, so it runs only when the insert succeeded. LastInsertedId is a
            ' Long and is narrowed into the Integer id.
            Me.id = Command.LastInsertedId
            Return Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Writes every column of the row whose key equals id and returns True; a failure throws rather
    ''' than returning False. The affected row count is not checked, so an id with no matching row
    ''' still returns True.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "UPDATE conductor SET nombre=?nombre,domicilio=?domicilio,fecha_asignacion_vehiculo=?fecha_asignacion_vehiculo,vencimiento_licencia=?vencimiento_licencia WHERE id=?id"
                param = Command.Parameters.Add("?id", MySqlDbType.Int24, 6)
                param.Value = Me.id

                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 30)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?domicilio", MySqlDbType.VarChar, 100)
                param.Value = Me.domicilio

                param = Command.Parameters.Add("?fecha_asignacion_vehiculo", MySqlDbType.Date, 0)
                If Me.fecha_asignacion_vehiculo = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = Me.fecha_asignacion_vehiculo

                param = Command.Parameters.Add("?vencimiento_licencia", MySqlDbType.Date, 0)
                param.Value = Me.vencimiento_licencia

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)

            End Try

            Return True
        End Using

    End Function

    ''' <summary>
    ''' Upserts this object. With id 0 the key is sent as NULL; any other id inserts that key or, on
    ''' a duplicate key, overwrites that row's columns. The return value is the raw LastInsertedId
    ''' reported by the command.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "INSERT INTO conductor (id,nombre,domicilio,fecha_asignacion_vehiculo,vencimiento_licencia) VALUES (?id,?nombre,?domicilio,?fecha_asignacion_vehiculo,?vencimiento_licencia)
 ON DUPLICATE KEY UPDATE nombre=?nombre,domicilio=?domicilio,fecha_asignacion_vehiculo=?fecha_asignacion_vehiculo,vencimiento_licencia=?vencimiento_licencia"
                param = Command.Parameters.Add("?id", MySqlDbType.Int24, 6)
                ' Comparing an Integer with Nothing compares it with 0, so this branch tests for
                ' id = 0.
                If Me.id = Nothing Then param.Value = DBNull.Value Else param.Value = Me.id

                param = Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 30)
                param.Value = Me.nombre

                param = Command.Parameters.Add("?domicilio", MySqlDbType.VarChar, 100)
                param.Value = Me.domicilio

                param = Command.Parameters.Add("?fecha_asignacion_vehiculo", MySqlDbType.Date, 0)
                If Me.fecha_asignacion_vehiculo = "1900-01-01 00:00:00" Then param.Value = DBNull.Value Else param.Value = Me.fecha_asignacion_vehiculo

                param = Command.Parameters.Add("?vencimiento_licencia", MySqlDbType.Date, 0)
                param.Value = Me.vencimiento_licencia

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)

            End Try

            ' id is replaced only when LastInsertedId is positive, so an id the object already
            ' holds is kept when zero is reported.
            If Command.LastInsertedId > 0 Then Me.id = Command.LastInsertedId
            Return Command.LastInsertedId
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row whose key equals id and returns True. The object itself keeps all its
    ''' fields, including id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As New MySqlParameter
        Dim myTrans As MySql.Data.MySqlClient.MySqlTransaction
        Using Command As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                myTrans = _Conexion.BeginTransaction()
            Else
                myTrans = _tran
            End If
            Command.Transaction = myTrans
            Command.Connection = _Conexion
            Try
                Command.CommandText = "DELETE FROM conductor WHERE id=?id"
                param = Command.Parameters.Add("?id", MySqlDbType.Int24, 6)
                param.Value = Me.id

                Command.ExecuteNonQuery()
                If _tran Is Nothing Then
                    myTrans.Commit()
                End If
            Catch myex As Exception
                If _tran Is Nothing Then
                    myTrans.Rollback()
                End If
                Throw New Exception(myex.Message)
            End Try

            Return True
        End Using
    End Function

End Class
