Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO

''' <summary>
''' Resolves coordinates to a street address, reading the database cache first and querying the
''' Google geocoding service only when the session has the proxy enabled.
''' </summary>
Public Class ClsGeoCoder
    Dim _geoCoder As geocoder
    Dim _Session As ClsVariablesSesion
    Public Sub New(ByVal Session As ClsVariablesSesion)
        _Session = Session
    End Sub
    Public Property GeoCoder() As geocoder
        Get
            If _geoCoder Is Nothing Then _geoCoder = New geocoder
            Return _geoCoder
        End Get
        Set(ByVal value As geocoder)
            _geoCoder = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when GeoCoder.ubicacion holds an address, either from the cache or newly
    ''' fetched and stored. Without the proxy flag a cache miss returns False and makes no web
    ''' request.
    ''' </summary>
    Public Function getUbicacion(ByVal Lat As Double, ByVal Lng As Double) As Boolean
        Try
            ' Each lookup starts from a new geocoder, so a miss never finds an earlier address.
            GeoCoder = New geocoder
            'intento buspcar de la base de datos
            GeoCoder.FillByLatLng(Lat, Lng, True, _Session.getConn)
            'si esta lo devuelvo
            If GeoCoder.ubicacion.Length > 0 Then Return True

            'si no esta intento buscar el valor en GOOGLE
            If (_Session.isProxy) Then 'si esta activo el proxy

                Dim google = "ZERO_RESULTS"
                'Y google me indica que no tiene resultados
                'o lo llamo hasta que me devuelva el json para la ubicacion
                Dim intentos As Integer = 5
                ' An empty string means the request failed (geturl returns "" on error). Such
                ' replies and ZERO_RESULTS replies are retried, with at most five requests in
                ' total.
                While google.Contains("ZERO_RESULTS") Or google.Length = 0
                    ' ToString follows the current culture, so a comma decimal separator is
                    ' replaced for the URL, e.g. "-34,6" becomes "-34.6".
                    google = geturl("http://maps.googleapis.com/maps/api/geocode/json?latlng=" + Lat.ToString.Replace(",", ".") + "," + Lng.ToString.Replace(",", ".") + "&sensor=false&language=es&region=ar", "203.0.113.56", 80, "", "")
                    GeoCoder.googleresponse = JsonConvert.DeserializeObject(Of GoogleGeoCodeResponse)(google)
                    intentos -= 1
                    'si lo intento 5 veces y no lo logro 
                    If intentos <= 0 AndAlso (google.Contains("ZERO_RESULTS") Or google.Length = 0) Then Return False
                End While

                If IsNumeric(Lat) And IsNumeric(Lng) Then

                    GeoCoder.latitud = Lat
                    GeoCoder.longitud = Lng
                    ' If Results is empty, First throws; the Catch then clears ubicacion and
                    ' returns False.
                    GeoCoder.ubicacion = GeoCoder.googleresponse.Results.First.formatted_address
                    ' Stores the address so the next lookup for the same coordinates is answered
                    ' by FillByLatLng.
                    GeoCoder.Insert(_Session.getConn)
                    Return True
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            ' Clears ubicacion so callers never see a partial result after a failure.
            GeoCoder.ubicacion = ""
            Console.WriteLine(ex.Message)
            ClsLog.Log("GeoCoder", ex.Message & vbNewLine)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns "" on any request or read failure. The proxy used for that request is then removed
    ''' from the shared list and from the file.
    ''' </summary>
    Public Function geturl(ByVal url As String, ByVal proxyip As String, ByVal port As Integer, ByVal proxylogin As String, ByVal proxypassword As String) As String
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.UserAgent = "Mozilla/5.0"
        request.AllowAutoRedirect = True
        ' Both limits are in milliseconds, so a slow proxy fails after 5 seconds.
        request.ReadWriteTimeout = 5000
        request.Timeout = 5000
        request.CookieContainer = New CookieContainer()
        request.Referer = ""

        request.Headers.Set("Accept-Language", "es,es-ES")

        'PROXY
        Dim prox As proxy_ip = getProxys()

        If Not prox Is Nothing Then
            Dim proxy As New WebProxy(prox.Ip, prox.Port)
            If proxylogin.Length > 0 Then
                proxy.Credentials = New NetworkCredential(proxylogin, proxypassword)
            End If

            request.Proxy = proxy
        End If


        Dim html As String = ""

        Try
            Dim response As HttpWebResponse = request.GetResponse()
            Dim sr As New StreamReader(response.GetResponseStream())
            html = sr.ReadToEnd()
            sr.Close()
        Catch ex As Exception
            deleteProxy(prox)
        End Try

        Return html
    End Function

    Private Sub deleteProxy(ByVal pp As proxy_ip)
        Try
            ClsVariablesSesion.Instancia.Proxy.Remove(pp)
            ' FileMode.Create overwrites the file, so it always holds exactly the remaining list.
            Dim stream As Stream = New FileStream(My.Computer.FileSystem.SpecialDirectories.Desktop + "\proxys.bin", FileMode.Create)
            Dim writer As New StreamWriter(stream)
            writer.Write(JsonConvert.SerializeObject(ClsVariablesSesion.Instancia.Proxy))
            writer.Close()
        Catch ex As Exception
            ClsLog.Log("GeoCoder", ex.Message & vbNewLine)
        End Try
    End Sub

    Public Function getProxys() As proxy_ip
        ' When proxys.bin exists, it is reloaded on every call and replaces the in-memory list,
        ' including any removals made since.
        If (My.Computer.FileSystem.FileExists(My.Computer.FileSystem.SpecialDirectories.Desktop + "\proxys.bin")) Then
            'Si ya existe el archivo lo deserealizo y lo cargo
            Dim stream As Stream = New FileStream(My.Computer.FileSystem.SpecialDirectories.Desktop + "\proxys.bin", FileMode.Open)
            Dim reader As New StreamReader(stream)
            ClsVariablesSesion.Instancia.Proxy = JsonConvert.DeserializeObject(Of List(Of proxy_ip))(reader.ReadToEnd())
            reader.Close()
        End If
        ' A proxy is drawn from the list when it holds one entry or more; with none, Nothing is
        ' returned and geturl makes the request without a proxy.
        If ClsVariablesSesion.Instancia.Proxy.Count > 0 Then
            Dim index As Integer = Math.Ceiling(Rnd() * ClsVariablesSesion.Instancia.Proxy.Count - 1)
            Return ClsVariablesSesion.Instancia.Proxy(index)
        End If
        Return Nothing
    End Function
End Class
