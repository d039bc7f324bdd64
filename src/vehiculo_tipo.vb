' Maps rows of the vehiculo_tipo table (id, nombre, imagen) to objects and writes them back
' through MySQL. FillList and FillByvehiculo_tipo read with a SELECT built from CAMPOS, and
' CargarFila copies each row into the fields, turning NULL into 0 or an empty string. The write
' methods share one transaction pattern: open the connection if needed, then join the caller's
' transaction or start, commit and roll back their own. An empty imagen is written as NULL and
' read back as an empty string, so the two count as the same value.
Imports MySql.Data.MySqlClient
Imports System.Collections.Generic
Public Class vehiculo_tipo

    Private _id As Integer
		Public Property id() As Integer
				Get
						Return _id
				End Get
				Set(ByVal value As Integer)
						_id = value
				End Set
    End Property

    Private _nombre As String
		    Public Property nombre() As String
				Get
						Return _nombre
				End Get
				Set(ByVal value As String)
						_nombre = value
				End Set
    End Property

    Private _imagen As String
		    Public Property imagen() As String
				Get
						Return _imagen
				End Get
				Set(ByVal value As String)
						_imagen = value
				End Set
    End Property

  ''' <summary>
  ''' Row-state marker; only Clone copies it, and neither the constructor nor CargarFila sets it.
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
    
    Private _lstServicioTipovehiculo As List(Of servicio_tipovehiculo)
    ''' <summary>
    ''' Representa una colección o lista de Contenido.servicio_tipovehiculo , donde  servicio_tipovehiculo.tipovehiculo = id   
    ''' </summary>
  Public Property lstServicioTipovehiculo() As List(Of servicio_tipovehiculo)
    Get
      ' The getter never returns Nothing, because an unset or Nothing-assigned list is replaced by
      ' a new empty one. Nothing in this class fills it, so it stays empty until a caller assigns
      ' it or adds to it.
      If _lstServicioTipovehiculo Is Nothing Then
        _lstServicioTipovehiculo = New List(Of servicio_tipovehiculo)()        
      End If
      Return _lstServicioTipovehiculo
    End Get
    Set(value As List(Of servicio_tipovehiculo))
      _lstServicioTipovehiculo = value
    End Set
  End Property
    
    Private _lstVehiculo As List(Of vehiculo)
    ''' <summary>
    ''' Representa una colección o lista de Vehiculos.vehiculo , donde  vehiculo.tipo_vehiculo = id   
    ''' </summary>
  Public Property lstVehiculo() As List(Of vehiculo)
    Get
      ' Follows the same empty-list rule as lstServicioTipovehiculo; this class does not load the
      ' related vehicles.
      If _lstVehiculo Is Nothing Then
        _lstVehiculo = New List(Of vehiculo)()        
      End If
      Return _lstVehiculo
    End Get
    Set(value As List(Of vehiculo))
      _lstVehiculo = value
    End Set
  End Property
    
    ''' <summary>
    ''' Devuelve string para hacer los select de la tabla vehiculo_tipo
    ''' </summary>
    Public Shared Readonly Property CAMPOS() As String
        Get
            Return "v.id,v.nombre,v.imagen" 
        End Get
    End Property
    
    Public Sub New()
         ' Strings start empty rather than Nothing, which matches what CargarFila stores for NULL
         ' columns.
         _id = 0 : _nombre = "" : _imagen = ""
    End Sub

    ''' <summary>
    ''' Copies the three columns and EstadoFila; the related lists are not copied, so the clone
    ''' starts with empty lists.
    ''' </summary>
    Public Function Clone() As vehiculo_tipo
        Dim ClonedvehiculoTipo As New vehiculo_tipo()
        With ClonedvehiculoTipo
     .id = _id
     .nombre = _nombre
     .imagen = _imagen
     .EstadoFila = _EstadoFila
        End With
        Return ClonedvehiculoTipo
    End Function

    ''' <summary>
    ''' Returns every row of the table in the order the DataTable holds them; an empty table gives
    ''' an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of vehiculo_tipo)
        Using _cmd As New MySqlCommand()
            Dim Lista As New List(Of vehiculo_tipo)
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_tipo v"
                .Connection = _Conexion
                Dim _da As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                _da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

       
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of vehiculo_tipo))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                  Dim O As New vehiculo_tipo
                  CargarFila(Fila, O)
                  Lista.Add(O)
            Next
        End If
    End Sub


    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As vehiculo_tipo)
        ' Each NULL column is replaced, id by 0 and the strings by "". A row (5, 'Moto', NULL)
        ' therefore loads as id 5, nombre "Moto", imagen "".
        If Not Fila.Item("id") Is DBNull.Value Then
          O.id = Fila.Item("id")
            Else
          O.id = 0
        End If
        If Not Fila.Item("nombre") Is DBNull.Value Then
          O.nombre = Fila.Item("nombre")
            Else
          O.nombre = ""
        End If
        If Not Fila.Item("imagen") Is DBNull.Value Then
          O.imagen = Fila.Item("imagen")
            Else
          O.imagen = ""
        End If
        
        
    End Sub
    ''' <summary>
    ''' Loads the row whose id equals Id into this instance; with no matching row, nothing is
    ''' assigned and the current values stay.
    ''' </summary>
    Public Sub FillByvehiculo_tipo(Id As Integer, ByRef _Conexion As MySqlConnection)
        Using _cmd As New MySqlCommand()
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM vehiculo_tipo v WHERE id=?id"
                .Connection = _Conexion
                
                .Parameters.AddWithValue("id", Id)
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
  ''' The id column is not sent. After the statement runs, id is set from LastInsertedId and that
  ''' same value is returned, using the same transaction pattern as the other write methods.
  ''' </summary>
  Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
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
          _cmd.CommandText = "INSERT INTO vehiculo_tipo (nombre,imagen) VALUES (?nombre,?imagen)"
          _param = _cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
          _param.Value = nombre
          _param = _cmd.Parameters.Add("?imagen", MySqlDbType.VarChar, 80)
          ' An empty imagen is stored as NULL. On reload CargarFila turns it back into "", so
          ' saving "" and reading it again gives "".
          If imagen="" Then
            _param.Value = DBNull.Value
          Else
            _param.Value = imagen
          End If
          _cmd.ExecuteNonQuery()
          If _tran Is Nothing Then tran.Commit()
      Catch ex As Exception
        If _tran Is Nothing Then tran.Rollback()
        Throw New Exception(ex.Message)
      End Try
      id = _cmd.LastInsertedId
      Return _cmd.LastInsertedId
    End Using
  End Function
  ''' <summary>
  ''' Writes nombre and imagen to the row matching id. It returns True whenever no exception is
  ''' raised, even when no row has that id.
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
          _cmd.CommandText = "UPDATE vehiculo_tipo SET nombre=?nombre,imagen=?imagen WHERE id=?id"
          _param = _cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3)
          _param.Value = id
          _param = _cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
          _param.Value = nombre
          _param = _cmd.Parameters.Add("?imagen", MySqlDbType.VarChar, 80)
          If imagen="" Then
            _param.Value = DBNull.Value
          Else
            _param.Value = imagen
          End If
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
  ''' Inserts a new row or, when id already exists, updates only nombre and imagen through ON
  ''' DUPLICATE KEY UPDATE, so the key itself is never overwritten.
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
            _cmd.CommandText = "INSERT INTO vehiculo_tipo (id,nombre,imagen) VALUES (?id,?nombre,?imagen)" & vbCrLf
 _cmd.CommandText += " ON DUPLICATE KEY UPDATE nombre=?nombre,imagen=?imagen"
            _param = _cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3)
		' With id 0 the key is sent as NULL instead of 0; any other value is sent as is.
		If id=0 Then
			_param.Value = DBNull.Value
		  Else
			_param.Value = id
		  End If
        _param = _cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 80)
          _param.Value = nombre
        _param = _cmd.Parameters.Add("?imagen", MySqlDbType.VarChar, 80)
          If imagen="" Then
            _param.Value = DBNull.Value
          Else
            _param.Value = imagen
          End If
            _cmd.ExecuteNonQuery()
            If _tran Is Nothing Then tran.Commit()
         Catch ex As Exception
            If _tran Is Nothing Then tran.Rollback()
            Throw New Exception(ex.Message)
         End Try
            ' A LastInsertedId of 0 leaves id unchanged, and only a positive value is copied into
            ' it, for example 7 gives id 7. The value is returned in either case.
            If _cmd.LastInsertedId>0 Then  id = _cmd.LastInsertedId
            Return _cmd.LastInsertedId
    End Using
  End Function
	''' <summary>
	''' Deletes the row matching the current id, using the same transaction pattern as Insert. It
	''' returns True whenever no exception is raised, even if no row had that id.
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
          _cmd.CommandText = "DELETE FROM vehiculo_tipo WHERE id=?id"
            _param = _cmd.Parameters.Add("?id", MySqlDbType.UInt16, 3)
    	_param.Value = id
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
