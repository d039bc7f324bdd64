' Maps rows of the servicio_tipovehiculo table to objects and writes them back through MySQL
' commands. Each row holds a vehiculo_tipo_id and a servicio_id plus odometrocambio and
' mesescambio values. FillList, FillListByServicio, FillListByVehiculo_tipo and
' FillByservicio_tipovehiculo fill a DataTable and pass its rows to CargarLista and CargarFila.
' The write methods share one pattern: open the connection if needed, use the caller's transaction
' or own one, and send empty odometrocambio and zero mesescambio as NULL. The Servicio and
' Vehiculo_tipo properties load their parent objects lazily through the connection returned by
' ClsVariablesSesion.Instancia.getConn.
Imports System.Data.Common
Imports System.Data
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports modEntitiesAlrero.AdditionalFunctions
Public Class servicio_tipovehiculo
#Region "Variables - Propiedades"
    Private _id As Int32
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property
    Private _vehiculo_tipo_id As Int32
    Public Property vehiculo_tipo_id() As Int32
        Get
            Return _vehiculo_tipo_id
        End Get
        Set(ByVal Value As Int32)
            _vehiculo_tipo_id = Value
        End Set
    End Property
    Private _servicio_id As Int32
    Public Property servicio_id() As Int32
        Get
            Return _servicio_id
        End Get
        Set(ByVal Value As Int32)
            _servicio_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text; an empty string stands for NULL in both directions, since writes send NULL for
    ''' it and CargarFila turns NULL back into it.
    ''' </summary>
    Private _odometrocambio As String
    Public Property odometrocambio() As String
        Get
            Return _odometrocambio
        End Get
        Set(ByVal Value As String)
            _odometrocambio = Value
        End Set
    End Property
    ''' <summary>
    ''' Zero stands for NULL: writes send NULL when it is 0, and CargarFila reads NULL as 0, so a
    ''' stored NULL comes back as 0.
    ''' </summary>
    Private _mesescambio As Int32
    Public Property mesescambio() As Int32
        Get
            Return _mesescambio
        End Get
        Set(ByVal Value As Int32)
            _mesescambio = Value
        End Set
    End Property
    ''' <summary>
    ''' Row state marker that the constructor does not set, CargarFila does not load and no SQL here
    ''' writes; only callers and Clone give it a value.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set
    End Property
#End Region
#Region "Propiedades para almacenar las Padres"
    ''' <summary>
    ''' Cached parent: the first read builds a servicio and, when servicio_id is positive, loads it
    ''' by that id. Later reads return the cached object even if servicio_id has changed, until the
    ''' setter replaces it or sets it to Nothing. With servicio_id 0 the result is an empty servicio
    ''' with id 0.
    ''' </summary>
    Private _Servicio As servicio
    Public Property Servicio() As servicio
        Get
            If _Servicio Is Nothing Then
                _Servicio = New servicio
                If _servicio_id > 0 Then _Servicio.FillByservicio(_servicio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Servicio
        End Get
        Set(ByVal value As servicio)
            _Servicio = value
        End Set
    End Property
    ''' <summary>
    ''' Same lazy caching as Servicio, keyed on vehiculo_tipo_id and loaded through
    ''' FillByvehiculo_tipo only when that id is positive.
    ''' </summary>
    Private _Vehiculo_tipo As vehiculo_tipo
    Public Property Vehiculo_tipo() As vehiculo_tipo
        Get
            If _Vehiculo_tipo Is Nothing Then
                _Vehiculo_tipo = New vehiculo_tipo
                If _vehiculo_tipo_id > 0 Then _Vehiculo_tipo.FillByvehiculo_tipo(_vehiculo_tipo_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Vehiculo_tipo
        End Get
        Set(ByVal value As vehiculo_tipo)
            _Vehiculo_tipo = value
        End Set
    End Property
#End Region
#Region "Contantes"
    ''' <summary>
    ''' Follows the same s alias convention as servicio.CAMPOS; every FROM clause below aliases the
    ''' table as s, and CargarFila reads these five names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.vehiculo_tipo_id,s.servicio_id,s.odometrocambio,s.mesescambio"
        End Get
    End Property
#End Region
#Region "Constructor"
    ''' <summary>
    ''' These defaults match what CargarFila uses for NULL and what the writes turn into NULL, so a
    ''' new object inserted unchanged stores NULL for odometrocambio and mesescambio.
    ''' </summary>
    Public Sub New()
        id = 0
        vehiculo_tipo_id = 0
        servicio_id = 0
        odometrocambio = ""
        mesescambio = 0
    End Sub
#End Region
#Region "Functions Type Clone"
    ''' <summary>
    ''' Copies scalar fields only; cached Servicio and Vehiculo_tipo objects are not copied, so the
    ''' clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As servicio_tipovehiculo
        Dim NewEntidad As New servicio_tipovehiculo
        With NewEntidad
            .id = id
            .vehiculo_tipo_id = vehiculo_tipo_id
            .servicio_id = servicio_id
            .odometrocambio = odometrocambio
            .mesescambio = mesescambio
            .EstadoFila = EstadoFila
        End With
        Return NewEntidad
    End Function
#End Region
#Region "FillList"
    ''' <summary>
    ''' Returns every row without a filter; an empty table gives an empty list.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of servicio_tipovehiculo)
        Using DbCmd As MySqlCommand = New MySqlCommand
            Dim lst As New List(Of servicio_tipovehiculo)
            With DbCmd
                .CommandText = "SELECT " + servicio_tipovehiculo.CAMPOS + " FROM servicio_tipovehiculo s"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(DbCmd)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
#End Region
#Region "FillListByServicio"
    ''' <summary>
    ''' Filters on servicio_id with a bound parameter; the vbCrLf separates the alias s from WHERE,
    ''' and without it the text would read sWHERE.
    ''' </summary>
    Public Shared Function FillListByServicio(ByVal servicio_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of servicio_tipovehiculo)
        Using DbCmd As MySqlCommand = New MySqlCommand
            Dim lst As New List(Of servicio_tipovehiculo)
            With DbCmd
                .CommandText = "SELECT " + servicio_tipovehiculo.CAMPOS + " FROM servicio_tipovehiculo s" & vbCrLf
                .CommandText &= "WHERE servicio_id = ?servicio_id"
                .Parameters.AddWithValue("?servicio_id", servicio_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(DbCmd)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
#End Region
#Region "FillListByVehiculo_tipo"
    ''' <summary>
    ''' Same shape as FillListByServicio, filtered on vehiculo_tipo_id instead.
    ''' </summary>
    Public Shared Function FillListByVehiculo_tipo(ByVal vehiculo_tipo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of servicio_tipovehiculo)
        Using DbCmd As MySqlCommand = New MySqlCommand
            Dim lst As New List(Of servicio_tipovehiculo)
            With DbCmd
                .CommandText = "SELECT " + servicio_tipovehiculo.CAMPOS + " FROM servicio_tipovehiculo s" & vbCrLf
                .CommandText &= "WHERE vehiculo_tipo_id = ?vehiculo_tipo_id"
                .Parameters.AddWithValue("?vehiculo_tipo_id", vehiculo_tipo_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(DbCmd)
                Dim Dt As New DataTable()
                Da.Fill(Dt)
                CargarLista(Dt, lst)
            End With
            Return lst
        End Using
    End Function
#End Region
#Region "Metodo para cargar informacion de la BD hacia la Entidad"
    ''' <summary>
    ''' Builds one new object per row in table order and appends it after any items already in
    ''' Lista.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of servicio_tipovehiculo))
        If Dt.Rows.Count > 0 Then
            Dim Row As DataRow
            Dim NewEntidad As servicio_tipovehiculo
            For Each Row In Dt.Rows
                NewEntidad = New servicio_tipovehiculo
                CargarFila(Row, NewEntidad)
                Lista.Add(NewEntidad)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each NULL column gets the constructor default; a row (5, 2, 9, NULL, 6) ends with
    ''' odometrocambio empty and mesescambio 6.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As servicio_tipovehiculo)
        If Not Fila("id") Is DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Not Fila("vehiculo_tipo_id") Is DBNull.Value Then O.vehiculo_tipo_id = Fila("vehiculo_tipo_id") Else O.vehiculo_tipo_id = 0
        If Not Fila("servicio_id") Is DBNull.Value Then O.servicio_id = Fila("servicio_id") Else O.servicio_id = 0
        If Not Fila("odometrocambio") Is DBNull.Value Then O.odometrocambio = Fila("odometrocambio") Else O.odometrocambio = ""
        If Not Fila("mesescambio") Is DBNull.Value Then O.mesescambio = Fila("mesescambio") Else O.mesescambio = 0
    End Sub
#End Region
#Region "Fill By PK"
    ''' <summary>
    ''' Overwrites this instance from the first matching row; with no match the object keeps its
    ''' previous values and nothing signals the miss.
    ''' </summary>
    Public Sub FillByservicio_tipovehiculo(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using DbCmd As MySqlCommand = New MySqlCommand
            With DbCmd
                .CommandText = "SELECT " + servicio_tipovehiculo.CAMPOS + " FROM servicio_tipovehiculo s WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(DbCmd)
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
            End With
        End Using
    End Sub

#End Region
#Region "Metodo Insert"
    ''' <summary>
    ''' Inserts without id so the table assigns one; id is then set from LastInsertedId and
    ''' returned. The connection is left open.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Parametro As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using dbCmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no caller transaction the method owns one and commits or rolls it back itself;
            ' with one passed in, the caller decides.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            dbCmd.Transaction = tran
            dbCmd.Connection = _Conexion
            Try
                dbCmd.CommandText = "INSERT INTO servicio_tipovehiculo (vehiculo_tipo_id,servicio_id,odometrocambio,mesescambio) VALUES (?vehiculo_tipo_id,?servicio_id,?odometrocambio,?mesescambio)"
                Parametro = dbCmd.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
                Parametro.Value = vehiculo_tipo_id
                Parametro = dbCmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
                Parametro.Value = servicio_id
                Parametro = dbCmd.Parameters.Add("?odometrocambio", MySqlDbType.String, 20)
                ' Empty text is sent as NULL, not as an empty string; CargarFila maps it back to
                ' empty on read.
                If odometrocambio = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = odometrocambio
                Parametro = dbCmd.Parameters.Add("?mesescambio", MySqlDbType.Int32, 4)
                ' Example: mesescambio 12 is sent as 12, and mesescambio 0 is sent as NULL.
                If mesescambio = 0 Then Parametro.Value = DBNull.Value Else Parametro.Value = mesescambio
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The rethrown exception keeps only the message, not the original type or an inner
                ' exception.
                Throw New Exception(ex.Message)
            End Try
            Me.id = dbCmd.LastInsertedId
            Return dbCmd.LastInsertedId
        End Using
    End Function
#End Region
#Region "Metodo Update"
    ''' <summary>
    ''' Rewrites all four data columns for the row keyed by id, with the same NULL mapping as
    ''' Insert; True is returned whenever nothing throws, even if no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using dbCmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            dbCmd.Transaction = tran
            dbCmd.Connection = _Conexion
            Try
                dbCmd.CommandText = "UPDATE servicio_tipovehiculo SET vehiculo_tipo_id=?vehiculo_tipo_id,servicio_id=?servicio_id,odometrocambio=?odometrocambio,mesescambio=?mesescambio WHERE id=?id"
                ' ?id is added before the others even though it comes last in the SQL; parameters
                ' bind by name, so their order does not matter.
                Parametro = dbCmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                Parametro.Value = id
                Parametro = dbCmd.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
                Parametro.Value = vehiculo_tipo_id
                Parametro = dbCmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
                Parametro.Value = servicio_id
                Parametro = dbCmd.Parameters.Add("?odometrocambio", MySqlDbType.String, 20)
                If odometrocambio = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = odometrocambio
                Parametro = dbCmd.Parameters.Add("?mesescambio", MySqlDbType.Int32, 4)
                If mesescambio = 0 Then Parametro.Value = DBNull.Value Else Parametro.Value = mesescambio
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region
#Region "Metodo InsertUpdate"
    ''' <summary>
    ''' Upsert: id 0 goes out as NULL so a new key is assigned; a nonzero id either inserts that key
    ''' or, on a duplicate key, overwrites the four data columns with these values.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Parametro As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using dbCmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            dbCmd.Transaction = tran
            dbCmd.Connection = _Conexion
            Try
                dbCmd.CommandText = "INSERT INTO servicio_tipovehiculo (id,vehiculo_tipo_id,servicio_id,odometrocambio,mesescambio) VALUES (?id,?vehiculo_tipo_id,?servicio_id,?odometrocambio,?mesescambio)" & vbCrLf & " ON DUPLICATE KEY UPDATE vehiculo_tipo_id=?vehiculo_tipo_id,servicio_id=?servicio_id,odometrocambio=?odometrocambio,mesescambio=?mesescambio"
                Parametro = dbCmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                If id = 0 Then Parametro.Value = DBNull.Value Else Parametro.Value = id
                Parametro = dbCmd.Parameters.Add("?vehiculo_tipo_id", MySqlDbType.UInt16, 3)
                Parametro.Value = vehiculo_tipo_id
                Parametro = dbCmd.Parameters.Add("?servicio_id", MySqlDbType.Int32, 11)
                Parametro.Value = servicio_id
                Parametro = dbCmd.Parameters.Add("?odometrocambio", MySqlDbType.String, 20)
                If odometrocambio = "" Then Parametro.Value = DBNull.Value Else Parametro.Value = odometrocambio
                Parametro = dbCmd.Parameters.Add("?mesescambio", MySqlDbType.Int32, 4)
                If mesescambio = 0 Then Parametro.Value = DBNull.Value Else Parametro.Value = mesescambio
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id, so a reported zero keeps the current id;
            ' the raw value is returned either way.
            If dbCmd.LastInsertedId > 0 Then Me.id = dbCmd.LastInsertedId
            Return dbCmd.LastInsertedId
        End Using
    End Function
#End Region
#Region "Metodo Delete"
    ''' <summary>
    ''' Removes the row keyed by id; this object keeps its fields afterward, and True is returned
    ''' whenever no exception is raised.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Parametro As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using dbCmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            dbCmd.Transaction = tran
            dbCmd.Connection = _Conexion
            Try
                dbCmd.CommandText = "DELETE FROM servicio_tipovehiculo WHERE id=?id"
                Parametro = dbCmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                Parametro.Value = id
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
#End Region
End Class
