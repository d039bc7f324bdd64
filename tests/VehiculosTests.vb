''' <summary>
''' Tests the vehicle, device, chip, icon, command and user-vehicle record classes against the
''' database shared by the "BaseDatos" collection. Three helpers insert a vehiculo, an
''' equipo_vehiculo assignment for it, and a chip on an assignment, and most tests build on them.
''' Rows are read back through Db.Leido with the name of a FillBy method, and the tests assert
''' related objects, lists and the computed v-prefixed properties. Many tests end with
''' Db.Escrituras, which gets a lambda that changes one field for a given n. ClsEnumerados list
''' caches are set to Nothing after inserts that later lookups must see.
''' </summary>
<Collection("BaseDatos")>
Public Class VehiculosTests
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' The plate is "AA" plus a random number from 100000 to 999999, so calls get different plates
    ''' except by chance. The cliente_id of 0 means no client unless the caller passes one.
    ''' </summary>
    Private Function NuevoVehiculo(Optional ByVal cliente_id As Integer = 0) As vehiculo
        Dim v As New vehiculo With {.marca = "Iveco", .chapa = "AA" & New Random().Next(100000, 999999), .tipo_vehiculo = "camion",
            .color = "blanco", .combustible = "gasoil", .cliente_id = cliente_id, .odometro = 1000, .codigo = "C-9"}
        v.Insert(Db.Conn)
        Return v
    End Function

    ''' <summary>
    ''' The default end date #1/1/1900# is what later assertions treat as an assignment that is
    ''' still open. For example, an equipo whose newest assignment keeps this default is not
    ''' vEquipoHabilitado. The serie is derived from the plate, so it differs between vehicles.
    ''' </summary>
    Private Function NuevoEquipoVehiculo(ByVal v As vehiculo, ByVal alta As Date, Optional ByVal baja As Date = #1/1/1900#, Optional ByVal equipo_id As Integer = 0) As equipo_vehiculo
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .equipo_id = equipo_id, .fechaalta = alta, .fechabaja = baja, .serie = "S-" & v.chapa}
        ev.Insert(Db.Conn)
        Return ev
    End Function

    ''' <summary>
    ''' The phone number is "341555" followed by the assignment id, which VistasDelVehiculo later
    ''' expects back from vTelefono. The chip cache is set to Nothing after the insert so that chip
    ''' lookups see the new row.
    ''' </summary>
    Private Function NuevoChip(ByVal equipo_vehiculo_id As Integer, Optional ByVal imei As String = Nothing) As chip
        Dim c As New chip With {.imei = If(imei, "IMEI" & New Random().Next(100000, 999999)), .empresa = "Claro", .numero = "341555" & equipo_vehiculo_id,
            .servicio = "datos", .costo_fijo = 12.5D, .costo_variable = 0.75D, .equipo_vehiculo_id = equipo_vehiculo_id}
        c.Insert(Db.Conn)
        ClsEnumerados.Instancia.lstChip = Nothing
        Return c
    End Function

    <Fact>
    Public Sub VehiculoEscrituras()
        ' Builds a fresh client, driver and vehicle type so that each list and FillListBy query
        ' below can be expected to return exactly the one vehicle created here.
        Dim entidadCliente As New entidad With {.nya = "Camiones SA", .activo = 1}
        entidadCliente.Insert(Db.Conn)
        Dim c As New cliente With {.entidad_id = entidadCliente.id}
        c.InsertUpdate(Db.Conn)
        Dim cond As New conductor With {.nombre = "Oscar"}
        cond.Insert(Db.Conn)
        Dim tipo As New vehiculo_tipo With {.nombre = "Camion", .imagen = "camion.png"}
        tipo.Insert(Db.Conn)
        ' The vehicle-type cache is set to Nothing so that Vehiculo_tipo and vVehiculoTipo can
        ' find the type inserted just above.
        ClsEnumerados.Instancia.lstVehiculoTipo = Nothing

        Dim v As New vehiculo With {.marca = "Scania", .chapa = "AB" & tipo.id, .tipo_vehiculo = "camion", .color = "azul", .combustible = "gasoil",
            .cliente_id = c.id, .vehiculo_tipo_id = tipo.id, .odometro = 5000, .conductor_id = cond.id, .codigo = "S-1"}
        v.Insert(Db.Conn)
        Dim ev = NuevoEquipoVehiculo(v, Today.AddDays(-3))
        Dim m As New mantenimiento With {.fecha = Today, .vehiculo_id = v.id}
        m.Insert(Db.Conn)
        Dim ms As New mantenimiento_servicio With {.mantenimiento_vehiculo_id = m.id, .servicio_id = 1}
        ms.Insert(Db.Conn)

        ' The vehicle is read back through FillByvehiculo, so the related objects and lists below
        ' are loaded from the database and are not taken from the in-memory object.
        Dim l As vehiculo = Db.Leido(v, "FillByvehiculo")
        Assert.Equal("Camiones SA", l.Cliente.nya)
        Assert.Equal("Camiones SA", l.vNombreCliente)
        Assert.Equal("Oscar", l.Conductor.nombre)
        Assert.Equal("Oscar", l.vConductor)
        Assert.Equal("Camion", l.Vehiculo_tipo.nombre)
        Assert.Equal("Camion", l.vVehiculoTipo)
        ' Each child list holds exactly one id, because the assignment, maintenance and service
        ' rows were all created for this new vehicle only.
        Assert.Equal({ev.id}, l.lstEquipoVehiculo.Select(Function(x) x.id))
        Assert.Equal({m.id}, l.lstMantenimiento.Select(Function(x) x.id))
        Assert.Equal({ms.id}, l.lstMantenimientoServicio.Select(Function(x) x.id))
        Assert.Equal({v.id}, vehiculo.FillListByCliente(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal({v.id}, vehiculo.FillListByVehiculo_tipo(tipo.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(vehiculo.FillList(Db.Conn), Function(x) x.id = v.id)
        Db.Escrituras(v, "FillByvehiculo", Sub(n) v.color = "gris " & n)
    End Sub

    <Fact>
    Public Sub VistasDelVehiculo()
        Dim v = NuevoVehiculo()
        Dim ev = NuevoEquipoVehiculo(v, Today.AddDays(-2))
        NuevoChip(ev.id, "IMEI-VISTA-" & ev.id)
        ' vUbicacion and vEstado must come from this last-point row of the vehicle's current
        ' assignment. vEstado is expected to equal the point's fechahora.
        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = #4/4/2025 10:20:30 AM#, .punto = New punto(-32.95, -60.65), .ubicacion = "Cordoba 1200, Rosario"}
        up.InsertUpdate(Db.Conn)
        Dim l As vehiculo = Db.Leido(v, "FillByvehiculo")
        Assert.Equal("IMEI-VISTA-" & ev.id, l.vImei)
        Assert.Equal("341555" & ev.id, l.vTelefono)
        Assert.Equal("Cordoba 1200, Rosario", l.vUbicacion)
        Assert.Equal(#4/4/2025 10:20:30 AM#, l.vEstado)
    End Sub

    <Fact>
    Public Sub EquipoVehiculoActualEsElVigenteEnLaFechaDelServidor()
        Dim v = NuevoVehiculo()
        ' The server date from ClsMain.FechaHoy is used, not the local Today. Three assignments
        ' are made: one ended ten days ago, one starts in three days, and one started five days
        ' ago with the open default end. Only the last of these covers today.
        Dim hoy = ClsMain.FechaHoy
        NuevoEquipoVehiculo(v, hoy.AddDays(-30), hoy.AddDays(-10))
        NuevoEquipoVehiculo(v, hoy.AddDays(3))
        Dim vigente = NuevoEquipoVehiculo(v, hoy.AddDays(-5))
        Dim l As vehiculo = Db.Leido(v, "FillByvehiculo")
        Assert.Equal(vigente.id, l.vEquipoVehiculoActual.id)
        ' A vehicle with no assignment gets an equipo_vehiculo with id 0 and an empty telephone,
        ' not Nothing.
        Dim sinEquipo As vehiculo = Db.Leido(NuevoVehiculo(), "FillByvehiculo")
        Assert.Equal(0, sinEquipo.vEquipoVehiculoActual.id)
        Assert.Equal("", sinEquipo.vTelefono)
    End Sub

    <Fact>
    Public Sub KilometrosEntreDosFechas()
        Dim v = NuevoVehiculo()
        Dim ev = NuevoEquipoVehiculo(v, #1/1/2025#)
        ' The distancia values are cumulative, as strings. For the range 3/2 to 3/4, only the 3/2
        ' (90000) and 3/3 (250500) points fall inside, and (250500 − 90000) / 1000 = 160.5. The
        ' April range has no points, so the result is 0.
        For Each p In {New With {.f = #3/1/2025 8:00:00 AM#, .d = "5000"}, New With {.f = #3/2/2025 8:00:00 AM#, .d = "90000"},
                       New With {.f = #3/3/2025 8:00:00 AM#, .d = "250500"}, New With {.f = #3/9/2025 8:00:00 AM#, .d = "999999"}}
            Dim h As New historial With {.equipo_vehiculo_id = ev.id, .fechahora = p.f, .distancia = p.d, .punto = New punto(-34.6, -58.4)}
            h.Insert(Db.Conn)
        Next
        Assert.Equal(160.5D, vehiculo.Kilometers(v.id, #3/2/2025#, #3/4/2025#, Db.Conn))
        Assert.Equal(0D, vehiculo.Kilometers(v.id, #4/1/2025#, #4/30/2025#, Db.Conn))
    End Sub

    <Fact>
    Public Sub VehiculoTipoEIcono()
        Dim t As New vehiculo_tipo With {.nombre = "Utilitario", .imagen = "util.png"}
        t.Insert(Db.Cerrada)
        Assert.Contains(vehiculo_tipo.FillList(Db.Conn), Function(x) x.id = t.id)
        Db.Escrituras(t, "FillByvehiculo_tipo", Sub(n) t.imagen = "util" & n & ".png")
        Dim i As New icono With {.nombre = "flecha", .grados = 90, .tamano = "32x32"}
        i.Insert(Db.Conn)
        Assert.Contains(icono.FillList(Db.Conn), Function(x) x.id = i.id)
        Db.Escrituras(i, "FillByicono", Sub(n) i.grados = 90 * n)
    End Sub

    <Fact>
    Public Sub VehiculoIcono()
        Dim v = NuevoVehiculo()
        Dim i As New icono With {.nombre = "camion"}
        i.Insert(Db.Conn)
        Dim vi As New vehiculo_icono With {.icono_id = i.id, .vehiculo_id = v.id}
        vi.Insert(Db.Conn)
        Assert.Equal({v.id}, vehiculo_icono.FillListByIcono(i.id, Db.Conn).Select(Function(x) x.vehiculo_id))
        ' Single fails the test if the vehicle has anything other than exactly one icon link.
        Dim l = vehiculo_icono.FillListByVehiculo(v.id, Db.Conn).Single
        Assert.Equal(i.id, l.icono_id)
        Assert.Equal(v.chapa, l.Vehiculo.chapa)
        Assert.Contains(vehiculo_icono.FillList(Db.Conn), Function(x) x.vehiculo_id = v.id)
        ' Both columns are the key, so Update and InsertUpdate leave the row as it is.
        Assert.True(vi.Update(Db.Cerrada))
        vi.InsertUpdate(Db.Cerrada)
        ' The row is fetched by both key columns, and every field must equal vi after the Update
        ' and InsertUpdate calls.
        Assert.Equal(BaseDatos.Campos(vi), BaseDatos.Campos(Db.LeidoPorClave(vi, "FillByvehiculo_icono", "icono_id", "vehiculo_id")))
        vi.Delete(Db.Cerrada)
        Assert.Empty(vehiculo_icono.FillListByVehiculo(v.id, Db.Conn))
    End Sub

    <Fact>
    Public Sub EquipoEscrituras()
        Dim e As New equipo With {.descripcion = "Tracker", .marca = "Generica", .modelo = "T2", .tipo = "gps"}
        e.Insert(Db.Cerrada)
        Dim v = NuevoVehiculo()
        ' The named argument skips baja, so this assignment keeps the open default end date.
        Dim ev = NuevoEquipoVehiculo(v, #1/1/2025#, equipo_id:=e.id)
        ' The assignment cache is set to Nothing so that l.lstEquipoVehiculo includes the
        ' assignment just inserted.
        ClsEnumerados.Instancia.lstEquipoVehiculo = Nothing
        Dim l As equipo = Db.Leido(e, "FillByequipo")
        Assert.Equal({ev.id}, l.lstEquipoVehiculo.Select(Function(x) x.id))
        Assert.Contains(equipo.FillList(Db.Conn), Function(x) x.id = e.id)
        Db.Escrituras(e, "FillByequipo", Sub(n) e.modelo = "T" & n)
    End Sub

    <Fact>
    Public Sub EquipoHabilitadoCuandoTodasSusAsignacionesTerminaron()
        Dim v = NuevoVehiculo()
        Dim libre As New equipo With {.descripcion = "libre"}
        libre.Insert(Db.Conn)
        NuevoEquipoVehiculo(v, #1/1/2024#, #6/1/2024#, libre.id)
        Dim ocupado As New equipo With {.descripcion = "ocupado"}
        ocupado.Insert(Db.Conn)
        NuevoEquipoVehiculo(v, #1/1/2024#, #6/1/2024#, ocupado.id)
        NuevoEquipoVehiculo(v, #6/2/2024#, equipo_id:=ocupado.id)
        Dim nuevo As New equipo With {.descripcion = "nuevo"}
        nuevo.Insert(Db.Conn)
        ClsEnumerados.Instancia.lstEquipoVehiculo = Nothing
        Assert.True(CType(Db.Leido(libre, "FillByequipo"), equipo).vEquipoHabilitado)
        Assert.False(CType(Db.Leido(ocupado, "FillByequipo"), equipo).vEquipoHabilitado)
        Assert.False(CType(Db.Leido(nuevo, "FillByequipo"), equipo).vEquipoHabilitado)
    End Sub

    <Fact>
    Public Sub EquipoVehiculoEscrituras()
        Dim e As New equipo With {.descripcion = "Tracker X", .marca = "Marca X"}
        e.Insert(Db.Conn)
        Dim v = NuevoVehiculo()
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        ' A full assignment with explicit dates, interval and consumption, so the Escrituras step
        ' at the end has a non-default intervalo to change.
        Dim ev As New equipo_vehiculo With {.fechaalta = #2/1/2025#, .fechabaja = #2/1/2026#, .serie = "SER-1", .intervalo = 30, .consumo = 12, .vehiculo_id = v.id, .equipo_id = e.id}
        ev.Insert(Db.Conn)
        Dim c = NuevoChip(ev.id)
        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = #5/5/2025#, .punto = New punto(-31.4, -64.2), .ubicacion = "Cordoba"}
        up.InsertUpdate(Db.Conn)

        Dim l As equipo_vehiculo = Db.Leido(ev, "FillByequipo_vehiculo")
        Assert.Equal("Tracker X", l.Equipo.descripcion)
        Assert.Equal("Tracker X", l.vDescripcion)
        Assert.Equal("Marca X", l.vMarca)
        Assert.Equal(v.chapa, l.Vehiculo.chapa)
        Assert.Equal(c.id, l.Chip.id)
        Assert.Equal({c.id}, l.lstChip.Select(Function(x) x.id))
        Assert.Equal("Claro", l.vChipEmpresa)
        Assert.Equal(c.numero, l.vChipNumero)
        Assert.Equal("Cordoba", l.UltimoPunto.ubicacion)
        Assert.Equal({ev.id}, equipo_vehiculo.FillListByEquipo(e.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal({ev.id}, equipo_vehiculo.FillListByVehiculo(v.id, Db.Conn).Select(Function(x) x.id))
        Dim porImei As New equipo_vehiculo
        ' The assignment is found through its chip's imei, which links the chip table back to
        ' equipo_vehiculo.
        porImei.FillByImei(c.imei, Db.Conn)
        Assert.Equal(ev.id, porImei.id)
        Assert.Contains(equipo_vehiculo.FillList(Db.Conn), Function(x) x.id = ev.id)
        Db.Escrituras(ev, "FillByequipo_vehiculo", Sub(n) ev.intervalo = 30 * n)
    End Sub

    <Fact>
    Public Sub ChipEscrituras()
        Dim v = NuevoVehiculo()
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        Dim ev = NuevoEquipoVehiculo(v, #1/1/2025#)
        Dim c = NuevoChip(ev.id)
        Dim l As New chip
        ' Looking up by MDID with the imei must return a chip whose fields all equal the inserted
        ' one.
        l.FillByMDID(c.imei, Db.Conn)
        Assert.Equal(BaseDatos.Campos(c), BaseDatos.Campos(l))
        l = New chip
        l.FillByEquipoVehiculo(ev.id, Db.Conn)
        Assert.Equal(c.id, l.id)
        Assert.Equal(ev.serie, l.Equipo_vehiculo.serie)
        ' vImeiVehiculo is built as imei, " - ", the vehicle's marca ("Iveco" from NuevoVehiculo),
        ' a space, and the plate.
        Assert.Equal(c.imei & " - Iveco " & v.chapa, l.vImeiVehiculo)
        Assert.Equal({c.id}, chip.FillListByEquipo_vehiculo(ev.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(chip.FillList(Db.Conn), Function(x) x.id = c.id)
        Db.Escrituras(c, "FillBychip", Sub(n) c.costo_variable = 0.25D * n)
    End Sub

    <Fact>
    Public Sub ChipsDisponiblesYActivos()
        Dim v = NuevoVehiculo()
        ' There are three chips: one on an open assignment, one on an assignment that ended on
        ' 2/1/2024, and one with equipo_vehiculo_id 0. Only the first counts as active, and the
        ' other two are the available ones.
        Dim activo = NuevoChip(NuevoEquipoVehiculo(v, #1/1/2025#).id)
        Dim deBaja = NuevoChip(NuevoEquipoVehiculo(v, #1/1/2024#, #2/1/2024#).id)
        Dim suelto = NuevoChip(0)
        Dim disponibles = chip.FillListDisponibles(Db.Conn).Select(Function(x) x.id).ToList
        Dim activos = chip.FillListActivos(Db.Conn).Select(Function(x) x.id).ToList
        Assert.Equal({False, True, True}, {disponibles.Contains(activo.id), disponibles.Contains(deBaja.id), disponibles.Contains(suelto.id)})
        Assert.Equal({True, False, False}, {activos.Contains(activo.id), activos.Contains(deBaja.id), activos.Contains(suelto.id)})
    End Sub

    <Fact>
    Public Sub EquipoComandos()
        Dim e As New equipo With {.descripcion = "Con comandos"}
        e.Insert(Db.Conn)
        ' fechahora is a string, here the text form of a Date, while procesado is a Date. The
        ' later test stores fechahora as "2025-03-01".
        Dim o As New equipo_comandos With {.fechahora = #3/1/2025 10:00:00 AM#.ToString, .comandos = "REBOOT", .procesado = #3/1/2025 10:05:00 AM#, .equipo_id = e.id}
        o.Insert(Db.Conn)
        Assert.Equal("Con comandos", CType(Db.Leido(o, "FillByequipo_comandos"), equipo_comandos).Equipo.descripcion)
        Assert.Equal({o.id}, equipo_comandos.FillListByEquipo(e.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(equipo_comandos.FillList(Db.Conn), Function(x) x.id = o.id)
        Db.Escrituras(o, "FillByequipo_comandos", Sub(n) o.comandos = "GETPOS " & n)
    End Sub

    <Fact>
    Public Sub ComandosSinProcesarDelEquipo()
        Dim e As New equipo With {.descripcion = "Cola"}
        e.Insert(Db.Conn)
        Dim otro As New equipo With {.descripcion = "Otro"}
        otro.Insert(Db.Conn)
        ' Only pendiente should be returned. hecho has a procesado value and ajeno belongs to the
        ' other device, so each is excluded for a different reason.
        Dim pendiente As New equipo_comandos With {.fechahora = "2025-03-01", .comandos = "A", .equipo_id = e.id}
        pendiente.Insert(Db.Conn)
        Dim hecho As New equipo_comandos With {.fechahora = "2025-03-01", .comandos = "B", .procesado = Now, .equipo_id = e.id}
        hecho.Insert(Db.Conn)
        Dim ajeno As New equipo_comandos With {.fechahora = "2025-03-01", .comandos = "C", .equipo_id = otro.id}
        ajeno.Insert(Db.Conn)
        Assert.Equal({pendiente.id}, equipo_comandos.FillListByEquipoSinProcesar(e.id, Db.Conn).Select(Function(x) x.id))
    End Sub

    <Fact>
    Public Sub UsuarioVehiculo()
        Dim v = NuevoVehiculo()
        ' The username includes the vehicle id, so it differs between runs. CInt narrows u.id to
        ' the Integer usuario_id.
        Dim u As New sf_guard_user With {.username = "uv" & v.id, .created_at = Now, .updated_at = Now}
        u.Insert(Db.Conn)
        Dim o As New usuario_vehiculo With {.vehiculo_id = v.id, .usuario_id = CInt(u.id)}
        o.Insert(Db.Conn)
        Dim l As usuario_vehiculo = Db.Leido(o, "FillByusuario_vehiculo")
        Assert.Equal(v.chapa, l.Vehiculo.chapa)
        Assert.Equal("uv" & v.id, l.Usuario.username)
        Assert.Equal({o.id}, usuario_vehiculo.FillListByUsuario(CInt(u.id), Db.Conn).Select(Function(x) x.id))
        Assert.Contains(usuario_vehiculo.FillList(Db.Conn), Function(x) x.id = o.id)
        ' Each Escrituras step changes the vehicle link to v.id + n.
        Db.Escrituras(o, "FillByusuario_vehiculo", Sub(n) o.vehiculo_id = v.id + n)
    End Sub
End Class
