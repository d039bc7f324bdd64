' Loads rows of the ultimo_punto table, keyed by equipo_vehiculo_id, into objects of this class
' and writes them back. Reads use the CAMPOS column list, which splits the spatial punto column
' into latitud and longitud. CargarFila then turns each DBNull into the same default the
' constructor sets. Writes build a Point(lat lng) text that the server turns into geometry with
' GeomFromText, store empty strings and a zero caracteristica_id as NULL, and let the server stamp
' fechahora_real with NOW(). Each write method opens the connection if needed and runs in the
' caller's transaction when one is passed, or else in one it begins and commits or rolls back
' itself.
Imports MySql.Data.MySqlClient
Public Class ultimo_punto
    ''' <summary>
    ''' Not a table column: CAMPOS, CargarFila and the write commands never touch it, so a reload
    ''' leaves it as it was and a save does not store it.
    ''' </summary>
    Public Property nivel As Integer
    Private _equipo_vehiculo_id As Integer
    Private _fechahora As DateTime
    Private _fechahora_real As DateTime
    ''' <summary>
    ''' Stays Nothing until assigned or loaded from a row with both coordinates. Insert, Update and
    ''' InsertUpdate read its coordinates, so it must be set before any of them is called.
    ''' </summary>
    Private _punto As punto
    Private _velocidad As Decimal
    Private _curso As Decimal
    Private _gpio As String
    Private _senal As String
    Private _distancia As Integer
    Private _ubicacion As String
    Private _ignicion As Integer
    Private _caracteristica_id As Integer
    ''' <summary>
    ''' No query reads or writes this value. Clone is the only code here that copies it, and the
    ''' constructor leaves it at the Char default, Chr(0).
    ''' </summary>
    Private _EstadoFila As Char

    Public Property equipo_vehiculo_id() As Integer
        Get
            Return Me._equipo_vehiculo_id

        End Get
        Set(ByVal Value As Integer)
            Me._equipo_vehiculo_id = Value
        End Set
    End Property
    Public Property fechahora() As DateTime
        Get
            Return Me._fechahora

        End Get
        Set(ByVal Value As DateTime)
            Me._fechahora = Value
        End Set
    End Property
    Public Property fechahora_real() As DateTime
        Get
            Return Me._fechahora_real
        End Get
        Set(ByVal Value As DateTime)
            Me._fechahora_real = Value
        End Set
    End Property
    Public Property punto() As punto
        Get
            Return Me._punto

        End Get
        Set(ByVal Value As punto)
            Me._punto = Value
        End Set
    End Property
    Public Property velocidad() As Decimal
        Get
            Return Me._velocidad

        End Get
        Set(ByVal Value As Decimal)
            Me._velocidad = Value
        End Set
    End Property
    Public Property curso() As Decimal
        Get
            Return Me._curso

        End Get
        Set(ByVal Value As Decimal)
            Me._curso = Value
        End Set
    End Property
    Public Property gpio() As String
        Get
            Return Me._gpio

        End Get
        Set(ByVal Value As String)
            Me._gpio = Value
        End Set
    End Property
    Public Property senal() As String
        Get
            Return Me._senal

        End Get
        Set(ByVal Value As String)
            Me._senal = Value
        End Set
    End Property
    Public Property distancia() As Integer
        Get
            Return Me._distancia

        End Get
        Set(ByVal Value As Integer)
            Me._distancia = Value
        End Set
    End Property
    Public Property ubicacion() As String
        Get
            Return Me._ubicacion

        End Get
        Set(ByVal Value As String)
            Me._ubicacion = Value
        End Set
    End Property
    Public Property ignicion() As Integer
        Get
            Return Me._ignicion

        End Get
        Set(ByVal Value As Integer)
            Me._ignicion = Value
        End Set
    End Property
    Public Property caracteristica_id() As Integer
        Get
            Return Me._caracteristica_id

        End Get
        Set(ByVal Value As Integer)
            Me._caracteristica_id = Value
        End Set
    End Property

    Public Property EstadoFila() As Char
        Get
            Return Me._EstadoFila

        End Get
        Set(ByVal Value As Char)
            Me._EstadoFila = Value
        End Set
    End Property
    ''' <summary>
    ''' CargarFila looks up the aliases latitud and longitud, so they must stay in step with this
    ''' list. X is taken as latitude because the write methods put latitude first in the Point text.
    ''' The u prefix requires every query that uses this list to alias the table as u.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "u.equipo_vehiculo_id,u.fechahora,X(u.punto) as latitud,Y(u.punto) as longitud,u.velocidad,u.curso,u.gpio,u.senal,u.distancia,u.ubicacion,u.ignicion,u.caracteristica_id,u.fechahora_real"

        End Get
    End Property

    '///CONSTRUCTOR(ES)
    Public Sub New()
        Me.equipo_vehiculo_id = 0
        ' 1900-01-01 00:00:00 is the "no time" marker. CargarFila uses the same value when the
        ' column is NULL, so callers can test for it after either path.
        Me.fechahora = "1900-01-01 00:00:00"
        Me.fechahora_real = "1900-01-01 00:00:00"
        Me.velocidad = 0
        Me.curso = 0
        Me.gpio = ""
        Me.senal = ""
        Me.distancia = 0
        Me.ubicacion = ""
        Me.ignicion = 0
        Me.caracteristica_id = 0
        nivel = -1 'nivel indefinido

    End Sub 'New
    ''' <summary>
    ''' Copies each property by hand, including nivel and EstadoFila. A property added later must be
    ''' added here too, or clones will carry the constructor default instead.
    ''' </summary>
    Public Function Clone() As ultimo_punto
        Dim Clon As New ultimo_punto
        With Clon
            .equipo_vehiculo_id = Me.equipo_vehiculo_id
            .fechahora = Me.fechahora
            .fechahora_real = Me.fechahora_real
            .punto = Me.punto
            .velocidad = Me.velocidad
            .curso = Me.curso
            .gpio = Me.gpio
            .senal = Me.senal
            .distancia = Me.distancia
            .ubicacion = Me.ubicacion
            .ignicion = Me.ignicion
            .caracteristica_id = Me.caracteristica_id
            .EstadoFila = Me.EstadoFila
            .nivel = Me.nivel
        End With
        Return Clon

    End Function
    ''' <summary>
    ''' Reads the whole table with no filter. An empty table gives an empty list, never Nothing. The
    ''' data adapter opens the connection itself if it is closed and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of ultimo_punto)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of ultimo_punto)
            With Cmd
                .CommandText = "SELECT " & ultimo_punto.CAMPOS & " FROM ultimo_punto u"
                .Connection = _Conexion

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                CargarLista(DT, Lista)

            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Each row gets a fresh object from the constructor before CargarFila fills it, so nivel is -1
    ''' on every loaded item. An empty table leaves Lista unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of ultimo_punto))
        If Dt.Rows.Count > 0 Then
            Dim Fila As DataRow
            Dim O As ultimo_punto
            For Each Fila In Dt.Rows
                O = New ultimo_punto
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Maps one result row onto O by alias name, so the row must contain every column named in
    ''' CAMPOS. Each NULL becomes the constructor's default: 0, an empty string or the 1900 date.
    ''' The write methods turn empty strings and a zero caracteristica_id back into NULL, so a load
    ''' and save round trip keeps NULLs as NULLs.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As ultimo_punto)
        If Fila("equipo_vehiculo_id") IsNot DBNull.Value Then O.equipo_vehiculo_id = CInt(Fila("equipo_vehiculo_id")) Else O.equipo_vehiculo_id = 0
        ' The value is turned into text and parsed back into a DateTime, not cast directly.
        If Fila("fechahora") IsNot DBNull.Value Then O.fechahora = DateTime.Parse(Fila("fechahora").ToString) Else O.fechahora = "1900-01-01 00:00:00"
        ' A punto is built only when both coordinates are present. If either is NULL, punto is
        ' Nothing, and a later write will fail when it builds the Point text.
        If Fila("latitud") IsNot DBNull.Value And Fila("longitud") IsNot DBNull.Value Then O.punto = New punto(CDbl(Fila("latitud")), CDbl(Fila("longitud"))) Else O.punto = Nothing
        If Fila("velocidad") IsNot DBNull.Value Then O.velocidad = CDec(Fila("velocidad")) Else O.velocidad = 0
        If Fila("curso") IsNot DBNull.Value Then O.curso = CDec(Fila("curso")) Else O.curso = 0
        If Fila("gpio") IsNot DBNull.Value Then O.gpio = CStr(Fila("gpio")) Else O.gpio = ""
        If Fila("senal") IsNot DBNull.Value Then O.senal = CStr(Fila("senal")) Else O.senal = ""
        If Fila("distancia") IsNot DBNull.Value Then O.distancia = CInt(Fila("distancia")) Else O.distancia = 0
        If Fila("ubicacion") IsNot DBNull.Value Then O.ubicacion = CStr(Fila("ubicacion")) Else O.ubicacion = ""
        If Fila("ignicion") IsNot DBNull.Value Then O.ignicion = CInt(Fila("ignicion")) Else O.ignicion = 0
        If Fila("caracteristica_id") IsNot DBNull.Value Then O.caracteristica_id = CInt(Fila("caracteristica_id")) Else O.caracteristica_id = 0

        If Fila("fechahora_real") IsNot DBNull.Value Then O.fechahora_real = DateTime.Parse(Fila("fechahora_real").ToString) Else O.fechahora_real = "1900-01-01 00:00:00"
    End Sub
    ''' <summary>
    ''' Only the first returned row is copied into this instance. If no row matches, every property
    ''' keeps its current value. For example, an object already holding data for id 5 and then
    ''' filled with an unknown id 9 still reports id 5's data.
    ''' </summary>
    Public Sub FillByultimo_punto(ByVal EquipoVehiculoID As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & ultimo_punto.CAMPOS & " FROM ultimo_punto u WHERE equipo_vehiculo_id=?equipo_vehiculo_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("equipo_vehiculo_id", EquipoVehiculoID)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                If DT.Rows.Count > 0 Then CargarFila(DT.Rows(0), Me)

            End With
        End Using
    End Sub
    ''' <summary>
    ''' Finds the row through vehiculo, matching both the client and the vehicle code. It follows
    ''' equipo_vehiculo to reach ultimo_punto.
    ''' </summary>
    Public Sub FillByultimo_punto(ByVal VehiculoCodigo As String, ByVal ClienteID As Integer, ByRef _Conexion As MySqlConnection)
        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & ultimo_punto.CAMPOS & " FROM ultimo_punto u " & vbCrLf
                .CommandText &= "JOIN equipo_vehiculo ev on ev.id=u.equipo_vehiculo_id" & vbCrLf
                .CommandText &= "JOIN vehiculo v on v.id=ev.vehiculo_id" & vbCrLf
                .CommandText &= "WHERE v.cliente_id=?cliente_id and  v.codigo=?codigo" & vbCrLf

                .Connection = _Conexion
                .Parameters.AddWithValue("cliente_id", ClienteID)
                .Parameters.AddWithValue("codigo", VehiculoCodigo)

                Dim Da As New MySqlDataAdapter(Cmd)
                Dim DT As New DataTable
                Da.Fill(DT)
                ' Several equipo_vehiculo rows can join to one vehicle. With no ORDER BY, the row
                ' taken is whichever the server returns first. With no rows, this instance is left
                ' unchanged.
                If DT.Rows.Count > 0 Then CargarFila(DT.Rows(0), Me)

            End With
        End Using
    End Sub
    ''' <summary>
    ''' Writes a new row from the current property values. A failure is reported only by an
    ''' exception. fechahora_real is set by the server's NOW(), not from the property.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' Opening here is what makes BeginTransaction below possible. A connection that is
            ' already open, as it must be when a caller's transaction is passed, is used as it is.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            ' The transaction is owned here only when none is passed. Only an owned transaction is
            ' committed or rolled back below, and a caller's transaction is left for the caller to
            ' finish.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText =
                "INSERT INTO ultimo_punto (equipo_vehiculo_id,fechahora,punto,velocidad,curso,gpio,senal,distancia,ubicacion,ignicion,caracteristica_id,fechahora_real)" &
                " VALUES (?equipo_vehiculo_id,?fechahora,GeomFromText(?punto),?velocidad,?curso,?gpio,?senal,?distancia,?ubicacion,?ignicion,?caracteristica_id,NOW())"

                parameter = cmd.Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.VarChar)
                ' Builds the text GeomFromText expects, with latitude first and a space between
                ' the coordinates. If punto is Nothing this line throws inside the Try, so an
                ' owned transaction is rolled back.
                parameter.Value = "Point(" & Punto.lat2string & " " & Punto.lng2string & ")"

                parameter = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                parameter.Value = equipo_vehiculo_id

                parameter = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                parameter.Value = fechahora

                parameter = cmd.Parameters.Add("?velocidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6)
                parameter.Value = velocidad
                parameter = cmd.Parameters.Add("?curso", MySql.Data.MySqlClient.MySqlDbType.Decimal, 5)
                parameter.Value = curso
                parameter = cmd.Parameters.Add("?gpio", MySql.Data.MySqlClient.MySqlDbType.VarChar, 4)
                ' An empty string is stored as NULL rather than as ''.
                If gpio = "" Then parameter.Value = DBNull.Value Else parameter.Value = gpio
                parameter = cmd.Parameters.Add("?senal", MySql.Data.MySqlClient.MySqlDbType.VarChar, 1)
                If senal = "" Then parameter.Value = DBNull.Value Else parameter.Value = senal
                parameter = cmd.Parameters.Add("?distancia", MySql.Data.MySqlClient.MySqlDbType.UInt64, 20)
                parameter.Value = distancia
                parameter = cmd.Parameters.Add("?ubicacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                If ubicacion = "" Then parameter.Value = DBNull.Value Else parameter.Value = ubicacion
                parameter = cmd.Parameters.Add("?ignicion", MySql.Data.MySqlClient.MySqlDbType.UInt16, 1)
                parameter.Value = ignicion
                parameter = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                ' Zero stands for "none" in this class and is stored as NULL.
                If caracteristica_id = 0 Then parameter.Value = DBNull.Value Else parameter.Value = caracteristica_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception carrying only the message, not the original
                ' MySqlException type.
                Throw New System.Exception(ex.Message)
            End Try
            ' The key is given by the caller, so only a positive LastInsertedId replaces it.
            If cmd.LastInsertedId > 0 Then Me.equipo_vehiculo_id = CInt(cmd.LastInsertedId)
            ' Returns the id the server reported. A 0 means no generated id was reported, not that
            ' the insert failed.
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Updates the row whose equipo_vehiculo_id equals this object's, so the key itself is never
    ''' changed. Unlike InsertUpdate, it leaves fechahora_real as stored. It also returns True when
    ''' no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                cmd.CommandText = "UPDATE ultimo_punto SET fechahora=?fechahora,punto=GeomFromText(?punto),velocidad=?velocidad,curso=?curso,gpio=?gpio,senal=?senal,distancia=?distancia,ubicacion=?ubicacion,ignicion=?ignicion,caracteristica_id=?caracteristica_id WHERE equipo_vehiculo_id=?equipo_vehiculo_id"

                parameter = cmd.Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.VarChar)
                ' The same Point text as in Insert, with the same requirement that punto is set.
                parameter.Value = "Point(" & Punto.lat2string & " " & Punto.lng2string & ")"

                parameter = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                parameter.Value = equipo_vehiculo_id

                parameter = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                parameter.Value = fechahora


                parameter = cmd.Parameters.Add("?velocidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6)
                parameter.Value = velocidad
                parameter = cmd.Parameters.Add("?curso", MySql.Data.MySqlClient.MySqlDbType.Decimal, 5)
                parameter.Value = curso
                parameter = cmd.Parameters.Add("?gpio", MySql.Data.MySqlClient.MySqlDbType.VarChar, 4)
                If gpio = "" Then parameter.Value = DBNull.Value Else parameter.Value = gpio
                parameter = cmd.Parameters.Add("?senal", MySql.Data.MySqlClient.MySqlDbType.VarChar, 1)
                If senal = "" Then parameter.Value = DBNull.Value Else parameter.Value = senal
                parameter = cmd.Parameters.Add("?distancia", MySql.Data.MySqlClient.MySqlDbType.UInt64, 20)
                parameter.Value = distancia
                parameter = cmd.Parameters.Add("?ubicacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                If ubicacion = "" Then parameter.Value = DBNull.Value Else parameter.Value = ubicacion
                parameter = cmd.Parameters.Add("?ignicion", MySql.Data.MySqlClient.MySqlDbType.UInt16, 1)
                parameter.Value = ignicion
                parameter = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                If caracteristica_id = 0 Then parameter.Value = DBNull.Value Else parameter.Value = caracteristica_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Reached only when no exception was thrown, so True only means the command ran, not
            ' that a row changed.
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Upsert: inserts a row, or if the key already exists, overwrites it. Either way
    ''' fechahora_real is refreshed with NOW(). Transaction and error handling match Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try

                ' Each named parameter is bound once but used in both the VALUES list and the
                ' UPDATE list. equipo_vehiculo_id is absent from the UPDATE list, so an existing
                ' row keeps its key.
                cmd.CommandText =
                 "INSERT INTO ultimo_punto (equipo_vehiculo_id,fechahora,punto,velocidad,curso,gpio,senal,distancia,ubicacion,ignicion,caracteristica_id,fechahora_real)" &
                " VALUES (?equipo_vehiculo_id,?fechahora,GeomFromText(?punto),?velocidad,?curso,?gpio,?senal,?distancia,?ubicacion,?ignicion,?caracteristica_id,NOW())" & vbCrLf _
                & " ON DUPLICATE KEY UPDATE fechahora=?fechahora,punto=GeomFromText(?punto),velocidad=?velocidad,curso=?curso,gpio=?gpio,senal=?senal,distancia=?distancia,ubicacion=?ubicacion,ignicion=?ignicion,caracteristica_id=?caracteristica_id,fechahora_real=NOW()"

                parameter = cmd.Parameters.Add("?punto", MySql.Data.MySqlClient.MySqlDbType.VarChar)
                parameter.Value = "Point(" & Punto.lat2string & " " & Punto.lng2string & ")"

                parameter = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                parameter.Value = equipo_vehiculo_id

                parameter = cmd.Parameters.Add("?fechahora", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                parameter.Value = fechahora
                parameter = cmd.Parameters.Add("?velocidad", MySql.Data.MySqlClient.MySqlDbType.Decimal, 6)
                parameter.Value = velocidad
                parameter = cmd.Parameters.Add("?curso", MySql.Data.MySqlClient.MySqlDbType.Decimal, 5)
                parameter.Value = curso
                parameter = cmd.Parameters.Add("?gpio", MySql.Data.MySqlClient.MySqlDbType.VarChar, 4)
                If gpio = "" Then parameter.Value = DBNull.Value Else parameter.Value = gpio
                parameter = cmd.Parameters.Add("?senal", MySql.Data.MySqlClient.MySqlDbType.VarChar, 1)
                If senal = "" Then parameter.Value = DBNull.Value Else parameter.Value = senal
                parameter = cmd.Parameters.Add("?distancia", MySql.Data.MySqlClient.MySqlDbType.UInt64, 20)
                parameter.Value = distancia
                parameter = cmd.Parameters.Add("?ubicacion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 150)
                If ubicacion = "" Then parameter.Value = DBNull.Value Else parameter.Value = ubicacion
                parameter = cmd.Parameters.Add("?ignicion", MySql.Data.MySqlClient.MySqlDbType.UInt16, 1)
                parameter.Value = ignicion
                parameter = cmd.Parameters.Add("?caracteristica_id", MySql.Data.MySqlClient.MySqlDbType.UInt16, 3)
                If caracteristica_id = 0 Then parameter.Value = DBNull.Value Else parameter.Value = caracteristica_id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' Same rule as in Insert: only a positive reported id replaces the key.
            If cmd.LastInsertedId > 0 Then Me.equipo_vehiculo_id = CInt(cmd.LastInsertedId)
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function
    ''' <summary>
    ''' Deletes by this object's equipo_vehiculo_id only. The other properties are ignored, and the
    ''' object itself is not reset.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim parameter As New MySqlParameter
        Dim tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If

            cmd.Transaction = tran
            cmd.Connection = _Conexion

            Try
                cmd.CommandText = "DELETE FROM ultimo_punto WHERE equipo_vehiculo_id=?equipo_vehiculo_id"

                parameter = cmd.Parameters.Add("?equipo_vehiculo_id", MySql.Data.MySqlClient.MySqlDbType.Int32, 11)
                parameter.Value = equipo_vehiculo_id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()

            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw New System.Exception(ex.Message)
            End Try
            ' True is returned even when no row had that key. Only an exception signals failure.
            Return True
        End Using
    End Function

End Class
