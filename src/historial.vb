' Maps rows of the MySQL historial table, one recorded position of a device-vehicle, to objects
' and writes them back. The shared Fill functions select the CAMPOS column list, fill a DataTable
' through a data adapter and hand it to CargarLista, which calls CargarFila once per row to turn
' NULLs into defaults. The instance Fill subs load at most one row into the current object. Insert
' and Delete run inside either the caller's transaction or one they start themselves. Coordinates
' are read as X and Y of the punto column and written with GeomFromText, and inZona asks the
' server whether this object's point lies inside a polygon.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class historial
    ''' <summary>
    ''' devuelve el valor de un bit, en hexa nos manda 4 ==> i=1 devuelve 0 , i2=devuelve 1
    ''' </summary>
    ''' <param name="Hex">cadena en hexa</param>
    ''' <param name="i">bit del cual queremos conocer el estado</param>
    ''' <value>1 o 0</value>
    Public ReadOnly Property gpio(Hex As String, i As Integer) As Integer
        Get
            ' Convert.ToString(n, 2) drops leading zeros ("4" gives "100"), so PadLeft restores
            ' four digits per character and keeps each bit at a fixed position.
            Dim bin As String = String.Concat(Hex.Select(Function(c) Convert.ToString(Convert.ToInt32(c, 16), 2).PadLeft(4, "0"c)))
            If bin.Length >= i Then
                Dim arr = bin.ToCharArray()
                Return CInt(arr(i - 1).ToString())
            Else
                Return 0
            End If

        End Get
    End Property
    ''' <summary>
    ''' Reads straight from punto, so it needs punto to be set. CargarFila leaves punto as Nothing
    ''' when either coordinate is NULL.
    ''' </summary>
    Public ReadOnly Property vLatitud As Double
        Get
            Return punto.latitud
        End Get
    End Property
    Public ReadOnly Property vLongitud As Double
        Get
            Return punto.longitud
        End Get
    End Property
    ''' <summary>
    ''' Projects each zone limit to its point and delegates to the list overload, so the order of
    ''' lstLimite becomes the vertex order of the polygon.
    ''' </summary>
    Public ReadOnly Property inZona(Zona As zona, _conn As MySqlConnection) As Boolean
        Get
            Return inZona(Zona.lstLimite.Select(Function(l) l.punto).ToList, _conn)
        End Get
    End Property
    Public ReadOnly Property inZona(lstPunto As List(Of punto), _conn As MySqlConnection) As Boolean
        Get
            ' Two points or fewer cannot form a polygon, so the answer is False without querying.
            If lstPunto.Count > 2 Then
                ' Builds a WKT ring of "lat lng" pairs and repeats the first vertex at the end,
                ' because a WKT polygon ring must close on its starting point. For example, points
                ' A, B and C give "A,B,C,A". Latitude goes in the X slot, which matches CAMPOS
                ' reading X back as latitud.
                Dim coord As String = ""
                For Each p As punto In lstPunto
                    coord &= p.lat2string & " " & p.lng2string & ","
                Next
                coord &= lstPunto.First.lat2string & " " & lstPunto.First.lng2string

                Using cmd As New MySqlCommand()
                    With cmd

                        ' This object's own point is tested in the same lat-then-lng order, so it
                        ' and the polygon share one axis convention.
                        .CommandText = "SELECT CONTAINS(GeomFromText('Polygon((" & coord & "))'), GeomFromText('Point (" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'))"
                        .Connection = _conn
                        ' ExecuteScalar does not open the connection, so _conn must already be
                        ' open. The server answers 1 when the polygon contains the point.
                        If .ExecuteScalar = 1 Then
                            Return True
                        Else
                            Return False
                        End If
                    End With

                End Using

            Else
                Return False
            End If

        End Get

    End Property

    ''' <summary>
    ''' Returns every row of one device-vehicle whose distancia equals Distancia exactly and whose
    ''' fechahora is at or after FechaHora, oldest first. When nothing matches, the result is an
    ''' empty list.
    ''' </summary>
    Public Shared Function FillByEquipoDistanciaHora(EquipoVehiculoID As Integer, Distancia As Integer, FechaHora As DateTime, conn As MySqlConnection) As List(Of historial)
        Using cmd As New MySqlCommand()
            Dim retorno As New List(Of historial)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
 WHERE h.equipo_vehiculo_id=?equipo_vehiculo_id AND h.distancia=?distancia AND h.fechahora>=?fechahora ORDER BY h.fechahora"
                .Parameters.AddWithValue("?equipo_vehiculo_id", EquipoVehiculoID)
                .Parameters.AddWithValue("?distancia", Distancia)
                .Parameters.AddWithValue("?fechahora", FechaHora)
                .Connection = conn
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                CargarLista(Dt, retorno)
            End With
            Return retorno
        End Using

    End Function
    ''' <summary>
    ''' Trae los puntos de una distancia para un equipo_vehiculo
    ''' </summary>
    Public Shared Function FillByEquipoDistancia(EquipoVehiculoID As Integer, Distancia As Integer, conn As MySqlConnection) As List(Of historial)
        ' This query has no ORDER BY, unlike the other list queries, so rows come back in whatever
        ' order the server returns them.
        Using cmd As New MySqlCommand()
            Dim retorno As New List(Of historial)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
 WHERE h.equipo_vehiculo_id=?equipo_vehiculo_id AND distancia=?distancia"
                .Parameters.AddWithValue("?equipo_vehiculo_id", EquipoVehiculoID)
                .Parameters.AddWithValue("?distancia", Distancia)
                .Connection = conn
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                CargarLista(Dt, retorno)
            End With
            Return retorno
        End Using

    End Function

    ''' <summary>
    ''' BETWEEN includes both ends, so ID1=10 and ID2=12 can return ids 10, 11 and 12. If ID1 is
    ''' greater than ID2, nothing matches. Results are sorted by fechahora, not by id.
    ''' </summary>
    Public Shared Function FillByEquipoBetweenIDs(EquipoVehiculoID As Integer, ID1 As Integer, ID2 As Integer, conn As MySqlConnection) As List(Of historial)
        Using cmd As New MySqlCommand()
            Dim retorno As New List(Of historial)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
 WHERE h.equipo_vehiculo_id=?equipo_vehiculo_id AND id BETWEEN ?id1 AND ?id2 
 ORDER BY h.fechahora"
                .Parameters.AddWithValue("?equipo_vehiculo_id", EquipoVehiculoID)
                .Parameters.AddWithValue("?id1", ID1)
                .Parameters.AddWithValue("?id2", ID2)
                .Connection = conn
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                CargarLista(Dt, retorno)
            End With
            Return retorno
        End Using

    End Function
    ''' <summary>
    ''' trae de la hora anterior, el último punto en el cual la velocidad fue menor que la indicada
    ''' </summary>
    Public Sub FillBySuperoVelocidad(EquipoVehiculoID As Integer, FechaHora As DateTime, Velocidad As Decimal, conn As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                ' The window runs from one hour before FechaHora up to FechaHora, both ends
                ' included. For 10:30 that is 09:30 to 10:30. The DESC sort with LIMIT 1 keeps the
                ' latest row at or under Velocidad.
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
 WHERE h.equipo_vehiculo_id=?equipo_vehiculo_id AND h.fechahora BETWEEN ?desde AND ?hasta AND h.velocidad<=?velocidad
 ORDER BY h.fechahora DESC LIMIT 1"
                .Parameters.AddWithValue("?equipo_vehiculo_id", EquipoVehiculoID)
                .Parameters.AddWithValue("?desde", FechaHora.AddHours(-1))
                .Parameters.AddWithValue("?hasta", FechaHora)
                .Parameters.AddWithValue("?velocidad", Velocidad)
                .Connection = conn
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    ' Overwrites the mapped fields of Me. When no row matches, Me keeps its
                    ' previous values, so a new object keeps id 0.
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' trae el punto anterior al indicado en el historial
    ''' </summary>
    Public Sub FillByPtoAnterior(hst As historial, conn As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                ' Takes lower ids of the same device-vehicle and then keeps the one with the
                ' latest fechahora. The result is not necessarily the row whose id is one less.
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
 WHERE h.id < ?id and h.equipo_vehiculo_id=?equipo_vehiculo_id ORDER BY fechahora DESC LIMIT 1
"
                .Parameters.AddWithValue("?equipo_vehiculo_id", hst.equipo_vehiculo_id)
                .Parameters.AddWithValue("?id", hst.id)
                .Connection = conn

                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Copies the position data from an ultimo_punto. id and senal are not touched, so a new object
    ''' still has id 0 until Insert assigns one.
    ''' </summary>
    Public Sub setDatosPunto(UltPunto As ultimo_punto)
        Me.gpio = UltPunto.gpio
        Me.caracteristica_id = UltPunto.caracteristica_id
        Me.curso = UltPunto.curso
        Me.gpio = UltPunto.gpio
        Me.distancia = UltPunto.distancia
        Me.equipo_vehiculo_id = UltPunto.equipo_vehiculo_id
        Me.fechahora = UltPunto.fechahora
        Me.ignicion = UltPunto.ignicion
        Me.punto = UltPunto.punto
        Me.ubicacion = UltPunto.ubicacion
        Me.velocidad = UltPunto.velocidad
    End Sub
#Region "Properties"

    '/// <summary>
    '/// llave primaria
    '/// </summary>
    Private _id As Integer

    ''' <summary>
    ''' Holds 0 until CargarFila loads a row or Insert stores the new auto-increment id. Delete
    ''' matches on this value.
    ''' </summary>
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property

    Private _fechahora As DateTime

    ''' <summary>
    ''' The constructor and CargarFila use 1900-01-01 00:00:00 to mean no time. Insert sends NULL
    ''' for that exact value.
    ''' </summary>
    Public Property fechahora() As DateTime
        Get
            Return _fechahora
        End Get
        Set(ByVal Value As DateTime)
            _fechahora = Value
        End Set
    End Property

    Private _equipo_vehiculo_id As Integer

    ''' <summary>
    ''' A value of 0 means no device-vehicle. Insert writes NULL for it, and the Equipo_vehiculo
    ''' lookup is skipped.
    ''' </summary>
    Public Property equipo_vehiculo_id() As Integer
        Get
            Return _equipo_vehiculo_id
        End Get
        Set(ByVal Value As Integer)
            _equipo_vehiculo_id = Value
        End Set
    End Property
    Private _punto As punto
    ''' <summary>
    ''' Can be Nothing after a load or after construction. Insert, inZona, vLatitud and vLongitud
    ''' all read its coordinates.
    ''' </summary>
    Public Property punto() As punto
        Get
            Return _punto
        End Get
        Set(ByVal Value As punto)
            _punto = Value
        End Set
    End Property


    Private _velocidad As Decimal

    Public Property velocidad() As Decimal
        Get
            Return _velocidad
        End Get
        Set(ByVal Value As Decimal)
            _velocidad = Value
        End Set
    End Property

    Private _curso As Decimal

    Public Property curso() As Decimal
        Get
            Return _curso
        End Get
        Set(ByVal Value As Decimal)
            _curso = Value
        End Set
    End Property

    Private _gpio As String

    ''' <summary>
    ''' Holds a string of hex digits that can be decoded bit by bit with the gpio(Hex, i) overload.
    ''' Insert sends an empty string as NULL.
    ''' </summary>
    Public Property gpio() As String
        Get
            Return _gpio
        End Get
        Set(ByVal Value As String)
            _gpio = Value
        End Set
    End Property

    Private _senal As String

    Public Property senal() As String
        Get
            Return _senal
        End Get
        Set(ByVal Value As String)
            _senal = Value
        End Set
    End Property

    Private _distancia As String

    ''' <summary>
    ''' Stored as text. The getter returns "0" whenever the stored value is not numeric, which
    ''' includes the empty string set by the constructor, while the setter keeps the raw value.
    ''' Insert and Clone read through the getter, so an empty distancia is written as "0".
    ''' </summary>
    Public Property distancia() As String
        Get
            If IsNumeric(_distancia) Then
                Return _distancia
            Else
                Return 0

            End If
        End Get
        Set(ByVal Value As String)

            _distancia = Value
        End Set
    End Property

    Private _ubicacion As String

    Public Property ubicacion() As String
        Get
            Return _ubicacion
        End Get
        Set(ByVal Value As String)
            _ubicacion = Value
        End Set
    End Property

    Private _ignicion As Integer

    ''' <summary>
    ''' Insert sends this as an unsigned 16-bit value into the ignicion column.
    ''' </summary>
    Public Property ignicion() As Integer
        Get
            Return _ignicion
        End Get
        Set(ByVal Value As Integer)
            _ignicion = Value
        End Set
    End Property

    Private _caracteristica_id As Integer

    Public Property caracteristica_id() As Integer
        Get
            Return _caracteristica_id
        End Get
        Set(ByVal Value As Integer)
            _caracteristica_id = Value
        End Set
    End Property
    Private _EstadoFila As Char

    ''' <summary>
    ''' No database method reads or writes this property. Only Clone copies it.
    ''' </summary>
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set
    End Property

    Private _Equipo_vehiculo As equipo_vehiculo

    Public Property Equipo_vehiculo As equipo_vehiculo
        Get
            ' Loaded lazily. The first read creates an empty equipo_vehiculo and, when
            ' equipo_vehiculo_id is above 0, replaces it with the first match in
            ' ClsEnumerados.Instancia.lstEquipoVehiculo. The getter never returns Nothing. Once
            ' built, the value is cached and is not refreshed when equipo_vehiculo_id changes
            ' later or when CargarFila reloads the object.
            If _Equipo_vehiculo Is Nothing Then
                _Equipo_vehiculo = New equipo_vehiculo

                If _equipo_vehiculo_id > 0 Then
                    Dim ev = From e In ClsEnumerados.Instancia.lstEquipoVehiculo Where e.id = equipo_vehiculo_id
                    If ev.Count > 0 Then
                        _Equipo_vehiculo = ev.First
                    End If

                End If


            End If

            Return _Equipo_vehiculo
        End Get
        Set(ByVal value As equipo_vehiculo)
            _Equipo_vehiculo = value
        End Set
    End Property

#End Region

#Region "Metodos Generador"

    Public Shared ReadOnly Property CAMPOS() As String
        Get
            ' Every alias here is a column name that CargarFila reads. Any SELECT fed to
            ' CargarFila must use this list, or Fila.Item throws for the missing column.
            Return "h.id,h.fechahora,h.equipo_vehiculo_id,X(h.punto) as latitud,Y(h.punto) as longitud,h.velocidad,h.curso,h.gpio,h.senal,h.distancia,h.ubicacion,h.ignicion,h.caracteristica_id"
        End Get
    End Property

    ''' <summary>
    ''' constructor de la clase
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' These defaults match what CargarFila assigns for NULL columns. punto is left as Nothing.
        id = 0
        fechahora = CType("1900-01-01 00:00:00", DateTime)
        equipo_vehiculo_id = 0
        velocidad = 0
        curso = 0
        gpio = ""
        senal = ""
        distancia = ""
        ubicacion = ""
        ignicion = 0
        caracteristica_id = 0
    End Sub

    Public Function Clone() As historial
        ' Copies every stored field, including EstadoFila. The cached Equipo_vehiculo is not
        ' copied, so the clone rebuilds it on demand from equipo_vehiculo_id.
        Dim mEnt As New historial
        With mEnt
            .id = id
            .fechahora = fechahora
            .equipo_vehiculo_id = equipo_vehiculo_id
            .punto = punto
            .velocidad = velocidad
            .curso = curso
            .gpio = gpio
            .senal = senal
            .distancia = distancia
            .ubicacion = ubicacion
            .ignicion = ignicion
            .caracteristica_id = caracteristica_id
            .EstadoFila = EstadoFila
        End With
        Return mEnt
    End Function

    ''' <summary>
    ''' Loads the whole table with no filter. The connection is only assigned, and the data adapter
    ''' opens it if it is closed and closes it again afterward.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of historial)
        Using cmd As New MySqlCommand()
            Dim lista As New List(Of historial)
            With cmd
                'se arma el select
                .CommandText = "SELECT " & CAMPOS & " FROM historial h"

                'se agrega la conexion
                .Connection = _Conexion

                ' se crea el adaptador, y se rellena la tabla
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)

                'se pasan a la lista los datos
                CargarLista(Dt, lista)

            End With
            Return lista
        End Using
    End Function


    Public Shared Function FillListByEquipo_vehiculo(ByVal equipo_vehiculo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of historial)
        Using cmd As New MySqlCommand()
            Dim lista As New List(Of historial)
            With cmd
                'se arma el select
                .CommandText = "SELECT " & CAMPOS & " FROM historial h
"
                ' The literal before this line ends with a line break, which keeps the table alias
                ' h apart from WHERE.
                .CommandText &= "WHERE equipo_vehiculo_id = ?equipo_vehiculo_id"
                .Parameters.AddWithValue("?equipo_vehiculo_id", equipo_vehiculo_id)


                'se agrega la conexion
                .Connection = _Conexion

                ' se crea el adaptador, y se rellena la tabla
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)

                'se pasan a la lista los datos
                CargarLista(Dt, lista)

            End With
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row, in DataTable order, without clearing Lista, so any items
    ''' already in it stay.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of historial))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim mEnt As New historial
                CargarFila(Fila, mEnt)
                Lista.Add(mEnt)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each column into O, substituting 0, "" or the 1900-01-01 sentinel for NULL. punto is
    ''' built only when both latitud and longitud are non-NULL and is set to Nothing otherwise.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As historial)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = CType(Fila.Item("id"), Integer)
        Else
            O.id = 0
        End If

        If Fila.Item("fechahora") IsNot DBNull.Value Then
            O.fechahora = DateTime.Parse(Fila.Item("fechahora").ToString)
        Else
            O.fechahora = CType("1900-01-01 00:00:00", DateTime)
        End If

        If Fila.Item("equipo_vehiculo_id") IsNot DBNull.Value Then
            O.equipo_vehiculo_id = CType(Fila.Item("equipo_vehiculo_id"), Integer)
        Else
            O.equipo_vehiculo_id = 0
        End If

        If Not Fila.Item("latitud") Is DBNull.Value And Not Fila.Item("longitud") Is DBNull.Value Then
            O.punto = New punto(CType(Fila.Item("latitud"), Double), CType(Fila.Item("longitud"), Double))
        Else
            O.punto = Nothing
        End If

        If Fila.Item("velocidad") IsNot DBNull.Value Then
            O.velocidad = CType(Fila.Item("velocidad"), Decimal)
        Else
            O.velocidad = 0
        End If

        If Fila.Item("curso") IsNot DBNull.Value Then
            O.curso = CType(Fila.Item("curso"), Decimal)
        Else
            O.curso = 0
        End If

        If Fila.Item("gpio") IsNot DBNull.Value Then
            O.gpio = CType(Fila.Item("gpio"), String)
        Else
            O.gpio = ""
        End If

        If Fila.Item("senal") IsNot DBNull.Value Then
            O.senal = CType(Fila.Item("senal"), String)
        Else
            O.senal = ""
        End If

        If Fila.Item("distancia") IsNot DBNull.Value Then
            O.distancia = CType(Fila.Item("distancia"), String)
        Else
            O.distancia = ""
        End If

        If Fila.Item("ubicacion") IsNot DBNull.Value Then
            O.ubicacion = CType(Fila.Item("ubicacion"), String)
        Else
            O.ubicacion = ""
        End If

        If Fila.Item("ignicion") IsNot DBNull.Value Then
            O.ignicion = CType(Fila.Item("ignicion"), Integer)
        Else
            O.ignicion = 0
        End If

        If Fila.Item("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = CType(Fila.Item("caracteristica_id"), Integer)
        Else
            O.caracteristica_id = 0
        End If

    End Sub

    ''' <summary>
    ''' Loads the row with the given id into Me. If no row matches, Me keeps its current values.
    ''' </summary>
    Public Sub FillByhistorial(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand()
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM historial h WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim sda As New MySqlDataAdapter(cmd)
                Dim Dt As New DataTable
                sda.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows.Item(0), Me)
                End If
            End With
        End Using
    End Sub

    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim param As MySqlParameter = New MySqlParameter()
        Using cmd As New MySqlCommand()
            ' A closed connection is opened here and is not closed afterward, so the caller owns
            ' its lifetime.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            ' A transaction is started only when the caller passes none. Commit and Rollback below
            ' run only for that self-started transaction and leave a caller's transaction to the
            ' caller.
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            'su asigna la transaccion
            cmd.Transaction = tran
            'se asigna la conexion
            cmd.Connection = _Conexion

            Try
                'Se arma el script de la Base de datos
                cmd.CommandText = "INSERT INTO historial (fechahora,equipo_vehiculo_id,punto,velocidad,curso,gpio,senal,distancia,ubicacion,ignicion,caracteristica_id) 
VALUES (?fechahora,?equipo_vehiculo_id,GeomFromText('Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'),?velocidad,?curso,?gpio,?senal,?distancia,?ubicacion,?ignicion,?caracteristica_id)"

                'Campos Parametrizados
                'fechahora datetime (19)
                param = cmd.Parameters.Add("?fechahora", MySqlDbType.Datetime, 0)
                ' The unset-time sentinel is stored as NULL, not as the year 1900.
                If fechahora = CType("1900-01-01 00:00:00", DateTime) Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.fechahora
                End If
                ''equipo_vehiculo_id int (11)
                param = cmd.Parameters.Add("?equipo_vehiculo_id", MySqlDbType.Int32, 11)
                If equipo_vehiculo_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.equipo_vehiculo_id
                End If

                'velocidad decimal (12)
                param = cmd.Parameters.Add("?velocidad", MySqlDbType.Decimal, 6)

                param.Value = Me.velocidad

                'curso decimal (12)
                param = cmd.Parameters.Add("?curso", MySqlDbType.Decimal, 5)

                param.Value = Me.curso

                'gpio varchar (4)
                param = cmd.Parameters.Add("?gpio", MySqlDbType.VarChar, 4)
                ' The empty strings set by the constructor and CargarFila are written as NULL for
                ' gpio, senal and ubicacion.
                If Me.gpio = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.gpio
                End If

                'senal varchar (1)
                param = cmd.Parameters.Add("?senal", MySqlDbType.VarChar, 1)
                If Me.senal = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.senal
                End If

                'distancia varchar (20)
                param = cmd.Parameters.Add("?distancia", MySqlDbType.String, 20)

                param.Value = Me.distancia


                'ubicacion varchar (150)
                param = cmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 150)
                If Me.ubicacion = "" Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.ubicacion
                End If

                'ignicion bit (1)
                param = cmd.Parameters.Add("?ignicion", MySqlDbType.UInt16, 1)

                param.Value = Me.ignicion


                'caracteristica_id int (3)
                param = cmd.Parameters.Add("?caracteristica_id", MySqlDbType.UInt16, 3)
                ' A caracteristica_id of 0 is written as NULL, the same way equipo_vehiculo_id is.
                If Me.caracteristica_id = 0 Then
                    param.Value = DBNull.Value
                Else
                    param.Value = Me.caracteristica_id
                End If

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                ' Callers receive a plain Exception carrying only the original message.
                Throw (New Exception(ex.Message))
            End Try
            ' Stores the auto-increment id produced by this command in id and also returns it, so
            ' the object can be used with Delete without reloading.
            Me.id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes the row whose key equals Me.id, using the same rules for the connection and the
    ''' transaction as Insert.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim param As MySqlParameter = New MySqlParameter()
        Using cmd As New MySqlCommand()
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            Dim tran As MySqlTransaction
            If _tran Is Nothing Then
                tran = _Conexion.BeginTransaction
            Else
                tran = _tran
            End If
            'su asigna la transaccion
            cmd.Transaction = tran
            'se asigna la conexion
            cmd.Connection = _Conexion

            Try
                'Se arma el script de la Base de datos
                cmd.CommandText = "DELETE FROM historial WHERE id=?id"


                'Campos Parametrizados
                'id varchar (20)
                param = cmd.Parameters.Add("?id", MySqlDbType.String, 20)

                param.Value = Me.id

                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tran.Rollback()
                Throw (New Exception(ex.Message))
            End Try

            ' Returns True whenever no exception is raised, even if no row matched Me.id, because
            ' the row count from ExecuteNonQuery is not checked.
            Return True
        End Using
    End Function
#End Region

End Class
