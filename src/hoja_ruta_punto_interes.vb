' Maps rows of the hoja_ruta_punto_interes table, keyed by the pair punto_interes_id and
' hoja_ruta_id, to objects and back. Reads run a SELECT over CAMPOS into a DataTable, and
' CargarFila copies each row into an instance. Insert, Update, InsertUpdate and Delete open the
' connection if needed, then either join a caller's transaction or start, commit and roll back
' their own. The date 1900-01-01 00:00:00 marks "no date": CargarFila writes it for NULL columns,
' and every write turns it back into NULL. Hoja_ruta and Punto_interes load their related objects
' on first read through the session connection.
Imports MySql.Data
Imports MySql.Data.MySqlClient

Public Class hoja_ruta_punto_interes
  Private _punto_interes_id As Integer
  Private _hoja_ruta_id As Integer
  Private _visitado As Date
  Private _orden As Integer
  Private _tiempo_visita As Integer
  Private _hora As Date
  ''' <summary>
  ''' None of the SQL here reads or writes this flag; Clone is the only shown code that copies it,
  ''' and the constructor leaves it at its default Char.
  ''' </summary>
  Private _EstadoFila As Char
  ''' <summary>
  ''' Cache for the Hoja_ruta property; Nothing until first read or set.
  ''' </summary>
  Private _Hoja_ruta As hoja_ruta
  Private _Punto_interes As punto_interes
  Public Property punto_interes_id() As Integer
    Get
      Return _punto_interes_id
    End Get
    Set(value As Integer)
      _punto_interes_id = value
    End Set
  End Property
  Public Property hoja_ruta_id() As Integer
    Get
      Return _hoja_ruta_id
    End Get
    Set(value As Integer)
      _hoja_ruta_id = value
    End Set
  End Property
  Public Property visitado() As Date
    Get
      Return _visitado
    End Get
    Set(value As Date)
      _visitado = value
    End Set
  End Property
  Public Property orden() As Integer
    Get
      Return _orden
    End Get
    Set(value As Integer)
      _orden = value
    End Set
  End Property
  Public Property tiempo_visita() As Integer
    Get
      Return _tiempo_visita
    End Get
    Set(value As Integer)
      _tiempo_visita = value
    End Set
  End Property
  Public Property hora() As Date
    Get
      Return _hora
    End Get
    Set(value As Date)
      _hora = value
    End Set
  End Property
  Public Property EstadoFila() As [Char]
    Get
      Return _EstadoFila
    End Get
    Set(value As [Char])
      _EstadoFila = value
    End Set
  End Property
  Public Property Hoja_ruta() As hoja_ruta
    Get
      ' Loads once and caches. If hoja_ruta_id is 0 or less, this returns an empty hoja_ruta
      ' without querying. Changing hoja_ruta_id afterwards does not reload it, because the cached
      ' object is kept.
      If _Hoja_ruta Is Nothing Then
        _Hoja_ruta = New hoja_ruta()
        If _hoja_ruta_id > 0 Then
          _Hoja_ruta.FillByhoja_ruta(_hoja_ruta_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Hoja_ruta
    End Get
    Set(value As hoja_ruta)
      _Hoja_ruta = value
    End Set
  End Property
  Public Property Punto_interes() As punto_interes
    Get
      ' Same lazy, load-once rule as Hoja_ruta: no query when punto_interes_id is 0 or less, and
      ' the first loaded object stays cached.
      If _Punto_interes Is Nothing Then
        _Punto_interes = New punto_interes()
        If _punto_interes_id > 0 Then
          _Punto_interes.FillBypunto_interes(_punto_interes_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Punto_interes
    End Get
    Set(value As punto_interes)
      _Punto_interes = value
    End Set
  End Property
  ''' <summary>
  ''' Every SELECT below aliases the table as h, so this list only works with that alias. CargarFila
  ''' reads columns by name, so their order here does not matter.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS As String
    Get
      Return "h.punto_interes_id,h.hoja_ruta_id,h.visitado,h.orden,h.tiempo_visita,h.hora"
    End Get
  End Property
  Public Sub New()
    punto_interes_id = 0
    hoja_ruta_id = 0
    ' Relies on VB's implicit string-to-Date conversion. This 1900 value is the sentinel that the
    ' write methods send as NULL.
    visitado = "1900-01-01 00:00:00"
    orden = 0
    tiempo_visita = 0
    hora = "1900-01-01 00:00:00"

  End Sub
#Region "Adicionales"

  ''' <summary>
  ''' Copies the scalar fields only; the cached Hoja_ruta and Punto_interes are not copied, so the
  ''' clone loads its own on first access.
  ''' </summary>
  Public Function Clone() As hoja_ruta_punto_interes
    Dim O As New hoja_ruta_punto_interes()
    With O
      .punto_interes_id = punto_interes_id
      .hoja_ruta_id = hoja_ruta_id
      .visitado = visitado
      .orden = orden
      .tiempo_visita = tiempo_visita
      .hora = hora
      .EstadoFila = EstadoFila
    End With
    Return O
  End Function

#End Region
#Region "Consultas"
  ''' <summary>
  ''' Returns every row with no WHERE or ORDER BY, so the order is whatever the server returns; an
  ''' empty table gives an empty list.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta_punto_interes)
    Using cmd As New MySqlCommand()
      Dim MyLista As New List(Of hoja_ruta_punto_interes)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta_punto_interes h"
        .Connection = _Conexion
        Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable()
        da.Fill(Dt)
        CargarLista(Dt, MyLista)
      End With
      Return MyLista
    End Using
  End Function
  ''' <summary>
  ''' The ?hoja_ruta_id placeholder is bound as a parameter, so the id is never spliced into the SQL
  ''' text.
  ''' </summary>
  Public Shared Function FillListByHoja_ruta(hoja_ruta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta_punto_interes)
    Using cmd As New MySqlCommand()
      Dim MyLista As New List(Of hoja_ruta_punto_interes)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta_punto_interes h" & vbCrLf
        .CommandText &= "WHERE hoja_ruta_id = ?hoja_ruta_id"
        .Parameters.AddWithValue("?hoja_ruta_id", hoja_ruta_id)
        .Connection = _Conexion
        Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable()
        da.Fill(Dt)
        CargarLista(Dt, MyLista)
      End With
      Return MyLista
    End Using
  End Function
  Public Shared Function FillListByPunto_interes(punto_interes_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of hoja_ruta_punto_interes)
    Using cmd As New MySqlCommand()
      Dim MyLista As New List(Of hoja_ruta_punto_interes)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta_punto_interes h" & vbCrLf
        .CommandText &= "WHERE punto_interes_id = ?punto_interes_id"
        .Parameters.AddWithValue("?punto_interes_id", punto_interes_id)
        .Connection = _Conexion
        Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable()
        da.Fill(Dt)
        CargarLista(Dt, MyLista)
      End With
      Return MyLista
    End Using
  End Function
  ''' <summary>
  ''' Appends to the caller's list without clearing it; an empty table leaves the list unchanged.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of hoja_ruta_punto_interes))
    Dim Row As DataRow
    Dim Obj As hoja_ruta_punto_interes
    If Dt.Rows.Count > 0 Then
      For Each Row In Dt.Rows
        Obj = New hoja_ruta_punto_interes()
        CargarFila(Row, Obj)
        Lista.Add(Obj)
      Next
    End If
  End Sub
  ''' <summary>
  ''' Each NULL column becomes 0, or the 1900 sentinel for dates, so loaded objects never carry
  ''' DBNull. Dates go through their string form and Date.Parse, which reads that text using the
  ''' current culture.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As hoja_ruta_punto_interes)
    If Fila("punto_interes_id") IsNot DBNull.Value Then
      O.punto_interes_id = CInt(Fila("punto_interes_id"))
    Else
      O.punto_interes_id = 0
    End If
    If Fila("hoja_ruta_id") IsNot DBNull.Value Then
      O.hoja_ruta_id = CInt(Fila("hoja_ruta_id"))
    Else
      O.hoja_ruta_id = 0
    End If
    If Fila("visitado") IsNot DBNull.Value Then
      O.visitado = Date.Parse(Fila("visitado").ToString())
    Else
      O.visitado = "1900-01-01 00:00:00"
    End If
    If Fila("orden") IsNot DBNull.Value Then
      O.orden = CInt(Fila("orden"))
    Else
      O.orden = 0
    End If
    If Fila("tiempo_visita") IsNot DBNull.Value Then
      O.tiempo_visita = CInt(Fila("tiempo_visita"))
    Else
      O.tiempo_visita = 0
    End If
    If Fila("hora") IsNot DBNull.Value Then
      O.hora = Date.Parse(Fila("hora").ToString())
    Else
      O.hora = "1900-01-01 00:00:00"
    End If

  End Sub
  ''' <summary>
  ''' Loads the row of the pair punto_interes_id and hoja_ruta_id, the table's key. Only fills
  ''' this instance when a row comes back. If nothing matches, the fields keep their current values.
  ''' </summary>
  Public Sub FillByhoja_ruta_punto_interes(punto_interes_id As Integer, hoja_ruta_id As Integer, ByRef _Conexion As MySqlConnection)
    Using cmd As New MySqlCommand()
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM hoja_ruta_punto_interes h WHERE punto_interes_id=?punto_interes_id AND hoja_ruta_id=?hoja_ruta_id"
        .Connection = _Conexion
        .Parameters.AddWithValue("?punto_interes_id", punto_interes_id)
        .Parameters.AddWithValue("?hoja_ruta_id", hoja_ruta_id)
        Dim da As MySqlDataAdapter = New MySqlDataAdapter(cmd)
        Dim Dt As New DataTable()
        da.Fill(Dt)
        If Dt.Rows.Count > 0 Then
          ' Only the first row is used; the WHERE covers both key columns, so at most one row is
          ' expected.
          CargarFila(Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub


#End Region
#Region "Transacciones"
  ''' <summary>
  ''' Both key columns come from the instance; nothing is generated for them by this code. The
  ''' return value is the connector's LastInsertedId cast to Int32.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim MyArg As New MySqlParameter()
    Dim MyTrans As MySqlTransaction
    Using MyCmd As New MySqlCommand()
      ' Opens only a closed connection; an already open one is reused and left open.
      If _Conexion IsNot Nothing AndAlso _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      ' With no caller transaction, this method owns one: it commits on success and rolls back on
      ' error. With a caller transaction, commit and rollback are left to the caller.
      If _tran Is Nothing Then
        MyTrans = _Conexion.BeginTransaction()
      Else
        MyTrans = _tran
      End If
      MyCmd.Transaction = MyTrans
      MyCmd.Connection = _Conexion
      Try
        MyCmd.CommandText = "INSERT INTO hoja_ruta_punto_interes (punto_interes_id,hoja_ruta_id,visitado,orden,tiempo_visita,hora) VALUES (?punto_interes_id,?hoja_ruta_id,?visitado,?orden,?tiempo_visita,?hora)"

        ' UInt32 parameters for the key ids; a negative id cannot be sent as this unsigned type.
        MyArg = MyCmd.Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
        MyArg.Value = punto_interes_id

        MyArg = MyCmd.Parameters.Add("?hoja_ruta_id", MySqlDbType.UInt32, 10)
        MyArg.Value = hoja_ruta_id

        MyArg = MyCmd.Parameters.Add("?visitado", MySqlDbType.DateTime, 0)
        ' The comparison converts the string to Date, so a visitado exactly at 1900-01-01 00:00:00
        ' is stored as NULL. Any other value is stored as is.
        If visitado = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = visitado
        End If

        ' orden and tiempo_visita go as unsigned 24-bit values, so each must lie between 0 and
        ' 16777215.
        MyArg = MyCmd.Parameters.Add("?orden", MySqlDbType.UInt24, 5)
        MyArg.Value = orden

        MyArg = MyCmd.Parameters.Add("?tiempo_visita", MySqlDbType.UInt24, 5)
        MyArg.Value = tiempo_visita

        MyArg = MyCmd.Parameters.Add("?hora", MySqlDbType.DateTime, 0)
        If hora = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = hora
        End If

        MyCmd.ExecuteNonQuery()

        If _tran Is Nothing Then
          MyTrans.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          MyTrans.Rollback()
        End If
        ' Rethrows a plain Exception carrying only the message, so the original exception type and
        ' stack trace do not reach the caller.
        Throw New Exception(ex.Message)
      End Try

      Return CType(MyCmd.LastInsertedId, Int32)
    End Using
  End Function
  ''' <summary>
  ''' The key pair appears only in the WHERE and cannot be changed here. True comes back even when
  ''' no row matched, because the affected-row count from ExecuteNonQuery is not checked.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim MyArg As New MySqlParameter()
    Dim MyTrans As MySqlTransaction
    Using MyCmd As New MySqlCommand()
      If _Conexion IsNot Nothing AndAlso _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        MyTrans = _Conexion.BeginTransaction()
      Else
        MyTrans = _tran
      End If
      MyCmd.Transaction = MyTrans
      MyCmd.Connection = _Conexion
      Try
        ' Placeholder order in the SQL does not have to match the order parameters are added,
        ' because they are bound by name.
        MyCmd.CommandText = "UPDATE hoja_ruta_punto_interes SET visitado=?visitado,orden=?orden,tiempo_visita=?tiempo_visita,hora=?hora WHERE punto_interes_id=?punto_interes_id AND hoja_ruta_id=?hoja_ruta_id"

        MyArg = MyCmd.Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
        MyArg.Value = punto_interes_id

        MyArg = MyCmd.Parameters.Add("?hoja_ruta_id", MySqlDbType.UInt32, 10)
        MyArg.Value = hoja_ruta_id

        MyArg = MyCmd.Parameters.Add("?visitado", MySqlDbType.DateTime, 0)
        If visitado = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = visitado
        End If

        MyArg = MyCmd.Parameters.Add("?orden", MySqlDbType.UInt24, 5)
        MyArg.Value = orden

        MyArg = MyCmd.Parameters.Add("?tiempo_visita", MySqlDbType.UInt24, 5)
        MyArg.Value = tiempo_visita

        MyArg = MyCmd.Parameters.Add("?hora", MySqlDbType.DateTime, 0)
        If hora = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = hora
        End If

        MyCmd.ExecuteNonQuery()

        If _tran Is Nothing Then
          MyTrans.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          MyTrans.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim MyArg As New MySqlParameter()
    Dim MyTrans As MySqlTransaction
    Using MyCmd As New MySqlCommand()
      If _Conexion IsNot Nothing AndAlso _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        MyTrans = _Conexion.BeginTransaction()
      Else
        MyTrans = _tran
      End If
      MyCmd.Transaction = MyTrans
      MyCmd.Connection = _Conexion
      Try
        ' If the insert hits an existing key, MySQL updates that row's four non-key columns
        ' instead. Each named parameter is bound once and reused in both the VALUES and the UPDATE
        ' parts.
        MyCmd.CommandText = "INSERT INTO hoja_ruta_punto_interes (punto_interes_id,hoja_ruta_id,visitado,orden,tiempo_visita,hora) VALUES (?punto_interes_id,?hoja_ruta_id,?visitado,?orden,?tiempo_visita,?hora)" & vbCrLf & " ON DUPLICATE KEY UPDATE visitado=?visitado,orden=?orden,tiempo_visita=?tiempo_visita,hora=?hora"

        MyArg = MyCmd.Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
        MyArg.Value = punto_interes_id

        MyArg = MyCmd.Parameters.Add("?hoja_ruta_id", MySqlDbType.UInt32, 10)
        MyArg.Value = hoja_ruta_id

        MyArg = MyCmd.Parameters.Add("?visitado", MySqlDbType.DateTime, 0)
        If visitado = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = visitado
        End If

        MyArg = MyCmd.Parameters.Add("?orden", MySqlDbType.UInt24, 5)
        MyArg.Value = orden

        MyArg = MyCmd.Parameters.Add("?tiempo_visita", MySqlDbType.UInt24, 5)
        MyArg.Value = tiempo_visita

        MyArg = MyCmd.Parameters.Add("?hora", MySqlDbType.DateTime, 0)
        If hora = "1900-01-01 00:00:00" Then
          MyArg.Value = DBNull.Value
        Else
          MyArg.Value = hora
        End If

        MyCmd.ExecuteNonQuery()

        If _tran Is Nothing Then
          MyTrans.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          MyTrans.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' A positive LastInsertedId overwrites punto_interes_id on this instance. A value of 0
      ' leaves the id as it was, and 0 is also what the method returns then.
      If MyCmd.LastInsertedId > 0 Then
        punto_interes_id = CType(MyCmd.LastInsertedId, Int32)
      End If
      Return CType(MyCmd.LastInsertedId, Int32)
    End Using
  End Function
  ''' <summary>
  ''' Deletes by the full key pair and returns True whether or not a row was removed; the
  ''' affected-row count is not checked.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim MyArg As New MySqlParameter()
    Dim MyTrans As MySqlTransaction
    Using MyCmd As New MySqlCommand()
      If _Conexion IsNot Nothing AndAlso _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        MyTrans = _Conexion.BeginTransaction()
      Else
        MyTrans = _tran
      End If
      MyCmd.Transaction = MyTrans
      MyCmd.Connection = _Conexion
      Try
        ' Only the two key fields matter here; the other properties have no effect on the delete.
        MyCmd.CommandText = "DELETE FROM hoja_ruta_punto_interes WHERE punto_interes_id=?punto_interes_id AND hoja_ruta_id=?hoja_ruta_id"

        MyArg = MyCmd.Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
        MyArg.Value = punto_interes_id

        MyArg = MyCmd.Parameters.Add("?hoja_ruta_id", MySqlDbType.UInt32, 10)
        MyArg.Value = hoja_ruta_id

        MyCmd.ExecuteNonQuery()

        If _tran Is Nothing Then
          MyTrans.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          MyTrans.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
#End Region
End Class
