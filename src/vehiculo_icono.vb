' Maps rows of the vehiculo_icono table, which pairs an icono_id with a vehiculo_id, to objects
' and writes them back through MySQL. The shared FillList methods build a SELECT from CAMPOS, fill
' a DataTable and pass it to CargarLista, which makes one object per row through CargarFila.
' FillByvehiculo_icono uses the same CargarFila to load the current instance. Insert, Update,
' InsertUpdate and Delete follow one pattern: open the connection if needed, join the caller's
' transaction or start their own, and commit or roll back only a transaction they started
' themselves.
Imports MySql.Data.MySqlClient
Public Class vehiculo_icono

    Private _icono_id As Integer
		Public Property icono_id() As Integer
				Get
						Return _icono_id
				End Get
				Set(ByVal value As Integer)
						_icono_id = value
				End Set
    End Property

    Private _vehiculo_id As Integer
		Public Property vehiculo_id() As Integer
				Get
						Return _vehiculo_id
				End Get
				Set(ByVal value As Integer)
						_vehiculo_id = value
				End Set
    End Property

  ''' <summary>
  ''' Row-state marker; nothing in this class writes it except Clone, which copies it, so objects
  ''' from the loaders keep the default Char value.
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
    
    Private _Vehiculo As vehiculo
    ''' <summary>
    ''' Devuelve una instancia de vehiculo, usando vehiculo_id 
    ''' </summary>
  Public Property Vehiculo() As vehiculo
    Get
      ' Builds the related vehiculo on first read and caches it; later changes to vehiculo_id do
      ' not reload it, so assign Nothing through the setter to force a fresh load on the next
      ' read.
      If _Vehiculo Is Nothing Then
        _Vehiculo=New vehiculo()
        ' With vehiculo_id 0, the constructor's value, the object stays empty; otherwise it is
        ' filled through the connection returned by ClsVariablesSesion.Instancia.getConn.
        If _vehiculo_id > 0 Then _Vehiculo.FillByvehiculo(_vehiculo_id, ClsVariablesSesion.Instancia.getConn)
      End If
      Return _Vehiculo
    End Get
    Set(value As vehiculo)
      _Vehiculo = value
    End Set
  End Property
    
    ''' <summary>
    ''' Devuelve string para hacer los select de la tabla vehiculo_icono
    ''' </summary>
    Public Shared Readonly Property CAMPOS() As String
        Get
            ' Every query in this class aliases the table as v, so these prefixed column names
            ' resolve; any new query that uses CAMPOS must use the same alias.
            Return "v.icono_id,v.vehiculo_id" 
        End Get
    End Property
    
    Public Sub New()
         _icono_id = 0 : _vehiculo_id = 0
    End Sub

    ''' <summary>
    ''' Copies only the two ids and EstadoFila; the cached Vehiculo is not carried over, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As vehiculo_icono
        Dim ClonedvehiculoIcono As New vehiculo_icono()
        With ClonedvehiculoIcono
     .icono_id = _icono_id
     .vehiculo_id = _vehiculo_id
     .EstadoFila = _EstadoFila
        End With
        Return ClonedvehiculoIcono
    End Function

    ''' <summary>
    ''' Returns every row of the table; an empty table gives an empty list, not Nothing.
    ''' DbDataAdapter.Fill opens a closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of vehiculo_icono)
        Using _cmd As New MySqlCommand()
            Dim Lista As New List(Of vehiculo_icono)
      With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_icono v"
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                _da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByIcono(icono_id As Integer ,ByRef _Conexion As MySqlConnection) As List(Of vehiculo_icono)
        Using _cmd As New MySqlCommand()
            Dim Lista As New List(Of vehiculo_icono)
            With _cmd
                ' The line break keeps the WHERE clause apart from the table alias when the two
                ' strings are joined.
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_icono v" + vbCrLf
              .CommandText += "WHERE icono_id = ?icono_id" 
              .Parameters.AddWithValue("?icono_id",icono_id)
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                _da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Same as FillListByIcono but filtered on vehiculo_id; the value is bound as a parameter
    ''' rather than joined into the SQL text.
    ''' </summary>
    Public Shared Function FillListByVehiculo(vehiculo_id As Integer ,ByRef _Conexion As MySqlConnection) As List(Of vehiculo_icono)
        Using _cmd As New MySqlCommand()
            Dim Lista As New List(Of vehiculo_icono)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_icono v" + vbCrLf
              .CommandText += "WHERE vehiculo_id = ?vehiculo_id" 
              .Parameters.AddWithValue("?vehiculo_id",vehiculo_id)
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                _da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

       
    ''' <summary>
    ''' Appends to the list passed in, so items already in it are kept; rows are added in the order
    ''' the DataTable holds them.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of vehiculo_icono))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                  Dim O As New vehiculo_icono
                  CargarFila(Fila, O)
                  Lista.Add(O)
            Next
        End If
    End Sub


    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As vehiculo_icono)
        ' NULL columns become 0, so an object with icono_id 0 may come from a NULL column as well
        ' as from the constructor.
        If Not Fila.Item("icono_id") Is DBNull.Value Then
          O.icono_id = Fila.Item("icono_id")
            Else
          O.icono_id = 0
        End If
        If Not Fila.Item("vehiculo_id") Is DBNull.Value Then
          O.vehiculo_id = Fila.Item("vehiculo_id")
            Else
          O.vehiculo_id = 0
        End If
        
        
    End Sub
    ''' <summary>
    ''' Loads the row of the pair icono_id and vehiculo_id, the table's key. When no row matches,
    ''' the fields keep their previous values.
    ''' </summary>
    Public Sub FillByvehiculo_icono(icono_id As Integer, vehiculo_id As Integer, ByRef _Conexion As MySqlConnection)
        Using _cmd As New MySqlCommand()
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_icono v WHERE icono_id=?icono_id AND vehiculo_id=?vehiculo_id"
                .Connection = _Conexion
                
                .Parameters.AddWithValue("?icono_id", icono_id)
                .Parameters.AddWithValue("?vehiculo_id", vehiculo_id)
                Dim _da As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                _da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
  ''' <summary>
  ''' Inserts the pair as a new row. When _tran is Nothing the method starts its own transaction and
  ''' commits or rolls it back; when a transaction is passed in, the statement joins it and the
  ''' commit or rollback is left to the caller.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim _param As New MySqlParameter()
    Dim tran As MySqlTransaction
    Using _cmd As New MySqlCommand()
      ' The connection is opened here if it is not already open, and none of the write methods
      ' close it afterwards.
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction()
      Else
        tran = _tran
      End If
      _cmd.Transaction = tran
      _cmd.Connection = _Conexion
      Try
          _cmd.CommandText = "INSERT INTO vehiculo_icono (icono_id,vehiculo_id) VALUES (?icono_id,?vehiculo_id)"
          _param = _cmd.Parameters.Add("?icono_id", MySqlDbType.UInt24, 5)
          _param.Value = icono_id
          _param = _cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
          _param.Value = vehiculo_id
          _cmd.ExecuteNonQuery()
          If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        ' Failures are rethrown as a plain Exception that keeps only the original message, so
        ' callers cannot see the MySQL exception type or its error number.
        Throw New Exception(ex.Message)
      End Try
      ' Returns the command's LastInsertedId; the object's own fields are left unchanged.
      Return _cmd.LastInsertedId
    End Using
  End Function
  ''' <summary>
  ''' Uses the same transaction pattern as Insert. It returns True whenever no exception is raised,
  ''' because the number of affected rows is not checked, so a pair with no matching row still
  ''' returns True.
  ''' </summary>
  Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _param As New MySqlParameter()
    Dim tran As MySqlTransaction
    Using _cmd As New MySqlCommand()
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction()
      Else
        tran = _tran
      End If
      _cmd.Transaction = tran
      _cmd.Connection = _Conexion
      Try
          _cmd.CommandText = "UPDATE vehiculo_icono SET icono_id=?icono_id,vehiculo_id=?vehiculo_id WHERE icono_id=?icono_id AND vehiculo_id=?vehiculo_id"
          _param = _cmd.Parameters.Add("?icono_id", MySqlDbType.UInt24, 5)
          _param.Value = icono_id
          _param = _cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
          _param.Value = vehiculo_id
          _cmd.ExecuteNonQuery()
          If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function
  ''' <summary>
  ''' Inserts the pair or, when the key already exists, applies ON DUPLICATE KEY UPDATE with the
  ''' same values, so calling it for a pair that is already stored does not raise a duplicate-key
  ''' error.
  ''' </summary>
  Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
    Dim _param As New MySqlParameter()
    Dim tran As MySqlTransaction
    Using _cmd As New MySqlCommand()
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction()
      Else
        tran = _tran
      End If
      _cmd.Transaction = tran
      _cmd.Connection = _Conexion
      Try
            _cmd.CommandText = "INSERT INTO vehiculo_icono (icono_id,vehiculo_id) VALUES (?icono_id,?vehiculo_id)" & vbCrLf
 _cmd.CommandText += " ON DUPLICATE KEY UPDATE icono_id=?icono_id,vehiculo_id=?vehiculo_id"
            _param = _cmd.Parameters.Add("?icono_id", MySqlDbType.UInt24, 5)
            _param.Value = icono_id
            _param = _cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
            _param.Value = vehiculo_id
            _cmd.ExecuteNonQuery()
            If _tran Is Nothing Then tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
            If _cmd.LastInsertedId>0 Then  icono_id = _cmd.LastInsertedId
            Return _cmd.LastInsertedId
    End Using
  End Function
	''' <summary>
	''' Deletes the row that matches both current ids, using the same transaction pattern as Insert.
	''' It returns True whenever no exception is raised, even if no row matched.
	''' </summary>
	Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
    Dim _param As New MySqlParameter()
    Dim tran As MySqlTransaction
    Using _cmd As New MySqlCommand()
      If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
      If _tran Is Nothing Then
        tran = _Conexion.BeginTransaction()
      Else
        tran = _tran
      End If
      _cmd.Transaction = tran
      _cmd.Connection = _Conexion
      Try
          _cmd.CommandText = "DELETE FROM vehiculo_icono WHERE icono_id=?icono_id AND vehiculo_id=?vehiculo_id"
            _param = _cmd.Parameters.Add("?icono_id", MySqlDbType.UInt24, 5)
    	_param.Value = icono_id
      	_param = _cmd.Parameters.Add("?vehiculo_id", MySqlDbType.Int32, 11)
    	_param.Value = vehiculo_id
          _cmd.ExecuteNonQuery()
          If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      Return True
    End Using
  End Function

End Class
