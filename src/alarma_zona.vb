' Maps rows of the MySQL table alarma_zona to alarma_zona objects and writes them back. Every read
' builds a SELECT from CAMPOS, fills a DataTable, and passes its rows through CargarLista and
' CargarFila, which turn DBNull into 0 or "". Insert, Update, InsertUpdate and Delete share one
' pattern: open the connection if it is closed, then either join the caller's transaction or start
' their own, which they commit or roll back themselves. Alarma and lstAlarmaZonaPunto load related
' data lazily on first read and cache it. Option Strict Off lets CargarFila assign untyped DataRow
' values straight to the typed properties.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class alarma_zona

  Public Property id As Int32
  Public Property numero As Int32
  Public Property nombre As String
  Public Property dias_laboral As String
  Public Property alarma_id As Int32
  ''' <summary>
  ''' No SQL statement in this class reads or writes EstadoFila, and CargarFila leaves it at its
  ''' default; only Clone copies it.
  ''' </summary>
  Public Property EstadoFila As Char

  Public Shared ReadOnly Property CAMPOS() As String
    Get
      ' Every column carries the alias a, so any query using CAMPOS must alias the table as a.
      ' CargarFila reads columns by name, so the order here does not matter.
      Return "a.id,a.numero,a.nombre,a.dias_laboral,a.alarma_id"
    End Get
  End Property


#Region "Constructores"

  Private _Alarma As alarma
  ''' <summary>
  ''' The first read creates an empty alarma and fills it only when alarma_id is above 0. The result
  ''' is cached, even when it is empty, so a later change to alarma_id has no effect until the
  ''' property is set to Nothing.
  ''' </summary>
  Public Property Alarma As alarma
    Get
      If _Alarma Is Nothing Then
        _Alarma = New alarma
        If _alarma_id > 0 Then
          _Alarma.FillByalarma(_alarma_id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _Alarma
    End Get
    Set(value As alarma)
      _Alarma = value
    End Set
  End Property

  Private _lstAlarmaZonaPunto As List(Of alarma_zona_punto)
  ''' <summary>
  ''' The conn argument is used only on the first read, and later reads return the cached list
  ''' whatever is passed. The query uses Me.id, so reading this while id is still 0 caches the
  ''' result for id 0.
  ''' </summary>
  Public Property lstAlarmaZonaPunto(Optional conn As MySqlConnection = Nothing) As List(Of alarma_zona_punto)
    Get
      If _lstAlarmaZonaPunto Is Nothing Then
        _lstAlarmaZonaPunto = New List(Of alarma_zona_punto)
        If conn IsNot Nothing Then
          _lstAlarmaZonaPunto = alarma_zona_punto.FillListByAlarma_zona(Me.id, conn)
        Else
          _lstAlarmaZonaPunto = alarma_zona_punto.FillListByAlarma_zona(Me.id, ClsVariablesSesion.Instancia.getConn)
        End If
      End If
      Return _lstAlarmaZonaPunto
    End Get
    Set(value As List(Of alarma_zona_punto))
      _lstAlarmaZonaPunto = value
    End Set
  End Property

  Public Sub New()
    Me.id = 0
    Me.numero = 0
    Me.nombre = ""
    Me.dias_laboral = ""
    Me.alarma_id = 0
  End Sub

  ''' <summary>
  ''' Only the scalar fields are copied. The cached Alarma and point list stay behind, so the clone
  ''' reloads them lazily on first access.
  ''' </summary>
  Public Function Clone() As alarma_zona
    Dim O As New alarma_zona
    With O
      .id = Me.id
      .numero = Me.numero
      .nombre = Me.nombre
      .dias_laboral = Me.dias_laboral
      .alarma_id = Me.alarma_id
      .EstadoFila = Me.EstadoFila
    End With
    Return O
  End Function

#End Region

#Region "FillList"

  ''' <summary>
  ''' Returns every row with no filter. An empty table gives an empty list, never Nothing.
  ''' </summary>
  Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of alarma_zona)
    Using _Command As New MySqlCommand
      Dim lista As New List(Of alarma_zona)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona a"
        .Connection = _Conexion
        Dim _Da As New MySqlDataAdapter(_Command)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        CargarLista(_Dt, lista)
      End With
      Return lista
    End Using
  End Function

#End Region

#Region "FillListByAlarma"

  ''' <summary>
  ''' Returns every zone of one alarm, and an empty list when that alarm has none.
  ''' </summary>
  Public Shared Function FillListByAlarma(ByVal alarma_id As Int32, ByRef _Conexion As MySqlConnection) As List(Of alarma_zona)
    Using _Command As New MySqlCommand
      Dim lista As New List(Of alarma_zona)
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona a" & vbCrLf
        .CommandText &= "WHERE alarma_id = ?alarma_id"

        .Parameters.AddWithValue("?alarma_id", alarma_id)

        .Connection = _Conexion
        Dim _Da As New MySqlDataAdapter(_Command)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        CargarLista(_Dt, lista)
      End With
      Return lista
    End Using
  End Function

#End Region

#Region "CargarLista"

  ''' <summary>
  ''' Appends to the list passed in rather than replacing it. An empty table leaves the list
  ''' untouched.
  ''' </summary>
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_zona))
    If Dt.Rows.Count > 0 Then
      For Each _Registro As DataRow In Dt.Rows
        Dim _Fila As New alarma_zona
        CargarFila(_Registro, _Fila)
        Lista.Add(_Fila)
      Next
    End If
  End Sub

#End Region

#Region "CargarFila"

  ''' <summary>
  ''' Each NULL column becomes 0 or "". Together with the writers this makes a round trip: a NULL
  ''' nombre loads as "", and Insert or Update writes "" back as NULL.
  ''' </summary>
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_zona)
    If Fila("id") IsNot DBNull.Value Then
      O.id = Fila("id")
    Else
      O.id = 0
    End If
    If Fila("numero") IsNot DBNull.Value Then
      O.numero = Fila("numero")
    Else
      O.numero = 0
    End If
    If Fila("nombre") IsNot DBNull.Value Then
      O.nombre = Fila("nombre")
    Else
      O.nombre = ""
    End If
    If Fila("dias_laboral") IsNot DBNull.Value Then
      O.dias_laboral = Fila("dias_laboral")
    Else
      O.dias_laboral = ""
    End If
    If Fila("alarma_id") IsNot DBNull.Value Then
      O.alarma_id = Fila("alarma_id")
    Else
      O.alarma_id = 0
    End If
  End Sub

#End Region

#Region "FillByalarma_zona"

  ''' <summary>
  ''' Loads into Me. When no row matches, the current field values are left as they were.
  ''' </summary>
  Public Sub FillByalarma_zona(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
    Using _Command As New MySqlCommand
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona a WHERE id=?id"
        .Connection = _Conexion
        .Parameters.AddWithValue("id", Id)
        Dim _Da As New MySqlDataAdapter(_Command)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        If _Dt.Rows.Count > 0 Then
          CargarFila(_Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub

#End Region

#Region "Insert"

  ''' <summary>
  ''' id is not sent, so the database assigns the key, which is copied into Me.id and returned. The
  ''' method commits or rolls back only a transaction it started itself. With a caller's
  ''' transaction, the caller must commit. On error the caller receives a new plain Exception
  ''' carrying only the original message.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Dim _Param As New MySqlParameter
    Dim _Transaccion As MySqlTransaction
    Using _Command As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _Transaccion = _Conexion.BeginTransaction
      Else
        _Transaccion = _tran
      End If
      _Command.Transaction = _Transaccion
      _Command.Connection = _Conexion
      Try
        _Command.CommandText = "INSERT INTO alarma_zona (numero,nombre,dias_laboral,alarma_id) VALUES (?numero,?nombre,?dias_laboral,?alarma_id)"
        _Param = _Command.Parameters.Add("?numero", MySqlDbType.UInt24, 5)
        _Param.Value = Me.numero
        _Param = _Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 120)
        ' Empty nombre is stored as NULL, matching how CargarFila maps NULL to "".
        If Me.nombre = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.nombre
        End If
        ' dias_laboral is passed as the raw string for a MySQL SET column, whose value is a
        ' comma-separated list of members. An empty string goes as NULL.
        _Param = _Command.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        If Me.dias_laboral = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.dias_laboral
        End If
        _Param = _Command.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Param.Value = Me.alarma_id

        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _Transaccion.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _Transaccion.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' Read after the commit; the command still holds the id generated by its own INSERT.
      Me.id = _Command.LastInsertedId
      Return _Command.LastInsertedId
    End Using
  End Function

#End Region

#Region "Update"

  ''' <summary>
  ''' Overwrites all four data columns of the row whose id equals Me.id. The row count from
  ''' ExecuteNonQuery is ignored, so the method returns True whenever no exception occurs, even if
  ''' no row has that id.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Param As New MySqlParameter
    Dim _Transaccion As MySqlTransaction
    Using _Command As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _Transaccion = _Conexion.BeginTransaction
      Else
        _Transaccion = _tran
      End If
      _Command.Transaction = _Transaccion
      _Command.Connection = _Conexion
      Try
        ' The parameters are added by name, so their order need not match the order of
        ' placeholders in the text.
        _Command.CommandText = "UPDATE alarma_zona SET numero=?numero,nombre=?nombre,dias_laboral=?dias_laboral,alarma_id=?alarma_id WHERE id=?id"
        _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Param.Value = Me.id
        _Param = _Command.Parameters.Add("?numero", MySqlDbType.UInt24, 5)
        _Param.Value = Me.numero
        _Param = _Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 120)
        If Me.nombre = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.nombre
        End If
        _Param = _Command.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        If Me.dias_laboral = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.dias_laboral
        End If
        _Param = _Command.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Param.Value = Me.alarma_id

        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _Transaccion.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _Transaccion.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

#End Region

#Region "InsertUpdate"

  ''' <summary>
  ''' Inserts a new row, or updates the existing one when the key already exists. With id 0, NULL is
  ''' sent for the key, leaving it to the database as in Insert. With a nonzero id that matches an
  ''' existing row, the ON DUPLICATE KEY clause rewrites the other four columns.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
    Dim _Param As New MySqlParameter
    Dim _Transaccion As MySqlTransaction
    Using _Command As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _Transaccion = _Conexion.BeginTransaction
      Else
        _Transaccion = _tran
      End If
      _Command.Transaction = _Transaccion
      _Command.Connection = _Conexion
      Try
        _Command.CommandText = "INSERT INTO alarma_zona (id,numero,nombre,dias_laboral,alarma_id) VALUES (?id,?numero,?nombre,?dias_laboral,?alarma_id)" & vbCrLf &
        " ON DUPLICATE KEY UPDATE numero=?numero,nombre=?nombre,dias_laboral=?dias_laboral,alarma_id=?alarma_id"
        _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        If Me.id = 0 Then
          ' Sending 0 instead of NULL would target a row with key 0 rather than leave the key to
          ' the database.
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.id
        End If
        _Param = _Command.Parameters.Add("?numero", MySqlDbType.UInt24, 5)
        _Param.Value = Me.numero
        _Param = _Command.Parameters.Add("?nombre", MySqlDbType.VarChar, 120)
        If Me.nombre = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.nombre
        End If
        _Param = _Command.Parameters.Add("?dias_laboral", MySqlDbType.Set, 0)
        If Me.dias_laboral = "" Then
          _Param.Value = DBNull.Value
        Else
          _Param.Value = Me.dias_laboral
        End If
        _Param = _Command.Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
        _Param.Value = Me.alarma_id

        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _Transaccion.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _Transaccion.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      ' The guard keeps the current Me.id whenever the driver reports 0. In that case the return
      ' value is 0, not the row's id, so callers should read Me.id afterwards.
      If _Command.LastInsertedId > 0 Then
        Me.id = _Command.LastInsertedId
      End If
      Return _Command.LastInsertedId
    End Using
  End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' Deletes by Me.id only and leaves Me.id unchanged afterwards. The method returns True even when
  ''' no row matched.
  ''' </summary>
  Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _Param As New MySqlParameter
    Dim _Transaccion As MySqlTransaction
    Using _Command As New MySqlCommand
      If _Conexion.State <> ConnectionState.Open Then
        _Conexion.Open()
      End If
      If _tran Is Nothing Then
        _Transaccion = _Conexion.BeginTransaction
      Else
        _Transaccion = _tran
      End If
      _Command.Transaction = _Transaccion
      _Command.Connection = _Conexion
      Try
        _Command.CommandText = "DELETE FROM alarma_zona WHERE id=?id"
        ' With id 0 the statement matches only a row whose key is 0.
        _Param = _Command.Parameters.Add("?id", MySqlDbType.UInt32, 10)
        _Param.Value = Me.id

        _Command.ExecuteNonQuery()
        If _tran Is Nothing Then
          _Transaccion.Commit()
        End If
      Catch ex As Exception
        If _tran Is Nothing Then
          _Transaccion.Rollback()
        End If
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

#End Region

#Region "Foreign Keys"

  ''' <summary>
  ''' Loads only the first row returned for the alarm into Me, even when several zones share that
  ''' alarm_id. There is no ORDER BY, so which zone is loaded is not fixed. FillListByAlarma returns
  ''' all of them.
  ''' </summary>
  Public Sub FillByalarma(ByVal AlarmaId As Integer, ByRef _Conexion As MySqlConnection)
    Using _Command As New MySqlCommand
      With _Command
        .CommandText = "SELECT " & CAMPOS & " FROM alarma_zona a WHERE alarma_id=?alarma_id"
        .Connection = _Conexion
        .Parameters.AddWithValue("alarma_id", AlarmaId)
        Dim _Da As New MySqlDataAdapter(_Command)
        Dim _Dt As New DataTable
        _Da.Fill(_Dt)
        ' When the alarm has no zones, Me keeps its previous values.
        If _Dt.Rows.Count > 0 Then
          CargarFila(_Dt.Rows(0), Me)
        End If
      End With
    End Using
  End Sub

#End Region

End Class
