''' <summary>
''' Maps rows of the punto_interes table to objects and writes them back through MySQL commands. The
''' shared FillList methods build a SELECT from CAMPOS, fill a DataTable and pass it to CargarLista,
''' which turns each row into an object through CargarFila. FillBypunto_interes uses CargarFila to
''' load the current instance instead. Insert, Update, InsertUpdate and Delete join the caller's
''' transaction when one is passed, and otherwise start, commit or roll back their own. Empty
''' strings and the 1900-01-01 date stand for NULL in both directions. Zona and
''' PuntoInteresCategoria are resolved lazily from the lists cached in ClsEnumerados.Instancia.
''' </summary>
Public Class punto_interes
    Private _id As Int32
    Private _nombre As String
    Private _radio As Int32
    ''' <summary>
    ''' Nothing until it is set or loaded. CargarFila leaves it Nothing when either coordinate
    ''' column is NULL. Every write method reads its lat2string and lng2string, so it must be set
    ''' before Insert, Update or InsertUpdate.
    ''' </summary>
    Private _punto As punto
    Private _direccion As String
    Private _telefono As String
    Private _mail As String
    Private _observaciones As String
    Private _zona_id As Int32
    ''' <summary>
    ''' 1900-01-01 00:00:00 marks a row with no deletion date. The constructor and CargarFila set it
    ''' in place of NULL, and the write methods turn it back into NULL.
    ''' </summary>
    Private _deleted_at As DateTime
    Private _punto_interes_categoria_id As Int32
    Private _codigo As String
    ''' <summary>
    ''' Copied by Clone, but not read or written by any query in this class.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' The Zona and category caches are filled from zona_id and punto_interes_categoria_id on first
    ''' read and then kept, so changing those ids afterwards does not refresh them.
    ''' </summary>
    Private _Zona As zona
    Private _punto_interes_categoria As punto_interes_categoria
    Private _lstHojaRutaPuntoInteres As List(Of hoja_ruta_punto_interes)
    ''' <summary>
    ''' Returns the non-deleted points of interest whose circle contains the last stored position of
    ''' the vehicle equipment named by P.equipo_vehiculo_id. Only that field of P is read, and the
    ''' position comes from ultimo_punto, not from P. Candidates are limited to zonas whose
    ''' entidad_id equals the vehicle's cliente_id.
    ''' </summary>
    Public Shared Function FillListByPuntoYRadio(ByVal P As historial, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As System.Collections.Generic.List(Of punto_interes)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of punto_interes)
            With Comando
                ' The distance is the spherical law of cosines on a sphere of radius 6371000, with
                ' X as latitude and Y as longitude, compared directly with p.radio. Example:
                ' positions 0.001 degrees of latitude apart on one meridian give 6371000 × 0.001 ×
                ' π/180 ≈ 111, so a radio of 120 includes the point and a radio of 100 does not.
                .CommandText = "SELECT " & CAMPOS & " FROM ultimo_punto u
 JOIN equipo_vehiculo ev ON ev.id=u.equipo_vehiculo_id
 JOIN vehiculo v ON v.id=ev.vehiculo_id
 JOIN zona z ON z.entidad_id=v.cliente_id
 JOIN punto_interes p ON p.zona_id=z.id
 WHERE ISNULL(p.deleted_at) AND u.equipo_vehiculo_id=?equipo_vehiculo_id AND (6371000 * acos((cos(radians(X(p.punto)))*cos(radians(X(u.punto)))*cos(radians(Y(u.punto))-radians(Y(p.punto)))+sin(radians(X(p.punto)))*sin(radians(X(u.punto)))))) <= p.radio
"
                .Parameters.AddWithValue("?equipo_vehiculo_id", P.equipo_vehiculo_id)
                .Connection = _Conexion
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Returns the non-deleted points of interest in every zona whose entidad_id is entidadID. An
    ''' entity with no zonas or no points gives an empty list.
    ''' </summary>
    Public Shared Function FillListByEntidad(ByVal entidadID As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As System.Collections.Generic.List(Of punto_interes)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of punto_interes)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM punto_interes p
 JOIN zona z ON z.id=p.zona_id
 WHERE ISNULL(p.deleted_at) AND z.entidad_id=?entidad_id
"
                .Parameters.AddWithValue("?entidad_id", entidadID)
                .Connection = _Conexion
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

#Region "Propiedades"
    Public Property id() As Int32
        Get
            Return _id
        End Get
        Set(ByVal Value As Int32)
            _id = Value
        End Set
    End Property
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property
    Public Property radio() As Int32
        Get
            Return _radio
        End Get
        Set(ByVal Value As Int32)
            _radio = Value
        End Set
    End Property
    Public Property direccion() As String
        Get
            Return _direccion
        End Get
        Set(ByVal Value As String)
            _direccion = Value
        End Set
    End Property
    Public Property telefono() As String
        Get
            Return _telefono
        End Get
        Set(ByVal Value As String)
            _telefono = Value
        End Set
    End Property
    Public Property mail() As String
        Get
            Return _mail
        End Get
        Set(ByVal Value As String)
            _mail = Value
        End Set
    End Property
    Public Property observaciones() As String
        Get
            Return _observaciones
        End Get
        Set(ByVal Value As String)
            _observaciones = Value
        End Set
    End Property
    Public Property zona_id() As Int32
        Get
            Return _zona_id
        End Get
        Set(ByVal Value As Int32)
            _zona_id = Value
        End Set
    End Property
    Public Property deleted_at() As DateTime
        Get
            Return _deleted_at
        End Get
        Set(ByVal Value As DateTime)
            _deleted_at = Value
        End Set
    End Property
    Public Property codigo() As String
        Get
            Return _codigo
        End Get
        Set(ByVal Value As String)
            _codigo = Value
        End Set
    End Property
    Public Property punto_interes_categoria_id() As Int32
        Get
            Return _punto_interes_categoria_id
        End Get
        Set(ByVal Value As Int32)
            _punto_interes_categoria_id = Value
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

    Public Property punto() As punto
        Get
            Return _punto
        End Get
        Set(ByVal Value As punto)
            _punto = Value
        End Set
    End Property
    ''' <summary>
    ''' On first read it creates an empty zona and, when zona_id is positive, replaces it with the
    ''' matching entry in ClsEnumerados.Instancia.lstzona. With zona_id 0 or no match, the empty
    ''' zona is kept. The getter therefore never returns Nothing: assigning Nothing only makes the
    ''' next read resolve it again.
    ''' </summary>
    Public Property Zona() As zona
        Get
            If _Zona Is Nothing Then
                _Zona = New zona
                If _zona_id > 0 Then
                    Dim blnExiste = From z In ClsEnumerados.Instancia.lstzona Where z.id = zona_id
                    If blnExiste.Count > 0 Then _Zona = blnExiste.First
                End If
            End If
            Return _Zona
        End Get
        Set(ByVal Value As zona)
            _Zona = Value
        End Set
    End Property
    ''' <summary>
    ''' Resolved the same way as Zona, but from ClsEnumerados.Instancia.lstPuntoInteresCat.
    ''' Assigning Nothing makes the next read look the category up again.
    ''' </summary>
    Public Property PuntoInteresCategoria() As punto_interes_categoria
        Get
            If _punto_interes_categoria Is Nothing Then
                _punto_interes_categoria = New punto_interes_categoria
                If punto_interes_categoria_id > 0 Then
                    ' A category missing from the cached list leaves the empty object, as Zona does.
                    _punto_interes_categoria = If((From pic In ClsEnumerados.Instancia.lstPuntoInteresCat Where pic.id = punto_interes_categoria_id).FirstOrDefault, _punto_interes_categoria)
                End If
            End If
            Return _punto_interes_categoria
        End Get
        Set(ByVal Value As punto_interes_categoria)
            _punto_interes_categoria = Value
        End Set
    End Property
    ''' <summary>
    ''' Created empty on first read, so callers can add to it without a null check. No method here
    ''' loads or saves its entries.
    ''' </summary>
    Public Property lstHojaRutaPuntoInteres() As List(Of hoja_ruta_punto_interes)
        Get
            If _lstHojaRutaPuntoInteres Is Nothing Then _lstHojaRutaPuntoInteres = New List(Of hoja_ruta_punto_interes)
            Return _lstHojaRutaPuntoInteres
        End Get
        Set(ByVal Value As List(Of hoja_ruta_punto_interes))
            _lstHojaRutaPuntoInteres = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Column list shared by every SELECT here, and it assumes the table is aliased p. The aliases
    ''' latitud and longitud are the names CargarFila reads, so a column added here must also be
    ''' read there.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "p.id,p.nombre,p.radio,X(p.punto) as latitud,Y(p.punto) as longitud,p.direccion,p.telefono,p.mail,p.observaciones,p.zona_id,p.deleted_at,p.codigo,p.punto_interes_categoria_id"
        End Get
    End Property

    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns, so a new object and a loaded
    ''' row full of NULLs look alike. punto stays Nothing, and EstadoFila keeps the Char default.
    ''' </summary>
    Public Sub New()
        id = 0
        nombre = ""
        radio = 0
        direccion = ""
        telefono = ""
        mail = ""
        observaciones = ""
        zona_id = 0
        deleted_at = "1900-01-01 00:00:00"
        punto_interes_categoria_id = 0
        codigo = ""
    End Sub
    ''' <summary>
    ''' Copies the column-backed fields and EstadoFila into a new object. The cached Zona, category
    ''' and lstHojaRutaPuntoInteres are not copied, so the clone resolves Zona and category again
    ''' from its ids and starts with an empty route list.
    ''' </summary>
    Public Function Clone() As punto_interes
        Dim O As New punto_interes
        With O
            .id = id
            .nombre = nombre
            .radio = radio
            .punto = punto
            .direccion = direccion
            .telefono = telefono
            .mail = mail
            .observaciones = observaciones
            .zona_id = zona_id
            .deleted_at = deleted_at
            .punto_interes_categoria_id = punto_interes_categoria_id
            .codigo = codigo
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Returns every row of punto_interes, including those with a deletion date, unlike
    ''' FillListByEntidad and FillListByPuntoYRadio.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As System.Collections.Generic.List(Of punto_interes)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of punto_interes)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM punto_interes p"
                .Connection = _Conexion
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
        ''' <summary>
        ''' Returns all rows with the given zona_id, with no filter on deleted_at.
        ''' </summary>
        Public Shared Function FillListByZona(ByVal zona_id as Int32,ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection) As System.Collections.Generic.List(Of punto_interes)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            Dim Lista As New List(Of punto_interes)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM punto_interes p
"
.CommandText &= "WHERE zona_id = ?zona_id"
.Parameters.AddWithValue("?zona_id",zona_id)
                .Connection = _Conexion
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function

    ''' <summary>
    ''' Appends one new object per row to Lista without clearing it first. An empty table leaves
    ''' Lista as it was.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As System.Collections.Generic.List(Of punto_interes))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New punto_interes
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads the columns named in CAMPOS, so Fila must come from a query built on it. Each NULL
    ''' becomes the constructor's default: 0, an empty string or the 1900-01-01 marker.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As punto_interes)
        If Fila("id") IsNot DBNull.Value Then O.id = Fila("id") Else O.id = 0
        If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila("nombre") Else O.nombre = ""
        If Fila("radio") IsNot DBNull.Value Then O.radio = Fila("radio") Else O.radio = 0
        ' A point is built only when both latitud and longitud are non-NULL. If either is NULL,
        ' punto becomes Nothing, and the write methods need it set again before saving.
        If Fila("latitud") IsNot DBNull.Value And Fila("longitud") IsNot DBNull.Value Then O.punto = New modEntitiesAlrero.punto(Fila("latitud"), Fila("longitud")) Else O.punto = Nothing
        If Fila("direccion") IsNot DBNull.Value Then O.direccion = Fila("direccion") Else O.direccion = ""
        If Fila("telefono") IsNot DBNull.Value Then O.telefono = Fila("telefono") Else O.telefono = ""
        If Fila("mail") IsNot DBNull.Value Then O.mail = Fila("mail") Else O.mail = ""
        If Fila("observaciones") IsNot DBNull.Value Then O.observaciones = Fila("observaciones") Else O.observaciones = ""
        If Fila("zona_id") IsNot DBNull.Value Then O.zona_id = Fila("zona_id") Else O.zona_id = 0
        If Fila("codigo") IsNot DBNull.Value Then O.codigo = Fila("codigo") Else O.codigo = ""
        If Fila("punto_interes_categoria_id") IsNot DBNull.Value Then O.punto_interes_categoria_id = Fila("punto_interes_categoria_id") Else O.punto_interes_categoria_id = 0
        ' NULL maps back to the marker, so an object that is read and written again keeps NULL in
        ' the column.
        If Fila("deleted_at") IsNot DBNull.Value Then O.deleted_at = DateTime.Parse(Fila("deleted_at").ToString) Else O.deleted_at = "1900-01-01 00:00:00"
    End Sub

    ''' <summary>
    ''' Loads the row with the given id into this instance through CargarFila. When no row matches,
    ''' every field keeps its current value.
    ''' </summary>
    Public Sub FillBypunto_interes(ByVal Id As Int32, ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection)
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM punto_interes p WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Adaptador As New MySql.Data.MySqlClient.MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = Dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Inserts this object as a new row, lets the database assign id, stores the new id in the id
    ''' property and also returns it. When _tran is passed, the command joins it and the caller
    ''' commits or rolls back. Otherwise the method opens the connection if it is closed, starts its
    ''' own transaction and commits it. Any failure is rethrown as a plain Exception that carries
    ''' only the original message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            ' Only a Closed connection is opened. The method never closes it, so the connection
            ' stays open for the caller.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                ' The point is written as WKT text with latitude first, matching CAMPOS, which
                ' reads X back as latitud and Y as longitud. A Nothing punto fails here, inside
                ' the Try, so a transaction the method started is rolled back.
                Comando.CommandText = "INSERT INTO punto_interes (nombre,radio,punto,direccion,telefono,mail,observaciones,zona_id,deleted_at,codigo,punto_interes_categoria_id) VALUES (?nombre,?radio,GeomFromText('Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'),?direccion,?telefono,?mail,?observaciones,?zona_id,?deleted_at,?codigo,?punto_interes_categoria_id)"
                miParam = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                miParam.Value = nombre
                miParam = Comando.Parameters.Add("?radio", MySql.Data.MySqlClient.MySqlDbType.Int24, 6)
                miParam.Value = radio
                miParam = Comando.Parameters.Add("?direccion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                ' Empty optional strings are stored as NULL, which CargarFila turns back into
                ' empty strings. nombre is sent as given, empty or not.
                If direccion = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = direccion
                End If
                miParam = Comando.Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If telefono = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = telefono
                End If
                miParam = Comando.Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If mail = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = mail
                End If
                miParam = Comando.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                If observaciones = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = observaciones
                End If
                miParam = Comando.Parameters.Add("?zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = zona_id
                miParam = Comando.Parameters.Add("?deleted_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                ' The 1900-01-01 marker becomes NULL, so a point that was never deleted keeps a
                ' NULL deleted_at and stays visible to the queries that filter on
                ' ISNULL(p.deleted_at).
                If deleted_at = "1900-01-01 00:00:00" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = deleted_at
                End If
                miParam = Comando.Parameters.Add("?codigo", MySql.Data.MySqlClient.MySqlDbType.VarChar, 25)
                If codigo = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = codigo
                End If
                miParam = Comando.Parameters.Add("?punto_interes_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = punto_interes_categoria_id
                Comando.ExecuteNonQuery()
                ' Only a transaction this method started is committed. A passed one is left open
                ' for the caller.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The id from the executed INSERT is stored on this object, so later Update or Delete
            ' calls target the new row.
            id = Comando.LastInsertedId()
            Return Comando.LastInsertedId()
        End Using
    End Function

    ''' <summary>
    ''' Writes every column of this object over the row with the same id, under the same transaction
    ''' rules as Insert. Returns True whenever no exception occurs, including when no row has that
    ''' id, because the affected row count is not checked.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "UPDATE punto_interes SET nombre=?nombre,radio=?radio,punto=GeomFromText('Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'),direccion=?direccion,telefono=?telefono,mail=?mail,observaciones=?observaciones,zona_id=?zona_id,deleted_at=?deleted_at,codigo=?codigo,punto_interes_categoria_id=?punto_interes_categoria_id WHERE id=?id"
                miParam = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = id
                miParam = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                miParam.Value = nombre
                miParam = Comando.Parameters.Add("?radio", MySql.Data.MySqlClient.MySqlDbType.Int24, 6)
                miParam.Value = radio
                miParam = Comando.Parameters.Add("?direccion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                If direccion = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = direccion
                End If
                miParam = Comando.Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If telefono = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = telefono
                End If
                miParam = Comando.Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If mail = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = mail
                End If
                miParam = Comando.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                If observaciones = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = observaciones
                End If
                miParam = Comando.Parameters.Add("?zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = zona_id
                miParam = Comando.Parameters.Add("?deleted_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If deleted_at = "1900-01-01 00:00:00" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = deleted_at
                End If
                miParam = Comando.Parameters.Add("?codigo", MySql.Data.MySqlClient.MySqlDbType.VarChar, 25)
                If codigo = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = codigo
                End If
                miParam = Comando.Parameters.Add("?punto_interes_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = punto_interes_categoria_id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Inserts the row, or updates the existing one when the id or another unique key already
    ''' exists, under the same transaction rules as Insert. With id 0, the id parameter is NULL, so
    ''' the database assigns the id as in Insert. With a nonzero id, the row is created with that id
    ''' or overwritten.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Int32
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO punto_interes (id,nombre,radio,punto,direccion,telefono,mail,observaciones,zona_id,deleted_at,codigo,punto_interes_categoria_id) VALUES (?id,?nombre,?radio,GeomFromText('Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'),?direccion,?telefono,?mail,?observaciones,?zona_id,?deleted_at,?codigo,?punto_interes_categoria_id)
 ON DUPLICATE KEY UPDATE nombre=?nombre,radio=?radio,punto=GeomFromText('Point(" & Me.punto.lat2string & " " & Me.punto.lng2string & ")'),direccion=?direccion,telefono=?telefono,mail=?mail,observaciones=?observaciones,zona_id=?zona_id,deleted_at=?deleted_at,codigo=?codigo,punto_interes_categoria_id=?punto_interes_categoria_id"
                miParam = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                ' An id of 0 means the object has not been saved. Sending NULL instead of 0 keeps
                ' the id out of the statement's values, as Insert does.
                If id = 0 Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = id
                End If
                miParam = Comando.Parameters.Add("?nombre", MySql.Data.MySqlClient.MySqlDbType.VarChar, 80)
                miParam.Value = nombre
                miParam = Comando.Parameters.Add("?radio", MySql.Data.MySqlClient.MySqlDbType.Int24, 6)
                miParam.Value = radio
                miParam = Comando.Parameters.Add("?direccion", MySql.Data.MySqlClient.MySqlDbType.VarChar, 120)
                If direccion = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = direccion
                End If
                miParam = Comando.Parameters.Add("?telefono", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If telefono = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = telefono
                End If
                miParam = Comando.Parameters.Add("?mail", MySql.Data.MySqlClient.MySqlDbType.VarChar, 60)
                If mail = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = mail
                End If
                miParam = Comando.Parameters.Add("?observaciones", MySql.Data.MySqlClient.MySqlDbType.VarChar, 200)
                If observaciones = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = observaciones
                End If
                miParam = Comando.Parameters.Add("?zona_id", MySql.Data.MySqlClient.MySqlDbType.UInt24, 5)
                miParam.Value = zona_id
                miParam = Comando.Parameters.Add("?deleted_at", MySql.Data.MySqlClient.MySqlDbType.DateTime, 0)
                If deleted_at = "1900-01-01 00:00:00" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = deleted_at
                End If
                miParam = Comando.Parameters.Add("?codigo", MySql.Data.MySqlClient.MySqlDbType.VarChar, 25)
                If codigo = "" Then
                    miParam.Value = DBNull.Value
                Else
                    miParam.Value = codigo
                End If
                miParam = Comando.Parameters.Add("?punto_interes_categoria_id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = punto_interes_categoria_id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is replaced only by a positive LastInsertedId, and the raw value is returned
            ' either way. Example: if the command reports 0, id keeps its previous value and the
            ' method returns 0.
            If Comando.LastInsertedId() > 0 Then id = Comando.LastInsertedId()
            Return Comando.LastInsertedId()
        End Using
    End Function

    ''' <summary>
    ''' Removes the row with this object's id outright instead of setting deleted_at, under the same
    ''' transaction rules as Insert. Returns True whenever no exception occurs, even if no row had
    ''' that id. The object in memory is left unchanged.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySql.Data.MySqlClient.MySqlConnection, Optional ByRef _tran As MySql.Data.MySqlClient.MySqlTransaction = Nothing) As Boolean
        Dim miParam As New MySql.Data.MySqlClient.MySqlParameter
        Dim Tran As MySql.Data.MySqlClient.MySqlTransaction
        Using Comando As New MySql.Data.MySqlClient.MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction
            Else
                Tran = _tran
            End If
            Comando.Transaction = Tran
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM punto_interes WHERE id=?id"
                miParam = Comando.Parameters.Add("?id", MySql.Data.MySqlClient.MySqlDbType.UInt32, 10)
                miParam.Value = id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

End Class
