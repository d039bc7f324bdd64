''' <summary>
''' Tests for historial, ultimo_punto, the punto geometry helpers, zona and limite, puntos de
''' interés with their categories, and route sheets and agendas. NuevaFlota builds a client with one
''' vehicle and device assignment; NuevaZona adds a square zone for a client. Most tests insert rows
''' against these, read them back and check navigation, finders and write round-trips through the
''' fixture. Cached lists in ClsEnumerados are cleared after new rows are made so that lookups
''' through them find the rows.
''' </summary>
<Collection("BaseDatos")>
Public Class PosicionesTests
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' A client (entidad, cliente) with a vehicle and its device assignment, the list caches dropped.
    ''' </summary>
    Private Function NuevaFlota() As equipo_vehiculo
        ' A random suffix keeps each fleet's name unique.
        Dim e As New entidad With {.nya = "Flota " & Guid.NewGuid.ToString("N").Substring(0, 6), .activo = 1}
        e.Insert(Db.Conn)
        Dim c As New cliente With {.entidad_id = e.id}
        c.InsertUpdate(Db.Conn)
        ' Plate and code both include the cliente id, so they differ between fleets.
        Dim v As New vehiculo With {.chapa = "FL" & c.id, .marca = "Ford", .cliente_id = c.id, .codigo = "COD" & c.id}
        v.Insert(Db.Conn)
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .fechaalta = #1/1/2025#}
        ev.Insert(Db.Conn)
        ' Both caches are dropped so the new vehicle and its assignment can be found through them.
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        ClsEnumerados.Instancia.lstEquipoVehiculo = Nothing
        Return ev
    End Function

    ''' <summary>
    ''' A zone of the client with a square boundary from (-35, -59) to (-34, -58).
    ''' </summary>
    Private Function NuevaZona(ByVal cliente_id As Integer) As zona
        Dim z As New zona With {.nombre = "Centro", .descripcion = "microcentro", .color = "#ff0000", .entidad_id = cliente_id}
        z.Insert(Db.Conn)
        ' Vertices go in drawing order around the square; ZonaYLimite expects vPoligono to list
        ' them in this order.
        For Each p In {New punto(-35, -59), New punto(-35, -58), New punto(-34, -58), New punto(-34, -59)}
            Dim l As New limite With {.punto = p, .zona_id = z.id}
            l.Insert(Db.Conn)
        Next
        ' Drops the cached zone list so the new zone is visible.
        ClsEnumerados.Instancia.lstzona = Nothing
        Return z
    End Function

    Private Function NuevoHistorial(ByVal ev As Integer, ByVal fecha As Date, ByVal velocidad As Decimal, ByVal distancia As String) As historial
        ' Every record is placed at the same point inside the square from NuevaZona; only time,
        ' speed and distance vary.
        Dim h As New historial With {.equipo_vehiculo_id = ev, .fechahora = fecha, .velocidad = velocidad, .distancia = distancia, .punto = New punto(-34.5, -58.5)}
        h.Insert(Db.Conn)
        Return h
    End Function

    <Fact>
    Public Sub HistorialEscrituras()
        Dim ev = NuevaFlota()
        ' The zone belongs to the fleet's client, found through the vehicle.
        Dim z = NuevaZona(ev.Vehiculo.cliente_id)
        Dim h As New historial With {.fechahora = #5/6/2025 7:08:09 AM#, .equipo_vehiculo_id = ev.id, .punto = New punto(-34.5, -58.5), .velocidad = 61.5D,
            .curso = 180.25D, .gpio = "A3", .senal = "3", .distancia = "123456", .ubicacion = "Ruta 9 km 30", .ignicion = 1, .caracteristica_id = 2}
        h.Insert(Db.Conn)
        Dim l As historial = Db.Leido(h, "FillByhistorial")
        ' Every field of the record survives the round trip.
        Assert.Equal(BaseDatos.Campos(h), BaseDatos.Campos(l))
        Assert.Equal(-34.5, l.vLatitud)
        Assert.Equal(-58.5, l.vLongitud)
        Assert.Equal(ev.serie, l.Equipo_vehiculo.serie)
        ' (-34.5, -58.5) lies inside the square from -35 to -34 and -59 to -58.
        Assert.True(l.inZona(z, Db.Conn))
        l.punto = New punto(-33.5, -58.5)
        ' Moved to latitude -33.5, above the square's -34 edge, the point is outside. This
        ' overload takes the vertex list rather than the zone.
        Assert.False(l.inZona(z.lstLimite.Select(Function(x) x.punto).ToList, Db.Conn))
        Assert.Equal({h.id}, historial.FillListByEquipo_vehiculo(ev.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(historial.FillList(Db.Conn), Function(x) x.id = h.id)

        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = #5/7/2025#, .punto = New punto(-31, -64), .velocidad = 10, .curso = 90,
            .gpio = "4", .distancia = 130000, .ubicacion = "Cordoba", .ignicion = 1, .caracteristica_id = 5}
        ' setDatosPunto copies the position data of the last point onto the record.
        l.setDatosPunto(up)
        ' The numeric distance 130000 becomes the text "130000", and the point prints as its two
        ' coordinates.
        Assert.Equal({"4", "130000", "Cordoba", "-31 -64", "5"}, {l.gpio, l.distancia, l.ubicacion, l.punto.lat2string & " " & l.punto.lng2string, l.caracteristica_id.ToString})
        ' The record keeps its own id after the copy.
        Assert.Equal(h.id, l.id)

        h.Delete(Db.Conn)
        ' After Delete, a read leaves id at 0.
        Assert.Equal(0, Db.Leido(h, "FillByhistorial").id)
    End Sub

    <Fact>
    Public Sub BuscadoresDelHistorial()
        Dim ev = NuevaFlota().id
        ' Four records on one device: distances 1000, 2000, 2000, 3000 and speeds 20, 45, 95, 110.
        Dim h1 = NuevoHistorial(ev, #3/1/2025 9:00:00 AM#, 20, "1000")
        Dim h2 = NuevoHistorial(ev, #3/1/2025 9:40:00 AM#, 45, "2000")
        Dim h3 = NuevoHistorial(ev, #3/1/2025 10:10:00 AM#, 95, "2000")
        Dim h4 = NuevoHistorial(ev, #3/1/2025 10:20:00 AM#, 110, "3000")
        Dim ids = Function(l As List(Of historial)) l.Select(Function(x) x.id)
        ' Only h2 and h3 have distance 2000.
        Assert.Equal({h2.id, h3.id}, ids(historial.FillByEquipoDistancia(ev, 2000, Db.Conn)))
        ' Of those two, only h3 comes after the hour given.
        Assert.Equal({h3.id}, ids(historial.FillByEquipoDistanciaHora(ev, 2000, #3/1/2025 10:00:00 AM#, Db.Conn)))
        ' Bounds by id are inclusive: both h2 and h3 are returned.
        Assert.Equal({h2.id, h3.id}, ids(historial.FillByEquipoBetweenIDs(ev, h2.id, h3.id, Db.Conn)))
        Dim lento As New historial
        ' With a limit of 50 and a cutoff after all four records, the expected record is h2, the
        ' last one under the limit before h3 goes over it.
        lento.FillBySuperoVelocidad(ev, #3/1/2025 10:30:00 AM#, 50, Db.Conn)
        Assert.Equal(h2.id, lento.id)
        Dim anterior As New historial
        ' The record before h3 on the same device is h2.
        anterior.FillByPtoAnterior(h3, Db.Conn)
        Assert.Equal(h2.id, anterior.id)
    End Sub

    <Fact>
    Public Sub GpioLeeElBitPedido()
        Dim h As New historial
        ' The expected values pin which bit each index selects from a hex string, including index
        ' 9, which is past two hex digits and gives 0.
        Assert.Equal({0, 1, 1, 1, 0}, {h.gpio("4", 1), h.gpio("4", 2), h.gpio("A3", 3), h.gpio("A3", 8), h.gpio("A3", 9)})
    End Sub

    <Fact>
    Public Sub UltimoPuntoEscrituras()
        Dim ev = NuevaFlota()
        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = #5/6/2025 7:08:09 AM#, .punto = New punto(-34.25, -58.75), .velocidad = 33.5D,
            .curso = 270.5D, .gpio = "F0", .senal = "4", .distancia = 98765, .ubicacion = "Av. Libertador 5000", .ignicion = 1, .caracteristica_id = 7}
        up.Insert(Db.Conn)
        Assert.Equal(ev.id, up.equipo_vehiculo_id)
        Dim Leer = Function() As ultimo_punto
                       Dim l As New ultimo_punto
                       l.FillByultimo_punto(ev.id, Db.Conn)
                       ' fechahora_real is set to the current time when stored, not taken from the
                       ' object, so it is only checked to be within a minute of now.
                       Assert.InRange(l.fechahora_real, Now.AddMinutes(-1), Now.AddMinutes(1))
                       ' The two fields the database fills are copied from the object so the rest
                       ' can be compared field by field.
                       l.fechahora_real = up.fechahora_real : l.nivel = up.nivel
                       Return l
                   End Function
        Assert.Equal(BaseDatos.Campos(up), BaseDatos.Campos(Leer()))
        Dim porCodigo As New ultimo_punto
        ' Finds the same last point through the vehicle code and the client id instead of the
        ' device id.
        porCodigo.FillByultimo_punto(ev.Vehiculo.codigo, ev.Vehiculo.cliente_id, Db.Conn)
        Assert.Equal(ev.id, porCodigo.equipo_vehiculo_id)
        Assert.Contains(ultimo_punto.FillList(Db.Conn), Function(x) x.equipo_vehiculo_id = ev.id)
        ' Update and then InsertUpdate on an existing row must both overwrite it, leaving a single
        ' matching row.
        up.velocidad = 80 : up.Update(Db.Conn)
        Assert.Equal(BaseDatos.Campos(up), BaseDatos.Campos(Leer()))
        up.velocidad = 90 : up.InsertUpdate(Db.Conn)
        Assert.Equal(BaseDatos.Campos(up), BaseDatos.Campos(Leer()))
        up.Delete(Db.Conn)
        Dim borrado As New ultimo_punto
        borrado.FillByultimo_punto(ev.id, Db.Conn)
        ' A read after Delete leaves equipo_vehiculo_id at 0.
        Assert.Equal(0, borrado.equipo_vehiculo_id)
    End Sub

    <Fact>
    Public Sub DentroDeUnaZonaPorMariaDBYPorRayo()
        ' A zone with no client is enough here; only its boundary is used.
        Dim z = NuevaZona(0)
        Dim vertices = z.lstLimite.Select(Function(l) l.punto).ToList
        ' One point inside the square and one above its north edge. Each form of inZona, with and
        ' without the connection, by zone or by vertex list, must agree.
        For Each caso In {New With {.p = New punto(-34.5, -58.5), .dentro = True}, New With {.p = New punto(-33.5, -58.5), .dentro = False}}
            Assert.Equal(caso.dentro, caso.p.inZona(z, Db.Conn))
            Assert.Equal(caso.dentro, caso.p.inZona(vertices, Db.Conn))
            Assert.Equal(caso.dentro, caso.p.inZona(z))
            Assert.Equal(caso.dentro, caso.p.inZona(vertices))
        Next
        ' A single vertex encloses nothing, so even the inside point gives False.
        Assert.False(New punto(-34.5, -58.5).inZona(vertices.Take(1).ToList, Db.Conn))
    End Sub

    <Fact>
    Public Sub DentroDeUnCirculoEnMetros()
        ' One kilometre of latitude is about 1/111.195 degrees, so the points below are 4 km and 6
        ' km north of the centre.
        Dim centro As New punto(-34, -58)
        ' One kilometre of latitude is 1/111.195 degrees.
        Assert.True(New punto(-34 + 4 / 111.195, -58).inCirculo(centro, 5000))
        ' 6 km is outside a 5000 m radius; 4 km above is inside.
        Assert.False(New punto(-34 + 6 / 111.195, -58).inCirculo(centro, 5000))
    End Sub

    <Fact>
    Public Sub DistanciaEnKilometrosMetrosYMillasNauticas()
        Dim p As New punto(0, 0)
        ' One degree of latitude: 111.19 km, 60 nautical miles, 69.09 miles.
        Dim km = p.distance(-34, -58, -35, -58, "K")
        Assert.InRange(km, 111.1, 111.3)
        ' "M" gives metres, equal to the kilometre figure times 1000 to six decimals.
        Assert.Equal(km * 1000, p.distance(-34, -58, -35, -58, "M"), 6)
        Assert.InRange(p.distance(-34, -58, -35, -58, "N"), 59.9, 60.1)
        ' With no unit code the result is in statute miles, about 69.09 for one degree.
        Assert.InRange(p.distance(-34, -58, -35, -58, Nothing), 69, 69.2)
    End Sub

    <Fact>
    Public Sub ZonaYLimite()
        Dim ev = NuevaFlota()
        Dim clienteId = ev.Vehiculo.cliente_id
        Dim z = NuevaZona(clienteId)
        Dim pi As New punto_interes With {.nombre = "Deposito", .punto = New punto(-34.5, -58.5), .zona_id = z.id}
        pi.Insert(Db.Conn)
        Dim l As zona = Db.Leido(z, "FillByzona")
        ' Vertices as "lat lng" pairs, each followed by a comma, including the last one.
        Assert.Equal("-35 -59,-35 -58,-34 -58,-34 -59,", l.vPoligono)
        ' The zone's entidad_id is the cliente id, so Cliente resolves to the fleet's client and
        ' lists its single vehicle.
        Assert.Equal(ev.Vehiculo.chapa, l.Cliente.lstVehiculo.Single.chapa)
        Assert.Equal({pi.id}, l.lstPuntoInteres.Select(Function(x) x.id))
        Assert.Equal({z.id}, zona.FillListByCliente(clienteId, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(zona.FillList(Db.Conn), Function(x) x.id = z.id)

        Dim lim = l.lstLimite.First
        ' The four corners of the square.
        Assert.Equal(4, limite.FillListByZona(z.id, Db.Conn).Count)
        Assert.Equal("Centro", lim.Zona.nombre)
        Assert.Contains(limite.FillList(Db.Conn), Function(x) x.id = lim.id)
        ' Each write moves the first corner further south by the integer passed in.
        Db.Escrituras(lim, "FillBylimite", Sub(n) lim.punto = New punto(-35 - n, -59))
        Db.Escrituras(z, "FillByzona", Sub(n) z.color = "#00000" & n)
    End Sub

    <Fact>
    Public Sub PuntoDeInteres()
        Dim ev = NuevaFlota()
        Dim z = NuevaZona(ev.Vehiculo.cliente_id)
        Dim cat As New punto_interes_categoria With {.nombre = "Clientes", .tipo = "entrega"}
        cat.Insert(Db.Conn)
        ' Drops the cached category list so cat is found by PuntoInteresCategoria below.
        ClsEnumerados.Instancia.lstPuntoInteresCat = Nothing
        Assert.Contains(punto_interes_categoria.FillList(Db.Conn), Function(x) x.id = cat.id)
        Dim pi As New punto_interes With {.nombre = "Almacen", .radio = 150, .punto = New punto(-34.4, -58.6), .direccion = "Belgrano 10", .telefono = "4444",
            .mail = "al@correo.example", .observaciones = "de 8 a 12", .zona_id = z.id, .codigo = "P-1", .punto_interes_categoria_id = cat.id}
        pi.Insert(Db.Conn)
        Dim l As punto_interes = Db.Leido(pi, "FillBypunto_interes")
        Assert.Equal("Centro", l.Zona.nombre)
        Assert.Equal("Clientes", l.PuntoInteresCategoria.nombre)
        ' A category made after the list was cached: the point gets an empty one.
        Dim nueva As New punto_interes_categoria With {.nombre = "Nueva"}
        nueva.Insert(Db.Conn)
        Dim conNueva As New punto_interes With {.punto_interes_categoria_id = nueva.id}
        ' id 0 marks the empty category returned when the id is not in the cached list.
        Assert.Equal(0, conNueva.PuntoInteresCategoria.id)
        Assert.Equal({pi.id}, punto_interes.FillListByZona(z.id, Db.Conn).Select(Function(x) x.id))
        ' The finder is keyed by the fleet's cliente id, through the zone the point belongs to.
        Assert.Equal({pi.id}, punto_interes.FillListByEntidad(ev.Vehiculo.cliente_id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(punto_interes.FillList(Db.Conn), Function(x) x.id = pi.id)
        ' Each write sets deleted_at to a different day, so a null-to-date change is checked too.
        Db.Escrituras(pi, "FillBypunto_interes", Sub(n) pi.deleted_at = New Date(2025, 1, n))
        Db.Escrituras(cat, "FillBypunto_interes_categoria", Sub(n) cat.tipo = "retiro" & n)
    End Sub

    <Fact>
    Public Sub PuntosDeInteresQueCubrenLaUltimaPosicion()
        Dim ev = NuevaFlota()
        Dim z = NuevaZona(ev.Vehiculo.cliente_id)
        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = Now, .punto = New punto(-34.5, -58.5)}
        up.InsertUpdate(Db.Conn)
        ' 0.001 degrees of latitude is about 111 m.
        Dim cerca As New punto_interes With {.nombre = "cerca", .radio = 200, .punto = New punto(-34.501, -58.5), .zona_id = z.id}
        ' 0.01 degrees, about 1.1 km, is well beyond the 200 m radius; cerca, 0.001 degrees away,
        ' is about 111 m away and inside it.
        Dim lejos As New punto_interes With {.nombre = "lejos", .radio = 200, .punto = New punto(-34.51, -58.5), .zona_id = z.id}
        ' Same point as the vehicle, but deleted_at is set, so it must be left out.
        Dim borrado As New punto_interes With {.nombre = "borrado", .radio = 200, .punto = New punto(-34.5, -58.5), .zona_id = z.id, .deleted_at = #1/1/2025#}
        For Each p In {cerca, lejos, borrado}
            p.Insert(Db.Conn)
        Next
        ' The record carries only the device id; matching uses the last point stored for that
        ' device.
        Dim h As New historial With {.equipo_vehiculo_id = ev.id}
        Assert.Equal({"cerca"}, punto_interes.FillListByPuntoYRadio(h, Db.Conn).Select(Function(x) x.nombre))
    End Sub

    <Fact>
    Public Sub PuntosDeInteresDeLaSesion()
        Dim ev = NuevaFlota()
        Dim z = NuevaZona(ev.Vehiculo.cliente_id)
        Dim pi As New punto_interes With {.nombre = "Base", .punto = New punto(-34.5, -58.5), .zona_id = z.id}
        pi.Insert(Db.Conn)
        Dim s = ClsVariablesSesion.Instancia
        Try
            ' Setting the session's device makes lstPuntosInteres the points of that device's
            ' client.
            s.EquipoVehiculo = ev
            Assert.Equal({pi.id}, s.lstPuntosInteres.Select(Function(x) x.id))
        Finally
            ' The session is shared, so the device and the computed list are both reset for later
            ' tests.
            s.EquipoVehiculo = Nothing
            s.lstPuntosInteres = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub HojaDeRuta()
        Dim ev = NuevaFlota()
        Dim z = NuevaZona(0)
        Dim pi As New punto_interes With {.nombre = "Parada", .punto = New punto(-34.5, -58.5), .zona_id = z.id}
        pi.Insert(Db.Conn)
        ' The route sheet is tied to the vehicle, not the device assignment.
        Dim hr As New hoja_ruta With {.fecha = #7/1/2025#, .vehiculo_id = ev.vehiculo_id}
        hr.Insert(Db.Conn)
        Dim hp As New hoja_ruta_punto_interes With {.punto_interes_id = pi.id, .hoja_ruta_id = hr.id, .visitado = #7/1/2025 9:30:00 AM#, .orden = 2,
            .tiempo_visita = 15, .hora = #7/1/2025 9:00:00 AM#}
        ' The link is identified by punto_interes_id and hoja_ruta_id; each write shifts orden by
        ' the integer passed in.
        Db.Vinculo(hp, Function() hoja_ruta_punto_interes.FillListByHoja_ruta(hr.id, Db.Conn), Sub(n) hp.orden = 2 + n, "FillByhoja_ruta_punto_interes", "punto_interes_id", "hoja_ruta_id")
        ' Inserted again so the lookups that follow find a link row.
        hp.Insert(Db.Conn)
        Assert.Equal({hr.id}, hoja_ruta_punto_interes.FillListByPunto_interes(pi.id, Db.Conn).Select(Function(x) x.hoja_ruta_id))
        Assert.Equal(#7/1/2025#, hp.Hoja_ruta.fecha)
        Assert.Equal("Parada", hp.Punto_interes.nombre)

        Dim l As New hoja_ruta
        ' Finds the sheet by vehicle and day; only this one exists for the fresh vehicle.
        l.FillByVehiculoFecha(ev.vehiculo_id, #7/1/2025#, Db.Conn)
        Assert.Equal(hr.id, l.id)
        Assert.Equal(ev.Vehiculo.chapa, l.Vehiculo.chapa)
        ' The sheet lists the one point linked to it.
        Assert.Equal({pi.id}, l.lstHojaRutaPuntoInteres.Select(Function(x) x.punto_interes_id))
        Assert.Equal({hr.id}, hoja_ruta.FillListByVehiculo(ev.vehiculo_id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(hoja_ruta.FillList(Db.Conn), Function(x) x.id = hr.id)
        Db.Escrituras(hr, "FillByhoja_ruta", Sub(n) hr.fecha = hr.fecha.AddDays(n))
    End Sub

    <Fact>
    Public Sub AgendaDeRuta()
        Dim ev = NuevaFlota()
        ' Weekday flags are 1 or 0; hora_generacion and the inicio-fin range bound the agenda.
        Dim ar As New agenda_ruta With {.lunes = 1, .martes = 1, .miercoles = 0, .jueves = 1, .viernes = 1, .sabado = 0, .domingo = 1, .turno = "tarde",
            .hora_generacion = 6, .inicio = #1/1/2025#, .fin = #12/31/2025#, .vehiculo_id = ev.vehiculo_id}
        ar.Insert(Db.Conn)
        Dim l As agenda_ruta = Db.Leido(ar, "FillByagenda_ruta")
        Assert.Equal(ev.Vehiculo.chapa, l.Vehiculo.chapa)
        Assert.Equal({ar.id}, agenda_ruta.FillListByVehiculo(ev.vehiculo_id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(agenda_ruta.FillList(Db.Conn), Function(x) x.id = ar.id)

        ' Agenda_ruta resolves from agenda_ruta_id before the link is stored, so turno comes from
        ' ar.
        Dim ap As New agenda_punto With {.agenda_ruta_id = ar.id, .punto_interes_id = 9, .orden = 3}
        Assert.Equal("tarde", ap.Agenda_ruta.turno)
        ' The agenda link is identified by agenda_ruta_id and punto_interes_id, and listed from
        ' the agenda side.
        Db.Vinculo(ap, Function() agenda_punto.FillListByAgenda_ruta(ar.id, Db.Conn), Sub(n) ap.orden = 3 + n, "FillByagenda_punto", "agenda_ruta_id", "punto_interes_id")
        Db.Escrituras(ar, "FillByagenda_ruta", Sub(n) ar.turno = "noche" & n)
    End Sub
End Class
