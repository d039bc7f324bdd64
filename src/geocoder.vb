' Maps rows of the geocoder table, keyed by a spatial point plus a place text, to geocoder objects
' and back. Reads go through CAMPOS, which names the selected columns latitud, longitud and
' ubicacion, and through CargarFila, which copies one such row into an object. FillList does this
' for every row, the FillByLatLng overloads for the nearest point within 10 m of given
' coordinates, and FillBygeocoder for the row at the object's own point. Insert and Update write
' the point and place back, either in the caller's transaction or in one of their own. Throughout,
' the point's X holds latitude and its Y holds longitude, and the last classes are plain data
' holders.
Imports MySql.Data.MySqlClient

Public Class geocoder
    Public Property googleresponse As GoogleGeoCodeResponse
    ''' <summary>
    ''' Picks the nearest stored point with the spherical law of cosines on a 6371 km Earth radius,
    ''' so distance is in kilometres and 10/1000 keeps only rows under 10 m away. ORDER BY with
    ''' LIMIT 1 then keeps the closest. For example, a row 0.00009° of latitude north of the query
    ''' is about 10 m off (1.57e-6 rad × 6371 km), right at the limit. When no row is in range, the
    ''' object is left as it was.
    ''' </summary>
    Public Sub FillByLatLng(ByVal lat As Double, ByVal lng As Double, ByRef _Conexion As MySqlConnection)
        Using _Sql As New MySqlCommand
            With _Sql
                ' MySQL lets HAVING filter on the computed alias without GROUP BY. Since there is
                ' no WHERE, the ACOS is computed for every row in the table.
                .CommandText = "SELECT " & CAMPOS & ", " & vbCrLf & _
                            "(6371 * ACOS( " & vbCrLf & _
                            "SIN(RADIANS(X(punto))) * SIN(RADIANS(?lat)) " & vbCrLf & _
                            "+ COS(RADIANS(Y(punto) - ?lng)) * COS(RADIANS(X(punto))) " & vbCrLf & _
                            "* COS(RADIANS(?lat))" & vbCrLf & _
                            ")" & vbCrLf & _
                            ") AS distance" & vbCrLf & _
                            "FROM geocoder.geocoder g" & vbCrLf & _
                            "HAVING distance < 10/1000 " & vbCrLf & _
                            "ORDER BY distance ASC" & vbCrLf & _
                            "LIMIT 1" & vbCrLf
                .Connection = _Conexion
                .Parameters.AddWithValue("lat", lat)
                .Parameters.AddWithValue("lng", lng)
                Dim _Da As New MySqlDataAdapter(_Sql)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' A latitude and longitude box around a centre point, used to narrow the search before the
    ''' exact distance is computed.
    ''' </summary>
    Private Class Limites
        Public Property min_lat As Double
        Public Property max_lat As Double
        Public Property min_lng As Double
        Public Property max_lng As Double
        ''' <summary>
        ''' Finds the box by moving distance kilometres (0.1, i.e. 100 m, by default) from the
        ''' centre toward north, south, east and west with the great-circle destination formula.
        ''' Example at latitude 40°: dist = 0.1/6371 ≈ 1.57e-5 rad ≈ 0.0009°. The latitude range is
        ''' then about ±0.0009°, and the longitude range about ±0.0009°/cos 40° ≈ ±0.00117°.
        ''' </summary>
        Public Shared Function getLimites(ByVal Lat As Double, ByVal Lng As Double, Optional ByVal distance As Double = 0.1, Optional ByVal RadioTierra As Double = 6371) As Limites
            Dim response As New Limites

            Dim cLat As Double = punto.deg2rad(Lat)
            Dim _cLng As Double = punto.deg2rad(Lng)
            Dim dist As Double = distance / RadioTierra

            Dim CardinalCoord As New List(Of CardinalCoords)
            CardinalCoord.Add(New CardinalCoords("norte", 0))
            CardinalCoord.Add(New CardinalCoords("sur", 180))
            CardinalCoord.Add(New CardinalCoords("este", 90))
            CardinalCoord.Add(New CardinalCoords("oeste", 270))

            For Each d In CardinalCoord
                Dim _DegOrient As Double = punto.deg2rad(d.valor)

                ' This is the destination latitude for bearing θ: asin(sin φ·cos δ + cos φ·sin
                ' δ·cos θ). For east and west, cos θ is 0, so the latitude barely changes.
                Dim latitude As Double = Math.Asin(Math.Sin(cLat) * Math.Cos(dist) + Math.Cos(cLat) * Math.Sin(dist) * Math.Cos(_DegOrient))
                ' The destination longitude needs the new latitude from the line above, so these
                ' two steps must stay in this order. For north and south, sin θ is 0, and the
                ' longitude stays at the centre's.
                Dim longitude As Double = _cLng + Math.Atan2(Math.Sin(_DegOrient) * Math.Sin(dist) * Math.Cos(cLat), Math.Cos(dist) - Math.Sin(cLat) * Math.Sin(latitude))
                d.p = New punto(punto.rad2deg(latitude), punto.rad2deg(longitude))
            Next

            ' Find matches the exact names added above, so if an entry is renamed without changing
            ' these lookups, Find returns Nothing and reading .p fails.
            response.min_lat = CardinalCoord.Find(Function(x) x.cardinal = "sur").p.latitud
            response.max_lat = CardinalCoord.Find(Function(x) x.cardinal = "norte").p.latitud
            response.min_lng = CardinalCoord.Find(Function(x) x.cardinal = "oeste").p.longitud
            response.max_lng = CardinalCoord.Find(Function(x) x.cardinal = "este").p.longitud

            Return response

        End Function
        Private Function deg2rad(ByVal deg As Double) As Double
            Return deg * Math.PI / 180.0
        End Function
        Private Function rad2deg(ByVal rad As Double) As Double
            Return rad / Math.PI * 180.0
        End Function
    End Class
    ''' <summary>
    ''' One compass direction: its name, its bearing in degrees clockwise from north, and the point
    ''' reached along it, which stays Nothing until getLimites sets it.
    ''' </summary>
    Private Class CardinalCoords
        Public Property cardinal As String
        Public Property valor As Integer
        Public Property p As punto
        Public Sub New(ByVal c As String, ByVal v As Integer)
            cardinal = c : valor = v : p = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Runs the same nearest-point search as the other overload, with a WHERE prefilter on the box
    ''' from getLimites. The 100 m box is wider than the 10 m cut-off, so it only removes rows the
    ''' HAVING would remove anyway, and the ACOS is computed on fewer rows.
    ''' </summary>
    Public Sub FillByLatLng(ByVal lat As Double, ByVal lng As Double, ByVal useLimites As Boolean, ByRef _Conexion As MySqlConnection)
        Using _Sql As New MySqlCommand
            With _Sql
                .CommandText = "SELECT " & CAMPOS & ", " & vbCrLf & _
                            "(6371 * ACOS( " & vbCrLf & _
                            "SIN(RADIANS(X(punto))) * SIN(RADIANS(?lat)) " & vbCrLf & _
                            "+ COS(RADIANS(Y(punto) - ?lng)) * COS(RADIANS(X(punto))) " & vbCrLf & _
                            "* COS(RADIANS(?lat))" & vbCrLf & _
                            ")" & vbCrLf & _
                            ") AS distance" & vbCrLf & _
                            "FROM geocoder.geocoder g" & vbCrLf & _
                             " WHERE(X(punto) BETWEEN ?min_lat AND ?max_lat)" & vbCrLf & _
                             " AND (Y(punto) BETWEEN ?min_lng AND ?max_lng)" & vbCrLf & _
                            "HAVING distance < 10/1000 " & vbCrLf & _
                            "ORDER BY distance ASC" & vbCrLf & _
                            "LIMIT 1" & vbCrLf
                .Connection = _Conexion
                .Parameters.AddWithValue("lat", lat)
                .Parameters.AddWithValue("lng", lng)
                Dim _l As Limites = Limites.getLimites(lat, lng)
                .Parameters.AddWithValue("min_lat", _l.min_lat)
                .Parameters.AddWithValue("max_lat", _l.max_lat)
                .Parameters.AddWithValue("min_lng", _l.min_lng)
                .Parameters.AddWithValue("max_lng", _l.max_lng)
                Dim _Da As New MySqlDataAdapter(_Sql)
                Dim _Dt As New DataTable
                _Da.Fill(_Dt)
                If _Dt.Rows.Count > 0 Then
                    CargarFila(_Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub


	Public Property latitud As Double =0.0
	Public Property longitud As Double =0.0
	Public Property ubicacion As String =""
	''' <summary>
	''' Clone copies EstadoFila, but CargarFila does not load it and Insert and Update do not write
	''' it.
	''' </summary>
	Public Property EstadoFila As Char

	''' <summary>
	''' CargarFila reads the latitud and longitud aliases, so every query whose rows pass through
	''' CargarFila must select this list.
	''' </summary>
	Public Shared ReadOnly Property CAMPOS() As String
		Get
			Return "X(g.punto) as latitud,Y(g.punto) as longitud,g.ubicacion"
		End Get
	End Property


    ''' <summary>
    ''' Copies the four row properties into a new object; googleresponse is not carried over.
    ''' </summary>
    Public Function Clone() As geocoder
        Dim _Res As geocoder = New geocoder
        With _Res
			.latitud = Me.latitud
			.longitud = Me.longitud
			.ubicacion = Me.ubicacion
            .EstadoFila = Me.EstadoFila
        End With
		Return _Res
    End Function

	''' <summary>
	''' Loads every row with no filter or ordering, so the list follows whatever order the server
	''' returns. An empty table gives an empty list.
	''' </summary>
	Public shared Function FillList( ByRef _Conexion As MySqlConnection) As List(Of geocoder)
		Using _SQL As New MySqlCommand
			Dim MiLista As New List(Of geocoder)
			With _SQL
				.CommandText = "SELECT " & geocoder.CAMPOS & " FROM geocoder.geocoder g"
				.Connection = _Conexion
				Dim _Da As New MySqlDataAdapter(_SQL)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				CargarLista(_Dt, MiLista)
			End With
			Return MiLista
		End Using
	End Function

	Private shared Sub CargarLista(Byref Dt As DataTable, Byref Lista As List(Of geocoder))
		If Dt.Rows.Count > 0 Then
			For Each Fila As DataRow In Dt.Rows
				Dim O As New geocoder
				CargarFila(Fila, O)
				Lista.Add(O)
			Next
		End If
	End Sub

	''' <summary>
	''' Null columns become 0.0 or an empty string, so a row with a null ubicacion loads as ""
	''' rather than Nothing. Other properties of O are not touched.
	''' </summary>
	Private shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As geocoder)
		If Fila("latitud") IsNot DBNull.Value Then
			O.latitud = CType(Fila("latitud"),Double)
		Else
			O.latitud = 0.0
		End If
		If Fila("longitud") IsNot DBNull.Value Then
			O.longitud = CType(Fila("longitud"),Double)
		Else
			O.longitud = 0.0
		End If
		If Fila("ubicacion") IsNot DBNull.Value Then
			O.ubicacion = CType(Fila("ubicacion"),String)
		Else
			O.ubicacion = ""
		End If
	End Sub

	''' <summary>
	''' The table has no id column: its key is the point, so the row read is the one at this
	''' object's latitud and longitud, found as Update finds it; Id is not used.
	''' </summary>
	Public Sub FillBygeocoder( ByVal Id As  Integer ,ByRef _Conexion As MySqlConnection)
		Using _Sql As New MySqlCommand
			With _Sql
				.CommandText = "SELECT " & geocoder.CAMPOS & " FROM geocoder.geocoder g WHERE punto=GeomFromText(?punto)"
				.Connection = _Conexion
				' Builds WKT text "Point(lat lng)" in the same latitude-then-longitude order as X
				' and Y. ToString follows the current culture, so a comma decimal separator is
				' swapped for a dot, e.g. 40,5 becomes "40.5". The match uses geometry equality,
				' so the coordinates must equal the stored ones exactly.
				.Parameters.AddWithValue("?punto", "Point(" & latitud.ToString.Replace(",",".") & " " & longitud.ToString.Replace(",",".") & ")")
				Dim _Da As New MySqlDataAdapter(_Sql)
				Dim _Dt As New DataTable
				_Da.Fill(_Dt)
				If _Dt.Rows.Count > 0 Then
					CargarFila(_Dt.Rows(0), Me)
				End If
			End With
		End Using
	End Sub

	''' <summary>
	''' With a caller's transaction, it neither commits nor rolls back and leaves that to the
	''' caller. Without one, it starts its own, commits on success and rolls back on failure. A
	''' closed connection is opened and left open. Errors are rethrown as a plain Exception that
	''' carries only the original message.
	''' </summary>
	Public Function Insert(ByRef _Conexion As MySqlConnection,Optional ByRef _tran As MySqlTransaction=Nothing) As Integer
		Dim _mysqlparam As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Dim _Sqlcmd As New MySqlCommand
		Try
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction()
			Else
				_Transaccion = _tran
			End If
			_Sqlcmd.Transaction = _Transaccion
			_Sqlcmd.Connection = _Conexion
			Try
				_Sqlcmd.CommandText = "INSERT INTO geocoder.geocoder " & _
				"(punto,ubicacion) " & _
				"VALUES (GeomFromText('Point(" & latitud.ToString.Replace(",",".") & " " & longitud.ToString.Replace(",",".") & ")'),?ubicacion)"
				_mysqlparam = _Sqlcmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 100)
				_mysqlparam.Value = Me.ubicacion
				_Sqlcmd.ExecuteNonQuery()
				If _tran Is Nothing Then
					_Transaccion.Commit()
				End If
			Catch ex As Exception
				If _tran Is Nothing Then
					_Transaccion.Rollback()
				End If
				Throw New Exception(ex.Message)
			End Try
		Finally
			If _Sqlcmd IsNot Nothing Then
				_Sqlcmd.Dispose()
			End If
		End Try
	End Function

	''' <summary>
	''' Changes only ubicacion on the row whose point equals this object's latitud and longitud, so
	''' the point itself cannot be moved here. Transaction and error handling follow Insert. Any
	''' failure throws, so a call that returns gives True, even when no row matched.
	''' </summary>
	Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction=Nothing) As Boolean
		Dim _mysqlparam As New MySqlParameter
		Dim _Transaccion As MySqlTransaction
		Dim _Sqlcmd As New MySqlCommand
		Try
			If _Conexion.State = ConnectionState.Closed Then
				_Conexion.Open()
			End If
			If _tran Is Nothing Then
				_Transaccion = _Conexion.BeginTransaction()
			Else
				_Transaccion = _tran
			End If
			_Sqlcmd.Transaction = _Transaccion
			_Sqlcmd.Connection = _Conexion
			Try

				_Sqlcmd.CommandText = "UPDATE geocoder.geocoder" & _
					" SET ubicacion=?ubicacion WHERE punto=GeomFromText('Point(" & latitud.ToString.Replace(",",".") & " " & longitud.ToString.Replace(",",".") & ")')"
				_mysqlparam = _Sqlcmd.Parameters.Add("?ubicacion", MySqlDbType.VarChar, 100)
				_mysqlparam.Value = Me.ubicacion
				_Sqlcmd.ExecuteNonQuery()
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
		Finally
			If _Sqlcmd IsNot Nothing Then
				_Sqlcmd.Dispose()
			End If
		End Try
	End Function

End Class

''' <summary>
''' Plain data holders with no behavior. They nest as status and results, then geometry and
''' location, plus address components, and coordinates are held as strings.
''' </summary>
Public Class GoogleGeoCodeResponse
    Public Property Status() As String
    Public Property Results() As results()
End Class

Public Class results
    Public Property formatted_address() As String
    Public Property geometry() As geometry
    Public Property types() As String()
    Public Property address_component() As address_component()
End Class

Public Class geometry
    Public Property location_type() As String
    Public Property location() As location
End Class

Public Class location
    Public Property Lat() As String
    Public Property Lng() As String
End Class

Public Class address_component
    Public Property long_name() As String
    Public Property short_name() As String
    Public Property types() As String()
End Class
