' Maps rows of the alarma_detenido table to objects and writes them back through MySQL. Reads go
' through FillList, FillListByAlarma or FillByalarma_detenido: each fills a DataTable from a
' SELECT over the CAMPOS columns and hands every row to CargarFila, which turns NULLs into 0 or an
' empty string. Writes (Insert, Update, InsertUpdate, Delete) open the connection if needed. They
' then run inside the caller's transaction, or in one they begin, commit and roll back themselves.
' The related alarma and the list of alarma_detenido_horario rows load lazily on first read and
' stay cached in their fields afterwards.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

''' <summary>
''' A new instance starts with every numeric field at 0 and dias_laboral empty. Its id stays 0 until
''' Insert or InsertUpdate copies in the key reported by the database.
''' </summary>
Public Class alarma_detenido
  Private _id As Integer
  Private _timer_encendido As Integer
  Private _timer_apagado As Integer
  Private _tiempo_encendido As Integer
  Private _tiempo_apagado As Integer
  Private _tiempo_cliente_no_hoja_ruta As Integer
  Private _tiempo_cliente_si_hoja_ruta As Integer
  Private _dias_laboral As String
  Private _alarma_id As Integer
  ''' <summary>
  ''' Not set by the constructor, CargarFila or any SQL here; only its property and Clone touch it,
  ''' so it keeps the Char default unless a caller assigns it.
  ''' </summary>
  Private _EstadoFila As Char
  '-----ObjetosRelacionados-----
  Private _Alarma As alarma
  ''' <summary>
  ''' Nothing means not loaded yet: both related-object getters test for Nothing, so setting a field
  ''' back to Nothing forces a fresh load on the next read.
  ''' </summary>
  Private _lstAlarmaDetenidoHorario As List(Of alarma_detenido_horario)

  '-----Propiedades------
  Public Property id() As Integer
    Get
      Return _id
    End Get
    Set(ByVal Value As Integer)
      _id = Value
    End Set
  End Property
  Public Property timer_encendido() As Integer
    Get
      Return _timer_encendido
    End Get
    Set(ByVal Value As Integer)
      _timer_encendido = Value
    End Set
  End Property
  Public Property timer_apagado() As Integer
    Get
      Return _timer_apagado
    End Get
    Set(ByVal Value As Integer)
      _timer_apagado = Value
    End Set
  End Property
  Public Property tiempo_encendido() As Integer
    Get
      Return _tiempo_encendido
    End Get
    Set(ByVal Value As Integer)
      _tiempo_encendido = Value
    End Set
  End Property
  Public Property tiempo_apagado() As Integer
    Get
      Return _tiempo_apagado
    End Get
    Set(ByVal Value As Integer)
      _tiempo_apagado = Value
    End Set
  End Property
  Public Property tiempo_cliente_no_hoja_ruta() As Integer
    Get
      Return _tiempo_cliente_no_hoja_ruta
    End Get
    Set(ByVal Value As Integer)
      _tiempo_cliente_no_hoja_ruta = Value
    End Set
  End Property
  Public Property tiempo_cliente_si_hoja_ruta() As Integer
    Get
      Return _tiempo_cliente_si_hoja_ruta
    End Get
    Set(ByVal Value As Integer)
      _tiempo_cliente_si_hoja_ruta = Value
    End Set
  End Property
  Public Property dias_laboral() As String
    Get
      Return _dias_laboral
    End Get
    Set(ByVal Value As String)
      _dias_laboral = Value
    End Set
  End Property
  Public Property alarma_id() As Integer
    Get
      Return _alarma_id
    End Get
    Set(ByVal Value As Integer)
      _alarma_id = Value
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

  '-----Propiedades de Objetos Relacionados-----
  Public Property Alarma() As alarma
    Get
      ' Loads only once: later reads return the cached object even if alarma_id has changed since.
      ' With alarma_id 0 or less the caller gets an empty alarma, and that empty object is cached
      ' too.
      If _Alarma Is Nothing Then
        _Alarma = New alarma
        If _alarma_id > 0 Then
          'Si El Id No Esta Seteado o es Igual a Cero entonces ya no  se carga el objeto
          _Alarma.FillByalarma(_alarma_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Alarma
    End Get
    Set(ByVal Value As alarma)
      _Alarma = Value
    End Set
  End Property
  ''' <summary>
  ''' The conn argument matters only on the first read; afterwards the cached list is returned
  ''' whatever connection is passed. The lookup uses the current id, so reading this before the row
  ''' has an id queries for id 0.
  ''' </summary>
  Public Property lstAlarmaDetenidoHorario(Optional ByVal conn As MySqlConnection = Nothing) As List(Of alarma_detenido_horario)
    Get
      If _lstAlarmaDetenidoHorario Is Nothing Then
        ' This empty list is replaced at once by the query result in both branches below.
        _lstAlarmaDetenidoHorario = New List(Of alarma_detenido_horario)
        If conn Is Nothing Then
          ' Without a conn argument the shared session connection from ClsVariablesSesion is used.
          _lstAlarmaDetenidoHorario = alarma_detenido_horario.FillListByAlarma_detenido(id, ClsVariablesSesion.Instancia.getConn)
        Else
          _lstAlarmaDetenidoHorario = alarma_detenido_horario.FillListByAlarma_detenido(id, conn)
        End If
      End If
      Return _lstAlarmaDetenidoHorario
    End Get
    Set(ByVal Value As List(Of alarma_detenido_horario))
      _lstAlarmaDetenidoHorario = Value
    End Set
  End Property

  '-----Constructors------
  Public Sub New()
    id = 0
    timer_encendido = 0
    timer_apagado = 0
    tiempo_encendido = 0
    tiempo_apagado = 0
    tiempo_cliente_no_hoja_ruta = 0
    tiempo_cliente_si_hoja_ruta = 0
    dias_laboral = ""
    alarma_id = 0
  End Sub

  ''' <summary>
  ''' Every column carries the alias a, so each query built from this must name the table as
  ''' alarma_detenido a. CargarFila reads these same nine names, so a column dropped here makes
  ''' reading that column from the DataRow throw.
  ''' </summary>
  Public Shared ReadOnly Property CAMPOS() As String
    Get
      Return "a.id,a.timer_encendido,a.timer_apagado,a.tiempo_encendido,a.tiempo_apagado,a.dias_laboral,a.alarma_id,a.tiempo_cliente_no_hoja_ruta,a.tiempo_cliente_si_hoja_ruta"
    End Get
  End Property
  '-----Methods-----
  'Clone must be a member of the specific class so that the correct type is returned.
  Public Function Clone() As alarma_detenido
    ' Only the scalar fields and EstadoFila are copied; the cached Alarma and schedule list are
    ' not, so the copy loads its own on first read.
    Dim Copy As New alarma_detenido

    With Copy
      .id = id
      .timer_encendido = timer_encendido
      .timer_apagado = timer_apagado
      .tiempo_encendido = tiempo_encendido
      .tiempo_apagado = tiempo_apagado
      .tiempo_cliente_no_hoja_ruta = tiempo_cliente_no_hoja_ruta
      .tiempo_cliente_si_hoja_ruta = tiempo_cliente_si_hoja_ruta
      .dias_laboral = dias_laboral
      .alarma_id = alarma_id
      .EstadoFila = EstadoFila
    End With
    'Return the copy.
    Return Copy
  End Function

  ''' <summary>
  ''' Returns every row of the table in whatever order the server gives, since there is no ORDER BY;
  ''' an empty table yields an empty list, never Nothing.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of alarma_detenido)
    Using _Comando As New MySqlCommand()
      Dim Lista As New List(Of alarma_detenido)
      With _Comando
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido a"
        .Connection = _Conexion
        ' The adapter opens a closed connection for the fill and closes it again, and leaves an
        ' already open connection open.
        Dim _Da As New MySqlDataAdapter(_Comando)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        'Se envia la Consulta a la funcion cargarLista
        CargarLista(_Dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' Same flow as FillList, with a WHERE on alarma_id bound as a parameter; the vbCrLf keeps the
  ''' two clause strings from running together.
  ''' </summary>
  Public Shared Function FillListByAlarma(ByVal alarma_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of alarma_detenido)
    Using _Comando As New MySqlCommand()
      Dim Lista As New List(Of alarma_detenido)
      With _Comando
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido a" & vbCrLf
        .CommandText += "WHERE alarma_id = ?alarma_id"
        .Parameters.AddWithValue("?alarma_id", alarma_id)
        .Connection = _Conexion
        Dim _Da As New MySqlDataAdapter(_Comando)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        'Se envia la Consulta a la funcion cargarLista
        CargarLista(_Dt, Lista)
      End With
      Return Lista
    End Using
  End Function

  ''' <summary>
  ''' Appends to the list the caller supplies instead of creating one, adding rows in DataTable
  ''' order.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_detenido))
    If Dt.Rows.Count > 0 Then
      For Each Row As DataRow In Dt.Rows
        Dim _alarma_detenido As New alarma_detenido
        CargarFila(Row, _alarma_detenido)
        Lista.Add(_alarma_detenido)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Each column is checked for DBNull first because converting DBNull to an Integer or String
  ''' property throws at runtime. NULL numbers become 0 and a NULL dias_laboral becomes an empty
  ''' string, matching the constructor defaults.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_detenido)
    If Fila.Item("id") Is DBNull.Value Then
      O.id = 0
    Else
      O.id = Fila.Item("id")
    End If
    If Fila.Item("timer_encendido") Is DBNull.Value Then
      O.timer_encendido = 0
    Else
      O.timer_encendido = Fila.Item("timer_encendido")
    End If
    If Fila.Item("timer_apagado") Is DBNull.Value Then
      O.timer_apagado = 0
    Else
      O.timer_apagado = Fila.Item("timer_apagado")
    End If
    If Fila.Item("tiempo_encendido") Is DBNull.Value Then
      O.tiempo_encendido = 0
    Else
      O.tiempo_encendido = Fila.Item("tiempo_encendido")
    End If
    If Fila.Item("tiempo_apagado") Is DBNull.Value Then
      O.tiempo_apagado = 0
    Else
      O.tiempo_apagado = Fila.Item("tiempo_apagado")
    End If
    If Fila.Item("tiempo_cliente_no_hoja_ruta") Is DBNull.Value Then
      O.tiempo_cliente_no_hoja_ruta = 0
    Else
      O.tiempo_cliente_no_hoja_ruta = Fila.Item("tiempo_cliente_no_hoja_ruta")
    End If
    If Fila.Item("tiempo_cliente_si_hoja_ruta") Is DBNull.Value Then
      O.tiempo_cliente_si_hoja_ruta = 0
    Else
      O.tiempo_cliente_si_hoja_ruta = Fila.Item("tiempo_cliente_si_hoja_ruta")
    End If
    If Fila.Item("dias_laboral") Is DBNull.Value Then
      O.dias_laboral = ""
    Else
      O.dias_laboral = Fila.Item("dias_laboral")
    End If
    If Fila.Item("alarma_id") Is DBNull.Value Then
      O.alarma_id = 0
    Else
      O.alarma_id = Fila.Item("alarma_id")
    End If
  End Sub

  ''' <summary>
  ''' Fills this instance in place. If no row has that Id, the object keeps its current values
  ''' instead of being reset, so a miss is only visible by inspecting the fields afterwards.
  ''' </summary>
  Public Sub FillByalarma_detenido(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
    Using _Comando As New MySqlCommand()
      With _Comando
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_detenido a WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim _Da As New MySqlDataAdapter(_Comando)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        If _Dt.Rows.Count > 0 Then
          CargarFila(_Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub

  ''' <summary>
  ''' The id field is not sent; after the INSERT runs, id is set from the driver's LastInsertedId
  ''' and the same value is returned. When the caller passes _tran, this method neither commits nor
  ''' rolls back, leaving that to the transaction's owner. Otherwise it begins, commits or rolls
  ''' back its own.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim _Parametro As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using cmd As New MySqlCommand()
      ' The connection is opened if needed but never closed here, so the caller keeps ownership of
      ' it.
      If _Conexion.State <> ConnectionState.Open Then
        'Conectar a la BD
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      cmd.Transaction = Tran
      cmd.Connection = _Conexion

      Try
        '-----Insert en tblmaestra
        cmd.CommandText = "INSERT INTO alarma_detenido (timer_encendido,timer_apagado,tiempo_encendido,tiempo_apagado,dias_laboral,alarma_id,tiempo_cliente_no_hoja_ruta,tiempo_cliente_si_hoja_ruta) VALUES (?timer_encendido,?timer_apagado,?tiempo_encendido,?tiempo_apagado,?dias_laboral,?alarma_id,?tiempo_cliente_no_hoja_ruta,?tiempo_cliente_si_hoja_ruta)"
        _Parametro = cmd.Parameters.Add("?timer_encendido", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_encendido
        _Parametro = cmd.Parameters.Add("?timer_apagado", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_apagado
        _Parametro = cmd.Parameters.Add("?tiempo_encendido", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_encendido
        _Parametro = cmd.Parameters.Add("?tiempo_apagado", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_apagado
        _Parametro = cmd.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        ' An empty dias_laboral is stored as NULL; CargarFila turns that NULL back into an empty
        ' string, so "" round-trips unchanged.
        If dias_laboral = "" Then
          _Parametro.Value = DBNull.Value
        Else
          _Parametro.Value = dias_laboral
        End If
        _Parametro = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Parametro.Value = alarma_id
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_no_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_no_hoja_ruta
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_si_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_si_hoja_ruta
        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then
          Tran.Commit()
        End If
      Catch Ex As Exception
        If _tran Is Nothing Then
          Tran.Rollback()
        End If
        ' Callers receive a plain Exception carrying only the original message, after this
        ' method's own transaction, if it started one, has been rolled back.
        Throw New Exception(Ex.Message)
      End Try
      ' This runs after the Try block, so it is reached only when the statement and any own commit
      ' succeeded.
      id = cmd.LastInsertedId
      Return cmd.LastInsertedId
    End Using
  End Function

  ''' <summary>
  ''' Writes every column for the current id and returns True once the statement runs without error.
  ''' The affected row count is not checked, so an id with no matching row still returns True.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Parametro As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using cmd As New MySqlCommand()
      If _Conexion.State <> ConnectionState.Open Then
        'Conectar a la BD
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      cmd.Transaction = Tran
      cmd.Connection = _Conexion

      Try
        '-----Update en tblmaestra
        cmd.CommandText = "UPDATE alarma_detenido SET timer_encendido=?timer_encendido,timer_apagado=?timer_apagado,tiempo_encendido=?tiempo_encendido,tiempo_apagado=?tiempo_apagado,dias_laboral=?dias_laboral,alarma_id=?alarma_id,tiempo_cliente_no_hoja_ruta=?tiempo_cliente_no_hoja_ruta,tiempo_cliente_si_hoja_ruta=?tiempo_cliente_si_hoja_ruta WHERE id=?id"
        ' ?id is added first while the SQL names it last; the MySQL provider binds parameters by
        ' name, so their order here does not matter.
        _Parametro = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Parametro.Value = id
        _Parametro = cmd.Parameters.Add("?timer_encendido", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_encendido
        _Parametro = cmd.Parameters.Add("?timer_apagado", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_apagado
        _Parametro = cmd.Parameters.Add("?tiempo_encendido", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_encendido
        _Parametro = cmd.Parameters.Add("?tiempo_apagado", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_apagado
        _Parametro = cmd.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        If dias_laboral = "" Then
          _Parametro.Value = DBNull.Value
        Else
          _Parametro.Value = dias_laboral
        End If
        _Parametro = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Parametro.Value = alarma_id
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_no_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_no_hoja_ruta
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_si_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_si_hoja_ruta
        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then
          Tran.Commit()
        End If
      Catch Ex As Exception
        If _tran Is Nothing Then
          Tran.Rollback()
        End If
        Throw New Exception(Ex.Message)
      End Try
      Return True
    End Using
  End Function

  ''' <summary>
  ''' A single statement inserts a new row or, when the id or another unique key already exists,
  ''' overwrites the other columns with the current values. The same named parameters fill both the
  ''' VALUES list and the ON DUPLICATE KEY UPDATE list.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim _Parametro As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using cmd As New MySqlCommand()
      'Conectar a la BD
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If

      'Creando/detectando la transaccion
      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      cmd.Transaction = Tran
      cmd.Connection = _Conexion

      Try
        cmd.CommandText = "INSERT INTO alarma_detenido (id,timer_encendido,timer_apagado,tiempo_encendido,tiempo_apagado,dias_laboral,alarma_id,tiempo_cliente_no_hoja_ruta,tiempo_cliente_si_hoja_ruta) VALUES (?id,?timer_encendido,?timer_apagado,?tiempo_encendido,?tiempo_apagado,?dias_laboral,?alarma_id,?tiempo_cliente_no_hoja_ruta,?tiempo_cliente_si_hoja_ruta)" & vbCrLf & " ON DUPLICATE KEY UPDATE timer_encendido=?timer_encendido,timer_apagado=?timer_apagado,tiempo_encendido=?tiempo_encendido,tiempo_apagado=?tiempo_apagado,dias_laboral=?dias_laboral,alarma_id=?alarma_id,tiempo_cliente_no_hoja_ruta=?tiempo_cliente_no_hoja_ruta,tiempo_cliente_si_hoja_ruta=?tiempo_cliente_si_hoja_ruta"
        _Parametro = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        ' An unsaved object, with id 0, is sent with a NULL id rather than the number 0.
        If id = 0 Then
          _Parametro.Value = DBNull.Value
        Else
          _Parametro.Value = id
        End If
        _Parametro = cmd.Parameters.Add("?timer_encendido", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_encendido
        _Parametro = cmd.Parameters.Add("?timer_apagado", MySqlDbType.UInt16, 3)
        _Parametro.Value = timer_apagado
        _Parametro = cmd.Parameters.Add("?tiempo_encendido", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_encendido
        _Parametro = cmd.Parameters.Add("?tiempo_apagado", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_apagado
        _Parametro = cmd.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        If dias_laboral = "" Then
          _Parametro.Value = DBNull.Value
        Else
          _Parametro.Value = dias_laboral
        End If
        _Parametro = cmd.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Parametro.Value = alarma_id
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_no_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_no_hoja_ruta
        _Parametro = cmd.Parameters.Add("?tiempo_cliente_si_hoja_ruta", MySqlDbType.UInt24, 5)
        _Parametro.Value = tiempo_cliente_si_hoja_ruta
        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then
          Tran.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          Tran.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' id changes only when the driver reports a positive inserted id; otherwise the current id
      ' is kept, while the raw reported value, possibly 0, is still returned.
      If cmd.LastInsertedId > 0 Then
        id = cmd.LastInsertedId
      End If
      Return cmd.LastInsertedId
    End Using
  End Function

  ''' <summary>
  ''' Removes the row matching the current id and returns True when no error occurs, whether or not
  ''' a row matched. The object's own fields, id included, are left as they were.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Parametro As New MySqlParameter
    Dim Tran As MySqlTransaction
    Using cmd As New MySqlCommand()
      If _Conexion.State <> ConnectionState.Open Then
        'Conectar a la BD
        _Conexion.Open()
      End If

      If _tran Is Nothing Then
        Tran = _Conexion.BeginTransaction()
      Else
        Tran = _tran
      End If
      cmd.Transaction = Tran
      cmd.Connection = _Conexion

      Try
        '-----Delete en tblmaestra
        cmd.CommandText = "DELETE FROM alarma_detenido WHERE id=?id"
        _Parametro = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Parametro.Value = id
        cmd.ExecuteNonQuery()
        If _tran Is Nothing Then
          Tran.Commit()
        End If
      Catch Ex As Exception
        If _tran Is Nothing Then
          Tran.Rollback()
        End If
        Throw New Exception(Ex.Message)
      End Try
      Return True
    End Using
  End Function

End Class
