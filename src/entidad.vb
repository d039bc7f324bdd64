' Maps rows of the MySQL table entidad to objects and back. The shared FillList and
' FillListByLocalidad run a SELECT over the CAMPOS column list into a DataTable, and CargarLista
' turns each row into an object through CargarFila. FillByentidad reloads the current instance by
' id. Insert, Update, InsertUpdate and Delete write the instance's fields, either inside a
' transaction they own or inside one the caller passes. Empty strings, zero numbers and the
' 1900-01-01 date act as "no value", and they are converted to and from SQL NULL on the way out
' and in.
Imports MySql.Data.MySqlClient
Public Class entidad
  Property id As Int32
  Property nya As String
  Property mail As String
  Property domicilio As String
  Property fecha_nac As Date
  Property documento As Int32
  Property tipo_doc As String
  Property sexo As String
  Property observacion As String
  Property activo As Int32
  Property localidad_id As Int32
  ''' <summary>
  ''' Only Clone copies this field; none of the database methods in the class read or write it.
  ''' </summary>
  Property EstadoFila As Char
  ''' <summary>
  ''' Cache for the Localidad property, filled on the first read or by the setter.
  ''' </summary>
  Private _Localidad As localidad
  Private _lstCliente As List(Of cliente)
  Property Localidad As localidad
    Get
      If _Localidad Is Nothing Then
        _Localidad = New localidad
        ' Uses the backing field of localidad_id. An id of 0 or less skips the lookup, so the
        ' property returns an empty localidad rather than Nothing.
        If _localidad_id > 0 Then
          ' The lookup runs against the in-memory list ClsEnumerados.Instancia.lstLocalidad, not
          ' the database. If no entry matches, the empty localidad created above stays cached.
          ' Because the result is cached, a later change to localidad_id does not change what this
          ' property returns unless Localidad is assigned again.
          Dim oQ = From p In ClsEnumerados.Instancia.lstLocalidad
                   Where p.id = localidad_id
          If oQ.Count() > 0 Then
            _Localidad = oQ.First
          End If
        End If
      End If
      Return _Localidad
    End Get
    Set
      _Localidad = Value
    End Set
  End Property
  ''' <summary>
  ''' Column list qualified with the alias e, so any query that uses it must name the table as
  ''' "entidad e". CargarFila reads these same columns by name.
  ''' </summary>
  Shared ReadOnly Property CAMPOS As String
    Get
      Return "e.id,e.nya,e.mail,e.domicilio,e.fecha_nac,e.documento,e.tipo_doc,e.sexo,e.observacion,e.activo,e.localidad_id"
    End Get
  End Property

  Sub New()
    id = 0
    nya = ""
    mail = ""
    domicilio = ""
    ' The string converts to 1900-01-01 midnight, which the class uses as the "no birth date"
    ' marker. The write methods compare against this exact value to send NULL, and CargarFila
    ' restores it when the column is NULL.
    fecha_nac = "1900-01-01 00:00:00"
    documento = 0
    tipo_doc = ""
    sexo = ""
    observacion = ""
    activo = 0
    localidad_id = 0
  End Sub
  ''' <summary>
  ''' Copies every scalar field, including EstadoFila. The cached Localidad is not copied, so the
  ''' clone looks up its own localidad on first access.
  ''' </summary>
  Function Clone() As entidad
    Dim _N As New entidad
    With _N
      .id = id
      .nya = nya
      .mail = mail
      .domicilio = domicilio
      .fecha_nac = fecha_nac
      .documento = documento
      .tipo_doc = tipo_doc
      .sexo = sexo
      .observacion = observacion
      .activo = activo
      .localidad_id = localidad_id
      .EstadoFila = EstadoFila
    End With
    Return _N
  End Function
  ''' <summary>
  ''' Loads every row of the table with no filter. If the connection is closed, the data adapter
  ''' opens it for the fill and closes it again. An empty table gives an empty list, not Nothing.
  ''' </summary>
  Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of entidad)
    Using cmd As New MySqlCommand
      Dim _Lista As New List(Of entidad)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM entidad e"
        .Connection = _Conexion
        Dim dap As New MySqlDataAdapter(cmd)
        Dim dt As New DataTable
        dap.Fill(dt)
        CargarLista(dt, _Lista)
      End With
      Return _Lista
    End Using
  End Function
  ''' <summary>
  ''' Same as FillList but filtered through a bound parameter, so only rows whose localidad_id
  ''' equals the argument are returned.
  ''' </summary>
  Shared Function FillListByLocalidad(localidad_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of entidad)
    Using cmd As New MySqlCommand
      Dim _Lista As New List(Of entidad)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM entidad e" & vbCrLf
        .CommandText &= "WHERE localidad_id = ?localidad_id"
        .Parameters.AddWithValue("?localidad_id", localidad_id)
        .Connection = _Conexion
        Dim dap As New MySqlDataAdapter(cmd)
        Dim dt As New DataTable
        dap.Fill(dt)
        CargarLista(dt, _Lista)
      End With
      Return _Lista
    End Using
  End Function

  ''' <summary>
  ''' Appends one new object per row to the caller's list, keeping the DataTable's row order. The
  ''' list is not cleared first.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of entidad))
    If Dt.Rows.Count > 0 Then
      For Each Fila As DataRow In Dt.Rows
        Dim _nuevo = New entidad
        CargarFila(Fila, _nuevo)
        Lista.Add(_nuevo)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Each column that is NULL gets the same default the constructor sets. That makes a
  ''' save-then-load round trip stable: for example, documento 0 is written as NULL and read back as
  ''' 0.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As entidad)
    If Fila("id") IsNot DBNull.Value Then
      O.id = Fila.Item("id")
    Else
      O.id = 0
    End If
    If Fila("nya") IsNot DBNull.Value Then
      O.nya = Fila.Item("nya")
    Else
      O.nya = ""
    End If
    If Fila("mail") IsNot DBNull.Value Then
      O.mail = Fila.Item("mail")
    Else
      O.mail = ""
    End If
    If Fila("domicilio") IsNot DBNull.Value Then
      O.domicilio = Fila.Item("domicilio")
    Else
      O.domicilio = ""
    End If
    If Fila("fecha_nac") IsNot DBNull.Value Then
      ' The date goes through its string form and Date.Parse, so the parse depends on the current
      ' culture's date format.
      O.fecha_nac = Date.Parse(Fila.Item("fecha_nac").ToString)
    Else
      O.fecha_nac = "1900-01-01 00:00:00"
    End If
    If Fila("documento") IsNot DBNull.Value Then
      O.documento = Fila.Item("documento")
    Else
      O.documento = 0
    End If
    If Fila("tipo_doc") IsNot DBNull.Value Then
      O.tipo_doc = Fila.Item("tipo_doc")
    Else
      O.tipo_doc = ""
    End If
    If Fila("sexo") IsNot DBNull.Value Then
      O.sexo = Fila.Item("sexo")
    Else
      O.sexo = ""
    End If
    If Fila("observacion") IsNot DBNull.Value Then
      O.observacion = Fila.Item("observacion")
    Else
      O.observacion = ""
    End If
    If Fila("activo") IsNot DBNull.Value Then
      O.activo = Fila.Item("activo")
    Else
      O.activo = 0
    End If
    If Fila("localidad_id") IsNot DBNull.Value Then
      O.localidad_id = Fila.Item("localidad_id")
    Else
      O.localidad_id = 0
    End If
  End Sub

  ''' <summary>
  ''' Overwrites this instance's fields with the row whose id matches. If no row matches, the object
  ''' is left exactly as it was, and no error is raised.
  ''' </summary>
  Sub FillByentidad(Id As Int32, ByRef _Conexion As MySqlConnection)
    Using cmd As New MySqlCommand
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM entidad e WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim da As New MySqlDataAdapter(cmd)
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
          Dim row As DataRow = dt.Rows(0)
          CargarFila(row, Me)
        End If
      End With
    End Using
  End Sub
  ''' <summary>
  ''' Inserts the row without an id so the database generates one. It then stores that id in Me.id
  ''' and also returns it; for example, a generated key of 42 sets id to 42 and returns 42.
  ''' </summary>
  Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Dim _Parameter As New MySqlParameter
    Dim _returnValue As Int32
    Dim oTran As MySqlTransaction
    Using oCmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      ' With no transaction supplied, the method opens and finishes its own. With a caller's
      ' transaction, it neither commits nor rolls back, leaving that to the caller.
      If _tran Is Nothing Then
        oTran = _Conexion.BeginTransaction()
      Else
        oTran = _tran
      End If
      With oCmd
        .Transaction = oTran
        .Connection = _Conexion
        Try
          .CommandText = "INSERT INTO entidad (nya,mail,domicilio,fecha_nac,documento,tipo_doc,sexo,observacion,activo,localidad_id) VALUES (?nya,?mail,?domicilio,?fecha_nac,?documento,?tipo_doc,?sexo,?observacion,?activo,?localidad_id)"
          _Parameter = .Parameters.Add("?nya", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.nya
          _Parameter = .Parameters.Add("?mail", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.mail
          ' Empty domicilio, sexo and observacion are sent as NULL, and so are documento 0 and the
          ' 1900-01-01 date. In contrast, nya, mail and tipo_doc are sent as they are, even when
          ' empty.
          _Parameter = .Parameters.Add("?domicilio", MySqlDbType.VarChar, 120) : If Me.domicilio = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.domicilio
          _Parameter = .Parameters.Add("?fecha_nac", MySqlDbType.Date, 0) : If Me.fecha_nac = "1900-01-01 00:00:00" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.fecha_nac
          _Parameter = .Parameters.Add("?documento", MySqlDbType.Int32, 11) : If Me.documento = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.documento
          _Parameter = .Parameters.Add("?tipo_doc", MySqlDbType.VarChar, 5) : _Parameter.Value = Me.tipo_doc
          _Parameter = .Parameters.Add("?sexo", MySqlDbType.VarChar, 10) : If Me.sexo = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.sexo
          _Parameter = .Parameters.Add("?observacion", MySqlDbType.VarChar, 250) : If Me.observacion = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.observacion
          _Parameter = .Parameters.Add("?activo", MySqlDbType.UInt16, 3) : _Parameter.Value = Me.activo
          _Parameter = .Parameters.Add("?localidad_id", MySqlDbType.UInt32, 10) : _Parameter.Value = Me.localidad_id
          .ExecuteNonQuery()
          If _tran Is Nothing Then
            oTran.Commit()
          End If
        Catch ex As Exception
          If _tran Is Nothing Then
            oTran.Rollback()
          End If
          ' The original exception is replaced by a plain Exception that carries only its message.
          Throw New Exception(ex.Message)
        End Try
        ' This line is reached only after a successful ExecuteNonQuery; a failure has already
        ' thrown above.
        Me.id = CInt(.LastInsertedId)
        _returnValue = CInt(.LastInsertedId)
      End With
      Return _returnValue
    End Using
  End Function
  ''' <summary>
  ''' Writes every column of the row matching Me.id, using the same NULL conversions as Insert.
  ''' </summary>
  Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Parameter As New MySqlParameter
    Dim oTran As MySqlTransaction
    Using oCmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        oTran = _Conexion.BeginTransaction()
      Else
        oTran = _tran
      End If
      With oCmd
        .Transaction = oTran
        .Connection = _Conexion
        Try
          .CommandText = "UPDATE entidad SET nya=?nya,mail=?mail,domicilio=?domicilio,fecha_nac=?fecha_nac,documento=?documento,tipo_doc=?tipo_doc,sexo=?sexo,observacion=?observacion,activo=?activo,localidad_id=?localidad_id WHERE id=?id"
          ' When no row has this id, nothing changes and no error is raised.
          _Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10) : _Parameter.Value = Me.id
          _Parameter = .Parameters.Add("?nya", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.nya
          _Parameter = .Parameters.Add("?mail", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.mail
          _Parameter = .Parameters.Add("?domicilio", MySqlDbType.VarChar, 120) : If Me.domicilio = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.domicilio
          _Parameter = .Parameters.Add("?fecha_nac", MySqlDbType.Date, 0) : If Me.fecha_nac = "1900-01-01 00:00:00" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.fecha_nac
          _Parameter = .Parameters.Add("?documento", MySqlDbType.Int32, 11) : If Me.documento = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.documento
          _Parameter = .Parameters.Add("?tipo_doc", MySqlDbType.VarChar, 5) : _Parameter.Value = Me.tipo_doc
          _Parameter = .Parameters.Add("?sexo", MySqlDbType.VarChar, 10) : If Me.sexo = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.sexo
          _Parameter = .Parameters.Add("?observacion", MySqlDbType.VarChar, 250) : If Me.observacion = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.observacion
          _Parameter = .Parameters.Add("?activo", MySqlDbType.UInt16, 3) : _Parameter.Value = Me.activo
          _Parameter = .Parameters.Add("?localidad_id", MySqlDbType.UInt32, 10) : _Parameter.Value = Me.localidad_id
          .ExecuteNonQuery()
          If _tran Is Nothing Then
            oTran.Commit()
          End If
        Catch ex As Exception
          If _tran Is Nothing Then
            oTran.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try
      End With
      ' True means only that no exception occurred; the number of affected rows is not checked.
      Return True
    End Using
  End Function
  ''' <summary>
  ''' Upsert in one statement. If id is 0 it is sent as NULL so the database generates a key. If the
  ''' id already exists, ON DUPLICATE KEY UPDATE overwrites the other columns instead of failing.
  ''' </summary>
  Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Dim _Parameter As New MySqlParameter
    Dim _returnValue As Int32
    Dim oTran As MySqlTransaction
    Using oCmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        oTran = _Conexion.BeginTransaction()
      Else
        oTran = _tran
      End If
      With oCmd
        .Transaction = oTran
        .Connection = _Conexion
        Try
          .CommandText = "INSERT INTO entidad (id,nya,mail,domicilio,fecha_nac,documento,tipo_doc,sexo,observacion,activo,localidad_id) VALUES (?id,?nya,?mail,?domicilio,?fecha_nac,?documento,?tipo_doc,?sexo,?observacion,?activo,?localidad_id)" & vbCrLf _
          & " ON DUPLICATE KEY UPDATE nya=?nya,mail=?mail,domicilio=?domicilio,fecha_nac=?fecha_nac,documento=?documento,tipo_doc=?tipo_doc,sexo=?sexo,observacion=?observacion,activo=?activo,localidad_id=?localidad_id"
          ' The id parameter appears only in the VALUES part, so the update branch never changes
          ' the key.
          _Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10) : If Me.id = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.id
          _Parameter = .Parameters.Add("?nya", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.nya
          _Parameter = .Parameters.Add("?mail", MySqlDbType.VarChar, 40) : _Parameter.Value = Me.mail
          _Parameter = .Parameters.Add("?domicilio", MySqlDbType.VarChar, 120) : If Me.domicilio = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.domicilio
          _Parameter = .Parameters.Add("?fecha_nac", MySqlDbType.Date, 0) : If Me.fecha_nac = "1900-01-01 00:00:00" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.fecha_nac
          _Parameter = .Parameters.Add("?documento", MySqlDbType.Int32, 11) : If Me.documento = 0 Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.documento
          _Parameter = .Parameters.Add("?tipo_doc", MySqlDbType.VarChar, 5) : _Parameter.Value = Me.tipo_doc
          _Parameter = .Parameters.Add("?sexo", MySqlDbType.VarChar, 10) : If Me.sexo = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.sexo
          _Parameter = .Parameters.Add("?observacion", MySqlDbType.VarChar, 250) : If Me.observacion = "" Then _Parameter.Value = DBNull.Value Else _Parameter.Value = Me.observacion
          _Parameter = .Parameters.Add("?activo", MySqlDbType.UInt16, 3) : _Parameter.Value = Me.activo
          _Parameter = .Parameters.Add("?localidad_id", MySqlDbType.UInt32, 10) : _Parameter.Value = Me.localidad_id
          .ExecuteNonQuery()
          If _tran Is Nothing Then
            oTran.Commit()
          End If
        Catch ex As Exception
          If _tran Is Nothing Then
            oTran.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try
        ' Me.id changes only when the driver reports a positive generated id. Otherwise the id
        ' already on the object is kept. The raw LastInsertedId is still returned below, even when
        ' it is 0.
        If .LastInsertedId > 0 Then
          Me.id = CInt(.LastInsertedId)
        End If
        _returnValue = CInt(.LastInsertedId)
      End With
      Return _returnValue
    End Using
  End Function
  ''' <summary>
  ''' Deletes the row whose key equals Me.id, using the same transaction handling as Insert. The
  ''' object's fields are left untouched.
  ''' </summary>
  Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Parameter As New MySqlParameter
    Dim oTran As MySqlTransaction
    Using oCmd As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        oTran = _Conexion.BeginTransaction()
      Else
        oTran = _tran
      End If
      With oCmd
        .Transaction = oTran
        .Connection = _Conexion
        Try
          .CommandText = "DELETE FROM entidad WHERE id=?id"
          _Parameter = .Parameters.Add("?id", MySqlDbType.UInt32, 10) : _Parameter.Value = Me.id
          .ExecuteNonQuery()
          If _tran Is Nothing Then
            oTran.Commit()
          End If
        Catch ex As Exception
          If _tran Is Nothing Then
            oTran.Rollback()
          End If
          Throw New Exception(ex.Message)
        End Try
      End With
      ' Like Update, this returns True whenever no exception was thrown, even if no row matched
      ' the id.
      Return True
    End Using
  End Function
End Class
