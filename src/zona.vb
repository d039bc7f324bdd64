' Maps rows of the MySQL zona table to zona objects and writes them back with single-row commands.
' Reads go through CAMPOS and CargarFila, which turn NULL columns into 0 or an empty string, while
' the write methods turn an empty color back into NULL. Related records (the cliente, limite list
' and punto_interes list) load lazily on first access through the session connection and are
' cached in their fields. Every write method either joins a transaction the caller passes or
' opens, commits and rolls back its own.
Imports MySql.Data.MySqlClient


Public Class zona
	Private _id As Integer
	Private _nombre As String
	Private _descripcion As String
	Private _color As String
	Private _entidad_id As Integer
	Private _EstadoFila As Char
	Private _Cliente As cliente
	Private _lstLimite As List(Of limite)
	Private _lstPuntoInteres As List(Of punto_interes)


    ''' <summary>
    ''' Builds the polygon text from lstLimite in list order, so reading it can trigger that lazy
    ''' load. Each point adds "lat lng," and the result keeps a trailing comma: limits A and B give
    ''' "latA lngA,latB lngB,", and an empty list gives "".
    ''' </summary>
    Public ReadOnly Property vPoligono As String
        Get
            Dim Poligono As String = ""

            For Each oL As limite In Me.lstLimite
                Poligono = Poligono & oL.punto.lat2string & " " & oL.punto.lng2string & ","
            Next

            Return Poligono
        End Get
    End Property

	Public Property id As Integer
		Get
            Return _id
        End Get

		Set(Value As Integer)
            _id = Value
        End Set
    End Property
	Public Property nombre As String
		Get
            Return _nombre
        End Get

		Set(Value As String)
            _nombre = Value
        End Set
    End Property
	Public Property descripcion As String
		Get
            Return _descripcion
        End Get

		Set(Value As String)
            _descripcion = Value
        End Set
    End Property
	Public Property color As String
		Get
            Return _color
        End Get

		Set(Value As String)
            _color = Value
        End Set
    End Property
	Public Property entidad_id As Integer
		Get
            Return _entidad_id
        End Get

		Set(Value As Integer)
            _entidad_id = Value
        End Set
    End Property
    Public Property EstadoFila As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property


#Region "Modelos Relacionados"
    ''' <summary>
    ''' Lazy getter. With entidad_id of 0 or less it caches an empty cliente without querying.
    ''' Because the result is cached, changing entidad_id later does not reload it unless Cliente is
    ''' first set to Nothing.
    ''' </summary>
    Public Property Cliente() As cliente
        Get
            If _Cliente Is Nothing Then
                _Cliente = New cliente
                If _entidad_id > 0 Then
                    _Cliente.FillBycliente(_entidad_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Cliente
        End Get
        Set(ByVal Value As cliente)
            _Cliente = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads the limits for the current id on first read and caches them. An unsaved zona (id 0)
    ''' queries zone 0. Set the property to Nothing to force a reload after id changes.
    ''' </summary>
    Public Property lstLimite() As List(Of limite)
        Get
            If _lstLimite Is Nothing Then
                _lstLimite = New List(Of limite)
                _lstLimite = limite.FillListByZona(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstLimite
        End Get
        Set(value As List(Of limite))
            _lstLimite = value
        End Set
    End Property
    Public Property lstPuntoInteres() As List(Of punto_interes)
        Get
            If _lstPuntoInteres Is Nothing Then
                ' The empty list is replaced at once by the loaded one, so the getter returns
                ' whatever FillListByZona returns.
                _lstPuntoInteres = New List(Of punto_interes)
                _lstPuntoInteres = punto_interes.FillListByZona(Me.id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _lstPuntoInteres
        End Get
        Set(value As List(Of punto_interes))
            _lstPuntoInteres = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Column list for every SELECT here, so queries must alias the table as z. CargarFila reads
    ''' these same names, and a column added here must also be read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "z.id,z.nombre,z.descripcion,z.color,z.entidad_id"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set and keeps the default Char value, and the related records stay Nothing
    ''' until first accessed.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.nombre = ""
        Me.descripcion = ""
        Me.color = ""
        Me.entidad_id = 0
    End Sub
    ''' <summary>
    ''' Copies only the scalar fields. The cached Cliente and lists are not carried over, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As zona
        Dim cloned As New zona()
        With cloned
            .id = Me.id
            .nombre = Me.nombre
            .descripcion = Me.descripcion
            .color = Me.color
            .entidad_id = Me.entidad_id
            .EstadoFila = Me.EstadoFila
        End With
        Return cloned
    End Function


    ''' <summary>
    ''' Returns every row of the table with no filter. An empty table gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of zona)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of zona)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM zona z"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    Public Shared Function FillListByCliente(entidad_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of zona)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of zona)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM zona z" & vbCrLf
                .CommandText &= "WHERE entidad_id = ?entidad_id"
                ' Bound as a parameter, so the value is never spliced into the SQL text.
                .Parameters.AddWithValue("?entidad_id", entidad_id)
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
    ''' Each row becomes a new zona appended in table order. Lista is filled in place, so callers
    ''' must pass a list they already own.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of zona))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New zona
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column maps to the same default the constructor sets (0 or ""). A NULL color
    ''' therefore reads back as "", which Insert and Update turn into NULL again.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As zona)
        If Fila("id") IsNot DBNull.Value Then
            O.id = CInt(Fila("id"))
        Else
            O.id = 0
        End If
        If Fila("nombre") IsNot DBNull.Value Then
            O.nombre = CStr(Fila("nombre"))
        Else
            O.nombre = ""
        End If
        If Fila("descripcion") IsNot DBNull.Value Then
            O.descripcion = CStr(Fila("descripcion"))
        Else
            O.descripcion = ""
        End If
        If Fila("color") IsNot DBNull.Value Then
            O.color = CStr(Fila("color"))
        Else
            O.color = ""
        End If
        If Fila("entidad_id") IsNot DBNull.Value Then
            O.entidad_id = CInt(Fila("entidad_id"))
        Else
            O.entidad_id = 0
        End If
    End Sub

    ''' <summary>
    ''' Overwrites this instance from the first matching row. If no row matches, the fields keep
    ''' their current values, so check id afterwards. Cached related records are not cleared.
    ''' </summary>
    Public Sub FillByzona(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM zona z WHERE id=?id"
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

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim MyParam As New MySqlParameter
        Dim pTran As MySqlTransaction
        Using Cmd As New MySqlCommand
            ' The connection is opened if closed and left open afterwards, so closing it is the
            ' caller's job.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' Transaction ownership: with no _tran this method starts, commits and rolls back its
            ' own transaction. With a caller's transaction it does neither, and the caller decides
            ' the outcome.
            If _tran Is Nothing Then
                pTran = _Conexion.BeginTransaction
            Else
                pTran = _tran
            End If
            Cmd.Transaction = pTran
            Cmd.Connection = _Conexion
            Try
                ' id is left out so the database assigns it, and it is read back from
                ' LastInsertedId below.
                Cmd.CommandText = "INSERT INTO zona (nombre,descripcion,color,entidad_id) VALUES (?nombre,?descripcion,?color,?entidad_id)"
                MyParam = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 100)
                MyParam.Value = Me.nombre
                MyParam = Cmd.Parameters.Add("?descripcion", MySqlDbType.String, 200)
                MyParam.Value = Me.descripcion
                MyParam = Cmd.Parameters.Add("?color", MySqlDbType.VarChar, 10)
                ' An empty color is stored as NULL rather than as an empty string.
                If Me.color = "" Then
                    MyParam.Value = DBNull.Value
                Else
                    MyParam.Value = Me.color
                End If
                MyParam = Cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.entidad_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                ' Rethrows as a plain Exception that carries only the original message.
                Throw New Exception(ex.Message)
            End Try
            ' Runs only after a successful execute, so on failure id keeps its previous value.
            Me.id = CInt(Cmd.LastInsertedId)
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function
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
                ' The WHERE clause matches on the current id. The number of affected rows is not
                ' checked, so an id with no row still returns True.
                Cmd.CommandText = "UPDATE zona SET nombre=?nombre,descripcion=?descripcion,color=?color,entidad_id=?entidad_id WHERE id=?id"
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                MyParam.Value = Me.id
                MyParam = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 100)
                MyParam.Value = Me.nombre
                MyParam = Cmd.Parameters.Add("?descripcion", MySqlDbType.String, 200)
                MyParam.Value = Me.descripcion
                MyParam = Cmd.Parameters.Add("?color", MySqlDbType.VarChar, 10)
                If Me.color = "" Then
                    MyParam.Value = DBNull.Value
                Else
                    MyParam.Value = Me.color
                End If
                MyParam = Cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.entidad_id
                Cmd.ExecuteNonQuery()
                ' Commits only a transaction this method opened itself.
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Success is reported only as True; every failure surfaces as the exception thrown
            ' above.
            Return True
        End Using
    End Function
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
                ' Upsert. A new row is inserted, or the row whose key already exists has its other
                ' columns overwritten.
                Cmd.CommandText = "INSERT INTO zona (id,nombre,descripcion,color,entidad_id) VALUES (?id,?nombre,?descripcion,?color,?entidad_id)" & vbCrLf & _
                    " ON DUPLICATE KEY UPDATE nombre=?nombre,descripcion=?descripcion,color=?color,entidad_id=?entidad_id"
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' An id of 0 is sent as NULL so the database assigns a new key. Any other id
                ' targets that row, inserting it with that id if it does not exist.
                If Me.id = 0 Then
                    MyParam.Value = DBNull.Value
                Else
                    MyParam.Value = Me.id
                End If
                MyParam = Cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 100)
                MyParam.Value = Me.nombre
                MyParam = Cmd.Parameters.Add("?descripcion", MySqlDbType.String, 200)
                MyParam.Value = Me.descripcion
                MyParam = Cmd.Parameters.Add("?color", MySqlDbType.VarChar, 10)
                If Me.color = "" Then
                    MyParam.Value = DBNull.Value
                Else
                    MyParam.Value = Me.color
                End If
                MyParam = Cmd.Parameters.Add("?entidad_id", MySqlDbType.UInt32, 10)
                MyParam.Value = Me.entidad_id
                Cmd.ExecuteNonQuery()
                If _tran Is Nothing Then pTran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then pTran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only when the driver reports a positive value, so a 0 report keeps
            ' the existing id. The return value is the reported id as is.
            If Cmd.LastInsertedId > 0 Then Me.id = CInt(Cmd.LastInsertedId)
            Return CInt(Cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes by the current id within the same transaction scheme. It returns True even when no
    ''' row matched, for example when id is 0.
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
                Cmd.CommandText = "DELETE FROM zona WHERE id=?id"
                MyParam = Cmd.Parameters.Add("?id", MySqlDbType.UInt24, 5)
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
