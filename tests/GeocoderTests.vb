''' <summary>
''' Tests for ClsGeoCoder, its geocoder cache table, the proxy list file and ClsLog. Each test
''' writes a proxy list pointing at a local geocoding stub, or at ports where nothing listens, and
''' calls getUbicacion. It then checks the result, the stub's request count and what was cached.
''' xUnit builds a new instance for each test, so the constructor empties the cache and turns the
''' proxy flag on before every test, and Dispose turns it off and stops the stub.
''' </summary>
<Collection("BaseDatos")>
Public Class GeocoderTests
    Implements IDisposable

    Private ReadOnly Db As BaseDatos
    ''' <summary>
    ''' One stub per test instance, so Peticiones counts only this test's requests.
    ''' </summary>
    Private ReadOnly Google As New stubs.ServidorGeocoding()
    ' The proxy list file, at the path that ClsGeoCoder reads.
    Private ReadOnly Proxys As String = My.Computer.FileSystem.SpecialDirectories.Desktop + "\proxys.bin"

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
        ' Emptying the cache makes the first lookup of any point reach the stub.
        Db.Ejecutar("DELETE FROM geocoder.geocoder")
        ClsVariablesSesion.Instancia.isProxy = True
    End Sub

    Private Sub ListaDeProxys(ByVal ParamArray Puertos() As Integer)
        ' Writes the ports as a JSON list of proxies, all on the loopback address, replacing any
        ' earlier list.
        IO.File.WriteAllText(Proxys, Newtonsoft.Json.JsonConvert.SerializeObject(Puertos.Select(Function(p) New proxy_ip With {.Ip = "127.0.0.1", .Port = p})))
    End Sub

    Private Shared Function Lineas(ByVal Seccion As String) As Integer
        ' Counts the lines of the log file for a section; a missing file counts as 0, so the count
        ' works before the first log call.
        Dim archivo = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "AlreroLogs", " " & Seccion & ".txt")
        Return If(IO.File.Exists(archivo), IO.File.ReadAllLines(archivo).Length, 0)
    End Function

    <Fact>
    Public Sub GetUbicacionPreguntaAGoogleYGuardaEnElCache()
        ListaDeProxys(Google.Puerto)
        Dim g As New ClsGeoCoder(ClsVariablesSesion.Instancia)
        Assert.True(g.getUbicacion(-34.6035, -58.3815))
        Assert.Equal("Av. Corrientes 1000, C1043 CABA, Argentina", g.GeoCoder.ubicacion)
        Assert.True(g.getUbicacion(-32.947, -60.639))
        Assert.Equal("Córdoba 1200, S2000 Rosario, Santa Fe, Argentina", g.GeoCoder.ubicacion)
        ' Two different points gave two requests, one each.
        Assert.Equal(2, Google.Peticiones)
        ' Both answers were stored in the cache table; sorted here because the order of FillList
        ' is not asserted.
        Assert.Equal({"Av. Corrientes 1000, C1043 CABA, Argentina", "Córdoba 1200, S2000 Rosario, Santa Fe, Argentina"},
                     geocoder.FillList(Db.Conn).Select(Function(x) x.ubicacion).OrderBy(Function(x) x))

        ' About 3 m from the first point: the cache answers.
        Assert.True(New ClsGeoCoder(ClsVariablesSesion.Instancia).getUbicacion(-34.60353, -58.38152))
        ' The count is still 2, so the nearby point was answered without a request.
        Assert.Equal(2, Google.Peticiones)
    End Sub

    <Fact>
    Public Sub UnPuntoLejosDeTodoDaFalse()
        ListaDeProxys(Google.Puerto, Google.Puerto)
        Assert.False(New ClsGeoCoder(ClsVariablesSesion.Instancia).getUbicacion(-45, -70))
        ' With both proxies at the stub, a point that has no answer ends in five requests in total
        ' and a False result.
        Assert.Equal(5, Google.Peticiones)
    End Sub

    <Fact>
    Public Sub SinProxyNoPregunta()
        ListaDeProxys(Google.Puerto, Google.Puerto)
        ' With the flag off no request is made at all, even though proxies are listed.
        ClsVariablesSesion.Instancia.isProxy = False
        Assert.False(New ClsGeoCoder(ClsVariablesSesion.Instancia).getUbicacion(-31.42, -64.188))
        Assert.Equal(0, Google.Peticiones)
    End Sub

    <Fact>
    Public Sub ConLosProxysCaidosDaFalseYLosQuitaDeLaLista()
        ' Binding to port 0 gets a free port from the system; stopping the listeners leaves two
        ' ports where nothing accepts connections.
        Dim muerto1 As New TcpListener(Net.IPAddress.Loopback, 0)
        muerto1.Start()
        Dim muerto2 As New TcpListener(Net.IPAddress.Loopback, 0)
        muerto2.Start()
        Dim puertos = {CType(muerto1.LocalEndpoint, Net.IPEndPoint).Port, CType(muerto2.LocalEndpoint, Net.IPEndPoint).Port}
        muerto1.Stop() : muerto2.Stop()
        ListaDeProxys(puertos)
        ' Once both are gone the requests go without a proxy, to the service's host, which test.sh
        ' maps to 127.0.0.1, where nothing answers.
        Assert.False(New ClsGeoCoder(ClsVariablesSesion.Instancia).getUbicacion(-38.0, -57.54))
        ' After the failed call the proxy file must hold an empty list, because both unreachable
        ' proxies are removed from it.
        Assert.Empty(Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of proxy_ip))(IO.File.ReadAllText(Proxys)))
    End Sub

    <Fact>
    Public Sub LogAgregaUnaLineaPorLlamada()
        Dim antes = Lineas("Pruebas")
        ClsLog.Log("Pruebas", "uno")
        ClsLog.Log("Pruebas", "dos")
        ' Each Log call adds exactly one line to that section's file.
        Assert.Equal(antes + 2, Lineas("Pruebas"))
    End Sub

    <Fact>
    Public Sub GeocoderInsertUpdateYFillByLatLng()
        Dim g As New geocoder With {.latitud = -34.6037, .longitud = -58.3816, .ubicacion = "Obelisco"}
        g.Insert(Db.Conn)
        g.ubicacion = "Obelisco, CABA"
        g.Update(Db.Conn)
        ' FillByLatLng is called with its flag both on and off; in either mode a point about
        ' 0.00002 degrees away must find the stored row.
        For Each caja In {True, False}
            Dim l As New geocoder
            l.FillByLatLng(-34.60372, -58.38158, caja, Db.Conn)
            Assert.Equal(BaseDatos.Campos(g), BaseDatos.Campos(l))
        Next
        Dim porPunto As New geocoder With {.latitud = g.latitud, .longitud = g.longitud}
        ' With latitud and longitud already set and id 0, FillBygeocoder finds the row by those
        ' coordinates.
        porPunto.FillBygeocoder(0, Db.Conn)
        Assert.Equal(BaseDatos.Campos(g), BaseDatos.Campos(porPunto))
        Dim lejos As New geocoder
        ' 0.001 degrees of latitude is about 111 m; this overload without the flag must find
        ' nothing there, leaving ubicacion empty.
        lejos.FillByLatLng(-34.6047, -58.3816, Db.Conn)
        Assert.Equal("", lejos.ubicacion)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClsVariablesSesion.Instancia.isProxy = False
        Google.Dispose()
    End Sub
End Class
