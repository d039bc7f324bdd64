Imports MySql.Data.MySqlClient
Public Class punto
    Private _latitud As Double
    Private _longitud As Double
    Public Property latitud() As Double
        Get
            Return _latitud
        End Get
        Set(ByVal value As Double)
            _latitud = value
        End Set
    End Property

    Public Property longitud() As Double
        Get
            Return _longitud
        End Get
        Set(ByVal value As Double)
            _longitud = value
        End Set
    End Property
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal Lat As Double, ByVal Lng As Double)
        latitud = Lat
        longitud = Lng
    End Sub
    ''' <summary>
    ''' Regresa la lat en formato cadena
    ''' </summary>
    Public ReadOnly Property lat2string() As String
        Get
            ' ToString follows the current culture, so a comma decimal separator is replaced to
            ' keep the number readable as WKT.
            Return latitud.ToString.Replace(",", ".")
        End Get
    End Property
    ''' <summary>
    ''' Regresa la lng en formato cadena
    ''' </summary>
    Public ReadOnly Property lng2string() As String
        Get
            Return longitud.ToString.Replace(",", ".")
        End Get
    End Property
    ''' <summary>
    ''' Checa si el punto se encuentra dentro de una zona (zona), usando los vertices de las zonas, checa con mysql
    ''' </summary>
    ''' <param name="Zona">la zona que contiene los limites</param>
    ''' <param name="_conn">la coneccion de la db</param>
    Public ReadOnly Property inZona(ByVal Zona As zona, ByVal _conn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Get
            Return inZona(Zona.lstLimite.Select(Function(l) l.punto).ToList, _conn)
        End Get
    End Property
    ''' <summary>
    ''' Checa si el punto se encuentra dentro de una zona (lstPunto), usando los vertices de las zonas, checa con mysql
    ''' </summary>
    ''' <param name="lstPunto">La lista de puntos que define la zona</param>
    ''' <param name="_conn">la coneccion de la db</param>
    Public ReadOnly Property inZona(ByVal lstPunto As List(Of punto), ByVal _conn As MySql.Data.MySqlClient.MySqlConnection) As Boolean
        Get
            ' A list with fewer than two vertices is treated as not containing the point, and no
            ' query is sent.
            If lstPunto.Count > 1 Then
                Dim cadPoints As String
                For Each p As punto In lstPunto
                    cadPoints &= p.lat2string() & " " & p.lng2string() & ","
                Next
                ' WKT polygons must close, so the first vertex is repeated at the end without a
                ' trailing comma.
                cadPoints &= lstPunto.First().lat2string() & " " & lstPunto.First().lng2string()
                Using cdSql As New MySqlCommand
                    With cdSql
                        .CommandText = "SELECT CONTAINS(GeomFromText(@poligono), GeomFromText(@punto))"
                        .Parameters.AddWithValue("@poligono", "Polygon((" & cadPoints & "))")
                        .Parameters.AddWithValue("@punto", "Point (" & lat2string() & " " & lng2string() & ")")
                        .Connection = _conn
                        ' Only a query result of 1 counts as inside.
                        If .ExecuteScalar() = 1 Then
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
    ''' indica si un punto esta dentro de un circulo //se debe calcular distancia, pues no confio de las funciones que podria usar de bd con la tierra como esfera
    ''' </summary>
    ''' <value>punto dentro del circulo</value>
    Public ReadOnly Property inCirculo(ByVal CentroCirculo As punto, ByVal Radio As Double) As Boolean
        Get
            ' The distance in kilometres ("K"), compared with Radio, which is in metres, over 1000.
            Dim unidadMedida As Char = "K"
            Dim distancia As Double = distance(CentroCirculo.latitud, CentroCirculo.longitud, Me.latitud, Me.longitud, unidadMedida)
            If distancia <= Radio / 1000 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Function distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double, ByVal unit As Char) As Double
        'http://www.codeproject.com/KB/cpp/distancebetweenlocations.aspx?msg=2109083
        Dim theta As Double = lon1 - lon2
        Dim dist As Double = Math.Sin(deg2rad(lat1)) * Math.Sin(deg2rad(lat2)) + Math.Cos(deg2rad(lat1)) * Math.Cos(deg2rad(lat2)) * Math.Cos(deg2rad(theta))
        ' Rounding can push the cosine slightly past 1 or -1, for example for two identical
        ' points, and Math.Acos would then return NaN. Clamping keeps it in range, so equal points
        ' give 0.
        dist = Math.Max(-1.0, Math.Min(1.0, dist))
        dist = Math.Acos(dist)
        dist = rad2deg(dist)
        ' One degree of arc is 60 nautical miles, or 60 * 1.1515 = 69.09 statute miles. So the
        ' default result is in miles, and "K" turns 69.09 into about 111.19 km.
        dist = dist * 60 * 1.1515
        If unit = "K" Then
            dist = dist * 1.609344
        ElseIf unit = "M" Then
            dist = dist * 1.609344 * 1000
        ElseIf unit = "N" Then
            dist = dist * 0.8684
        End If
        Return dist
    End Function

    'This function converts decimal degrees to radians 
    Public Shared Function deg2rad(ByVal deg As Double) As Double
        Return (deg * Math.PI / 180.0)
    End Function
    'This function converts radians to decimal degrees 
    Public Shared Function rad2deg(ByVal rad As Double) As Double
        Return rad / Math.PI * 180.0
    End Function
    Structure CAD_Point
        Dim X As Double
        Dim Y As Double
    End Structure
    ''' <summary>
    ''' indica si un punto esta dentro de un poligono dado
    ''' </summary>
    ''' <value>punto dentro del poligono</value>
    Public ReadOnly Property inZona(ByVal lstPunto As List(Of punto)) As Boolean
        Get
            ' A VB array bound is the last index, so this holds Count + 1 entries. Only the first
            ' Count are read, because IsInPolygon receives lstPunto.Count.
            Dim Points(lstPunto.Count) As CAD_Point
            Dim i As Integer
            For Each pto As punto In lstPunto
                Points(i).X = pto.latitud
                Points(i).Y = pto.longitud
                i += 1
            Next
            Return IsInPolygon(lstPunto.Count, Points, Me.latitud, Me.longitud)
        End Get
    End Property
    ''' <summary>
    ''' indica si un punto esta dentro de un poligono dado
    ''' </summary>
    ''' <value>punto dentro del poligono</value>
    Public ReadOnly Property inZona(ByVal Zona As zona) As Boolean
        Get
            Dim Points(Zona.lstLimite.Count) As CAD_Point
            Dim i As Integer
            For Each pto As punto In Zona.lstLimite.Select(Function(l) l.punto).ToList
                Points(i).X = pto.latitud
                Points(i).Y = pto.longitud
                i += 1
            Next
            Return IsInPolygon(Zona.lstLimite.Count, Points, Me.latitud, Me.longitud)
        End Get
    End Property
    ''' <summary>
    ''' regresa true si el punto esta dentro del poligono
    ''' </summary>
    ''' <param name="TotalPoints">el total de puntos en el poligono</param>
    ''' <param name="Points">los puntos en el poligono</param>
    Public Function IsInPolygon(ByVal TotalPoints As Integer, ByRef Points() As CAD_Point, ByVal x As Double, ByVal y As Double) As Boolean
        Dim Poly1 As Integer = 0
        ' Poly2 starts at the last vertex, so the first edge checked is the closing edge from the
        ' last vertex back to the first.
        Dim Poly2 As Integer = TotalPoints - 1
        IsInPolygon = False
        For Poly1 = 0 To TotalPoints - 1
            ' The half-open test (<= on one end, < on the other) counts a vertex on the ray only
            ' once. It also skips horizontal edges, so the division below never gets a zero
            ' denominator.
            If (Points(Poly1).Y <= y And y < Points(Poly2).Y) Or _
                (Points(Poly2).Y <= y And y < Points(Poly1).Y) Then
                If x < (Points(Poly2).X - Points(Poly1).X) * (y - Points(Poly1).Y) / (Points(Poly2).Y - Points(Poly1).Y) + Points(Poly1).X Then
                    ' Each edge crossed toggles the result, so an odd number of crossings means
                    ' the point is inside.
                    IsInPolygon = Not IsInPolygon
                End If
            End If
            Poly2 = Poly1
        Next Poly1
    End Function
End Class
