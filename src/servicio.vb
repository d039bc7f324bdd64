' Maps rows of the servicio table to objects and writes them back through MySQL commands. Reads go
' through FillList or FillByservicio, which fill a DataTable and hand its rows to CargarLista and
' CargarFila, where DBNull becomes 0 or an empty string. Insert, Update, InsertUpdate and Delete
' each open the connection if it is not open. Each then either runs inside the caller's
' transaction or starts, commits and rolls back its own. The SELECT text is built from CAMPOS,
' whose columns carry the alias s, so every query here names the table as s.
Imports System.Data.Common
Imports System.Data
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient
Imports modEntitiesAlrero.AdditionalFunctions
Public Class servicio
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
    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Row state marker that the constructor does not set, CargarFila does not load and no SQL here
    ''' writes, so it holds only what callers assign and what Clone copies.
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
#Region "Propiedades para almacenar las Detalles"
    ''' <summary>
    ''' No method in this class loads these detail rows; the getter creates an empty list on first
    ''' read so callers can add to it without a null check.
    ''' </summary>
    Private _lstMantenimientoServicio As List(Of mantenimiento_servicio)
    Public Property lstMantenimientoServicio() As List(Of mantenimiento_servicio)
        Get
            If _lstMantenimientoServicio Is Nothing Then
                _lstMantenimientoServicio = New List(Of mantenimiento_servicio)
            End If
            Return _lstMantenimientoServicio
        End Get
        Set(ByVal value As List(Of mantenimiento_servicio))
            _lstMantenimientoServicio = value
        End Set
    End Property
    Private _lstServicioTipovehiculo As List(Of servicio_tipovehiculo)
    Public Property lstServicioTipovehiculo() As List(Of servicio_tipovehiculo)
        Get
            If _lstServicioTipovehiculo Is Nothing Then
                _lstServicioTipovehiculo = New List(Of servicio_tipovehiculo)
            End If
            Return _lstServicioTipovehiculo
        End Get
        Set(ByVal value As List(Of servicio_tipovehiculo))
            _lstServicioTipovehiculo = value
        End Set
    End Property
#End Region
#Region "Contantes"
    ''' <summary>
    ''' Column list shared by every SELECT here; its s prefix requires the FROM clause to alias
    ''' servicio as s, and CargarFila reads the same two column names.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "s.id,s.nombre"
        End Get
    End Property
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Starts with id 0, which InsertUpdate treats as a new row and sends as NULL.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
    End Sub
#End Region
#Region "Functions Type Clone"
    ''' <summary>
    ''' Copies only the scalar fields; the new object builds its own empty detail lists on first
    ''' access instead of sharing these.
    ''' </summary>
    Public Function Clone() As servicio
        Dim NewEntidad As New servicio
        With NewEntidad
            .id = id
            .nombre = nombre
            .EstadoFila = EstadoFila
        End With
        Return NewEntidad
    End Function
#End Region
#Region "FillList"
    ''' <summary>
    ''' Loads every row without a filter; the adapter opens a closed connection for the fill and
    ''' closes it again, and an empty table yields an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of servicio)
        Using DbCmd As MySqlCommand = New MySqlCommand
            Dim lst As New List(Of servicio)
            With DbCmd
                .CommandText = "SELECT " + servicio.CAMPOS + " FROM servicio s"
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
    ''' Builds one new servicio per row in table order and appends it, so items already in Lista
    ''' stay in front.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of servicio))
        If Dt.Rows.Count > 0 Then
            Dim Row As DataRow
            Dim NewEntidad As servicio
            For Each Row In Dt.Rows
                NewEntidad = New servicio
                CargarFila(Row, NewEntidad)
                Lista.Add(NewEntidad)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps NULL columns to the constructor defaults and converts the column values implicitly; a
    ''' row (7, NULL) ends as id 7 with an empty nombre.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As servicio)
        If Not Fila("id") Is DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Not Fila("nombre") Is DBNull.Value Then O.nombre = Fila("nombre") Else O.nombre = ""
    End Sub
#End Region
#Region "Fill By PK"
    ''' <summary>
    ''' Overwrites this instance's id and nombre from the first matching row; when no row matches,
    ''' the object keeps its previous values and nothing signals the miss.
    ''' </summary>
    Public Sub FillByservicio(ByVal Id As Int32, ByRef _Conexion As MySqlConnection)
        Using DbCmd As MySqlCommand = New MySqlCommand
            With DbCmd
                .CommandText = "SELECT " + servicio.CAMPOS + " FROM servicio s WHERE id=?id"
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
    ''' Inserts nombre only and lets the table assign the key, then copies LastInsertedId into id
    ''' and returns it; the connection is left open afterward.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Int32
        Dim Parametro As MySqlParameter = New MySqlParameter
        Dim tran As MySqlTransaction
        Using dbCmd As MySqlCommand = New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' With no caller transaction the method owns one and commits or rolls it back itself;
            ' with one passed in, committing and rolling back are left to the caller.
            If _tran Is Nothing Then tran = _Conexion.BeginTransaction() Else tran = _tran
            dbCmd.Transaction = tran
            dbCmd.Connection = _Conexion
            Try
                dbCmd.CommandText = "INSERT INTO servicio (nombre) VALUES (?nombre)"
                Parametro = dbCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                Parametro.Value = nombre
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' The rethrown exception carries only the message text, not the original exception
                ' type or an inner exception.
                Throw New Exception(ex.Message)
            End Try
            Me.id = dbCmd.LastInsertedId
            Return dbCmd.LastInsertedId
        End Using
    End Function
#End Region
#Region "Metodo Update"
    ''' <summary>
    ''' Writes nombre to the row whose key equals id; True follows any run that does not throw,
    ''' including one where no row had that id.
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
                dbCmd.CommandText = "UPDATE servicio SET nombre=?nombre WHERE id=?id"
                Parametro = dbCmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                Parametro.Value = id
                Parametro = dbCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                Parametro.Value = nombre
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
    ''' Upsert: id 0 is sent as NULL so the table assigns a new key; a nonzero id inserts that key
    ''' or, if it already exists, replaces nombre on that row.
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
                dbCmd.CommandText = "INSERT INTO servicio (id,nombre) VALUES (?id,?nombre)" & vbCrLf & " ON DUPLICATE KEY UPDATE nombre=?nombre"
                Parametro = dbCmd.Parameters.Add("?id", MySqlDbType.Int32, 11)
                If id = 0 Then Parametro.Value = DBNull.Value Else Parametro.Value = id
                Parametro = dbCmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                Parametro.Value = nombre
                dbCmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive LastInsertedId replaces id, so a zero reported by the command leaves
            ' the current id in place; the raw value is still returned.
            If dbCmd.LastInsertedId > 0 Then Me.id = dbCmd.LastInsertedId
            Return dbCmd.LastInsertedId
        End Using
    End Function
#End Region
#Region "Metodo Delete"
    ''' <summary>
    ''' Removes the row keyed by id; this object keeps its field values afterward, and True is
    ''' returned whenever no exception is raised.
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
                dbCmd.CommandText = "DELETE FROM servicio WHERE id=?id"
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
