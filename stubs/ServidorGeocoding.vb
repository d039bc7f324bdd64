' Stand-in for Google's reverse geocoding service (maps.googleapis.com/maps/api/geocode/json), which
' can't be had here. It is an HTTP proxy on 127.0.0.1, on the port the caller gives (0 takes a free
' one), that ClsGeoCoder reaches through the proxy list file it reads. A request for
' .../geocode/json?latlng=LAT,LNG&... gets a reply of the service's shape: status, and results with
' formatted_address and geometry.location, for the nearest place of lugares.txt ("lat;lng;address"
' lines) within Radio metres, or status ZERO_RESULTS with no results.
Imports Newtonsoft.Json

Public Class ServidorGeocoding
    Inherits ServidorTcp

    Private ReadOnly Lugares As New List(Of Tuple(Of Double, Double, String))
    Private _Peticiones As Integer

    ''' <summary>
    ''' The farthest a place may be from the point asked, in metres.
    ''' </summary>
    Public Property Radio As Double = 1000

    Public Sub New(Optional ByVal Puerto As Integer = 0)
        MyBase.New(Puerto)
        For Each linea In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lugares.txt"))
            Dim c = linea.Split(";"c)
            Lugares.Add(Tuple.Create(Double.Parse(c(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(c(1), Globalization.CultureInfo.InvariantCulture), c(2)))
        Next
    End Sub

    ''' <summary>
    ''' How many geocoding requests it has answered.
    ''' </summary>
    Public ReadOnly Property Peticiones As Integer
        Get
            Return Threading.Volatile.Read(_Peticiones)
        End Get
    End Property

    Protected Overrides Sub Atender(ByVal Cliente As TcpClient)
        Dim flujo = Cliente.GetStream()
        Dim lector As New StreamReader(flujo)
        ' A proxy gets the whole URL: GET http://maps.googleapis.com/maps/api/geocode/json?... HTTP/1.1
        Dim pedido = lector.ReadLine()
        Do While Not String.IsNullOrEmpty(lector.ReadLine())
        Loop
        Dim estado = "404 Not Found"
        Dim cuerpo = ""
        Dim url As Uri = Nothing
        If pedido IsNot Nothing AndAlso Uri.TryCreate(pedido.Split(" "c)(1), UriKind.Absolute, url) AndAlso url.AbsolutePath = "/maps/api/geocode/json" Then
            Dim latlng = Web.HttpUtility.ParseQueryString(url.Query)("latlng").Split(","c)
            cuerpo = Responder(Double.Parse(latlng(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(latlng(1), Globalization.CultureInfo.InvariantCulture))
            estado = "200 OK"
            Threading.Interlocked.Increment(_Peticiones)
        End If
        Dim datos = Text.Encoding.UTF8.GetBytes(cuerpo)
        Dim cabecera = Text.Encoding.ASCII.GetBytes("HTTP/1.1 " & estado & vbCrLf & "Content-Type: application/json; charset=UTF-8" & vbCrLf &
            "Content-Length: " & datos.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        flujo.Write(cabecera, 0, cabecera.Length)
        flujo.Write(datos, 0, datos.Length)
    End Sub

    ''' <summary>
    ''' The reply for a point: the nearest place within Radio, by great-circle distance.
    ''' </summary>
    Private Function Responder(ByVal Lat As Double, ByVal Lng As Double) As String
        Dim cercano = Lugares.Select(Function(l) New With {.Lugar = l, .Metros = Metros(Lat, Lng, l.Item1, l.Item2)}).OrderBy(Function(x) x.Metros).FirstOrDefault
        If cercano Is Nothing OrElse cercano.Metros > Radio Then
            Return JsonConvert.SerializeObject(New With {.results = New Object() {}, .status = "ZERO_RESULTS"})
        End If
        Dim resultado = New With {.formatted_address = cercano.Lugar.Item3, .geometry = New With {.location = New With {.lat = cercano.Lugar.Item1, .lng = cercano.Lugar.Item2}}}
        Return JsonConvert.SerializeObject(New With {.results = {resultado}, .status = "OK"})
    End Function

    Private Shared Function Metros(ByVal Lat1 As Double, ByVal Lng1 As Double, ByVal Lat2 As Double, ByVal Lng2 As Double) As Double
        Dim r = Math.PI / 180
        Dim c = Math.Sin(Lat1 * r) * Math.Sin(Lat2 * r) + Math.Cos(Lat1 * r) * Math.Cos(Lat2 * r) * Math.Cos((Lng1 - Lng2) * r)
        Return 6371000 * Math.Acos(Math.Max(-1, Math.Min(1, c)))
    End Function
End Class
