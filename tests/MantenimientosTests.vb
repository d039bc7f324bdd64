''' <summary>
''' Tests for servicio, servicio_tipovehiculo, mantenimiento, mantenimiento_servicio and
''' mantenimiento_aviso, and for ClsMantenimientos.VerificarMantenimientos, which mails reminders
''' through the fixture's SMTP stub. The reminder tests build a vehicle whose current device reports
''' a distance, add one service per tuple with its aviso date, aviso distance and contact mail, and
''' point the shared session at that device. Each run is checked through the captured messages, each
''' aviso's cantidad_avisos_hechos and the Mantenimientos log file. The session's EquipoVehiculo
''' must be cleared in Finally, because the session instance is shared by every test.
''' </summary>
<Collection("BaseDatos")>
Public Class MantenimientosTests
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    Private Function NuevoServicio(ByVal nombre As String) As servicio
        Dim s As New servicio With {.nombre = nombre}
        s.Insert(Db.Conn)
        Return s
    End Function

    <Fact>
    Public Sub ServicioYServicioTipoVehiculo()
        ' The service name only needs to be readable in the asserts below; each call inserts a new
        ' row.
        Dim s = NuevoServicio("Cambio de aceite")
        Assert.Contains(servicio.FillList(Db.Conn), Function(x) x.id = s.id)
        Dim t As New vehiculo_tipo With {.nombre = "Pickup"}
        t.Insert(Db.Conn)
        ' odometrocambio is given as text and mesescambio as a number.
        Dim st As New servicio_tipovehiculo With {.vehiculo_tipo_id = t.id, .servicio_id = s.id, .odometrocambio = "10000", .mesescambio = 6}
        st.Insert(Db.Conn)
        Dim l As servicio_tipovehiculo = Db.Leido(st, "FillByservicio_tipovehiculo")
        Assert.Equal("Cambio de aceite", l.Servicio.nombre)
        Assert.Equal("Pickup", l.Vehiculo_tipo.nombre)
        ' The service and the vehicle type are both fresh, so each finder returns only this link.
        Assert.Equal({st.id}, servicio_tipovehiculo.FillListByServicio(s.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal({st.id}, servicio_tipovehiculo.FillListByVehiculo_tipo(t.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(servicio_tipovehiculo.FillList(Db.Conn), Function(x) x.id = st.id)
        ' Each write sets the months to a multiple of the integer passed in, so every write stores
        ' a different value.
        Db.Escrituras(st, "FillByservicio_tipovehiculo", Sub(n) st.mesescambio = 6 * n)
        Db.Escrituras(s, "FillByservicio", Sub(n) s.nombre = "Aceite " & n)
    End Sub

    <Fact>
    Public Sub MantenimientoServicioYAviso()
        ' A random plate keeps this vehicle distinct from those of other runs.
        Dim v As New vehiculo With {.marca = "Toyota", .chapa = "MS" & New Random().Next(100000, 999999)}
        v.Insert(Db.Conn)
        Dim m As New mantenimiento With {.fecha = #2/1/2025#, .odometro_servicio = 20000, .observacion = "service", .importe = 1500.5D, .vehiculo_id = v.id}
        m.Insert(Db.Conn)
        Dim s = NuevoServicio("Frenos")
        Dim ms As New mantenimiento_servicio With {.proximo_servicio_f = #8/1/2025#, .proximo_servicio_o = 30000, .aviso_fecha = #7/25/2025#, .aviso_odometro = 29000,
            .mantenimiento_vehiculo_id = m.id, .servicio_id = s.id, .observacion = "pastillas", .precio = 800.25D}
        ' This Insert is given Db.Cerrada instead of Db.Conn; the reads below still find the row.
        ms.Insert(Db.Cerrada)
        Dim c As New contacto With {.nombre = "Taller", .mail = "taller@correo.example"}
        c.Insert(Db.Conn)
        ' The aviso starts at 2 sends, a value the write round-trip below changes.
        Dim a As New mantenimiento_aviso With {.contacto_id = c.id, .mantenimiento_servicio_id = ms.id, .cantidad_avisos_hechos = 2}
        a.Insert(Db.Conn)

        Dim lm As mantenimiento = Db.Leido(m, "FillBymantenimiento")
        Assert.Equal(v.chapa, lm.Vehiculo.chapa)
        ' The maintenance lists exactly the one service added to it.
        Assert.Equal({ms.id}, lm.lstMantenimientoServicio.Select(Function(x) x.id))
        Assert.Equal({m.id}, mantenimiento.FillListByVehiculo(v.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(mantenimiento.FillList(Db.Conn), Function(x) x.id = m.id)

        Dim lms As mantenimiento_servicio = Db.Leido(ms, "FillBymantenimiento_servicio")
        Assert.Equal("Frenos", lms.Servicio.nombre)
        Assert.Equal(m.id, lms.Mantenimiento.id)
        Assert.Equal({a.id}, lms.lstMantenimientoAviso.Select(Function(x) x.id))
        Assert.Equal({ms.id}, mantenimiento_servicio.FillListByMantenimiento(m.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal({ms.id}, mantenimiento_servicio.FillListByServicio(s.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(mantenimiento_servicio.FillList(Db.Conn), Function(x) x.id = ms.id)

        Dim la As mantenimiento_aviso = Db.Leido(a, "FillBymantenimiento_aviso")
        Assert.Equal("pastillas", la.Mantenimiento_servicio.observacion)
        Assert.Equal("Taller", la.Contacto.nombre)
        ' Clone must copy every field, so the clone of the read-back aviso equals the original
        ' object.
        Assert.Equal(BaseDatos.Campos(a), BaseDatos.Campos(la.Clone))
        Assert.Equal({a.id}, mantenimiento_aviso.FillListByMantenimiento_servicio(ms.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal({a.id}, mantenimiento_aviso.FillListByContacto(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(mantenimiento_aviso.FillList(Db.Conn), Function(x) x.id = a.id)

        ' The three objects are written back from the leaf outward: aviso, then service, then
        ' maintenance.
        Db.Escrituras(a, "FillBymantenimiento_aviso", Sub(n) a.cantidad_avisos_hechos = 2 + n)
        Db.Escrituras(ms, "FillBymantenimiento_servicio", Sub(n) ms.precio = 800 + n)
        Db.Escrituras(m, "FillBymantenimiento", Sub(n) m.importe = 1500 + n)
    End Sub

    <Fact>
    Public Sub UltimoRegistroDeCadaServicio()
        Dim v As New vehiculo With {.chapa = "UL" & New Random().Next(100000, 999999)}
        v.Insert(Db.Conn)
        Dim aceite = NuevoServicio("Aceite")
        Dim filtro = NuevoServicio("Filtro")
        Dim ids As New List(Of Integer)
        For Each fecha In {#1/1/2025#, #6/1/2025#}
            Dim m As New mantenimiento With {.fecha = fecha, .vehiculo_id = v.id}
            m.Insert(Db.Conn)
            ' The first maintenance records aceite and filtro, the second only aceite, so ids
            ' holds aceite, filtro, aceite in that order.
            For Each s In If(fecha = #1/1/2025#, {aceite, filtro}, {aceite})
                Dim ms As New mantenimiento_servicio With {.mantenimiento_vehiculo_id = m.id, .servicio_id = s.id}
                ms.Insert(Db.Conn)
                ids.Add(ms.id)
            Next
        Next
        ' ids: aceite and filtro in January, aceite again in June.
        Assert.Equal({ids(1), ids(2)}, mantenimiento_servicio.FillListByUltimoManServ(v.id, Db.Conn).Select(Function(x) x.id).OrderBy(Function(x) x))
        ' The vehicle's lstMantenimientoServicio must give the same latest-per-service pair as
        ' FillListByUltimoManServ: filtro from the first maintenance and aceite from the second.
        Assert.Equal({ids(1), ids(2)}, CType(Db.Leido(v, "FillByvehiculo"), vehiculo).lstMantenimientoServicio.Select(Function(x) x.id).OrderBy(Function(x) x))
    End Sub

    ''' <summary>
    ''' A vehicle whose current device reads 15000 m, with a service for each name given, each with
    ''' an aviso to a contact of that mail. Returns the services by name.
    ''' </summary>
    Private Function VehiculoConServicios(ByVal ParamArray servicios() As Tuple(Of String, Date, Integer, String)) As Dictionary(Of String, mantenimiento_servicio)
        ' Tuple items are, in order, the service name, aviso date, aviso distance and contact
        ' mail; names must be unique because they key the result.
        Dim v As New vehiculo With {.marca = "Renault", .chapa = "VM" & New Random().Next(100000, 999999)}
        v.Insert(Db.Conn)
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .fechaalta = #1/1/2025#}
        ev.Insert(Db.Conn)
        ' distancia is stored in metres; 15000 shows up as 15 in the reminder body.
        Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = Now, .punto = New punto(-34.5, -58.5), .distancia = 15000}
        up.InsertUpdate(Db.Conn)
        Dim m As New mantenimiento With {.fecha = #1/1/2025#, .vehiculo_id = v.id}
        m.Insert(Db.Conn)
        Dim r As New Dictionary(Of String, mantenimiento_servicio)
        For Each s In servicios
            ' Every service gets the same next-service date and distance, so the body checks in
            ' the tests hold whichever message comes first.
            Dim ms As New mantenimiento_servicio With {.mantenimiento_vehiculo_id = m.id, .servicio_id = NuevoServicio(s.Item1).id, .aviso_fecha = s.Item2,
                .aviso_odometro = s.Item3, .proximo_servicio_f = #12/1/2030#, .proximo_servicio_o = 40000}
            ms.Insert(Db.Conn)
            Dim c As New contacto With {.nombre = s.Item1, .mail = s.Item4}
            c.Insert(Db.Conn)
            Dim a As New mantenimiento_aviso With {.contacto_id = c.id, .mantenimiento_servicio_id = ms.id}
            a.Insert(Db.Conn)
            r.Add(s.Item1, ms)
        Next
        ' Drops the cached vehicle list so the vehicle just created can be found.
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        ' The session's device is what VerificarMantenimientos receives; callers must clear it
        ' afterwards.
        ClsVariablesSesion.Instancia.EquipoVehiculo = ev
        Return r
    End Function

    Private Function Avisos(ByVal ms As mantenimiento_servicio) As Integer
        ' Single fails if the service has no aviso or more than one, so each service is expected
        ' to have exactly one.
        Return mantenimiento_aviso.FillListByMantenimiento_servicio(ms.id, Db.Conn).Single.cantidad_avisos_hechos
    End Function

    <Fact>
    Public Sub VerificarMantenimientosAvisaUnaVezLosServiciosVencidos()
        ' Clears captured messages so only this run's mails are counted.
        Db.Smtp.Vaciar()
        ' cubiertas has its aviso date yesterday and correa a date long past, so both are due.
        ' bujias's date is 30 days ahead, and it is expected not to be mailed.
        Dim s = VehiculoConServicios(Tuple.Create("cubiertas", Today.AddDays(-1), 0, "a@correo.example"),
                                     Tuple.Create("correa", #1/1/1900#, 10, "b@correo.example"),
                                     Tuple.Create("bujias", Today.AddDays(30), 20, "c@correo.example"))
        Try
            ClsMantenimientos.VerificarMantenimientos(ClsVariablesSesion.Instancia)
            Dim mensajes = Db.Smtp.Mensajes
            ' One message per due service, subject in upper case; sorted because sending order is
            ' not asserted.
            Assert.Equal({"[SERVICIO] (CORREA)", "[SERVICIO] (CUBIERTAS)"}, mensajes.Select(Function(x) BaseDatos.Asunto(x)).OrderBy(Function(x) x))
            ' Each message goes only to the mail of the contact linked to that service.
            Assert.Equal({"a@correo.example"}, mensajes.Single(Function(x) BaseDatos.Asunto(x).Contains("CUBIERTAS")).Para)
            Dim cuerpo = BaseDatos.Cuerpo(mensajes.First)
            ' CStr formats the next-service date with the current culture, as the body is expected
            ' to. 15000 m shows as 15 km.
            For Each texto In {"PROXIMO SERVICIO FECHA: " & CStr(#12/1/2030#), "PROXIMO SERVICIO KM.: 40000", "kM. ACTUAL: 15"}
                Assert.Contains(texto, cuerpo)
            Next
            ' Sending raises the sent count of each mailed aviso to 1; bujias stays at 0.
            Assert.Equal({1, 1, 0}, {Avisos(s("cubiertas")), Avisos(s("correa")), Avisos(s("bujias"))})

            Db.Smtp.Vaciar()
            ' A second run right after must send nothing, so a service already warned is not
            ' warned again.
            ClsMantenimientos.VerificarMantenimientos(ClsVariablesSesion.Instancia)
            Assert.Empty(Db.Smtp.Mensajes)
        Finally
            ClsVariablesSesion.Instancia.EquipoVehiculo = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UnServicioSinMailSeRegistraYLosDemasSeAvisan()
        Db.Smtp.Vaciar()
        ' Path of the Mantenimientos log file, read before and after to see that the run wrote to
        ' it.
        Dim log = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "AlreroLogs", " Mantenimientos.txt")
        Dim antes = If(IO.File.Exists(log), IO.File.ReadAllLines(log).Length, 0)
        ' Both services are long overdue, but aceite's contact has an empty mail.
        Dim s = VehiculoConServicios(Tuple.Create("aceite", #1/1/1900#, 5, ""), Tuple.Create("filtro", #1/1/1900#, 5, "d@correo.example"))
        Try
            ClsMantenimientos.VerificarMantenimientos(ClsVariablesSesion.Instancia)
            ' Only filtro is mailed; the service without a mail does not stop the others.
            Assert.Equal({"[SERVICIO] (FILTRO)"}, Db.Smtp.Mensajes.Select(Function(x) BaseDatos.Asunto(x)))
            ' aceite's count stays 0, so it will be tried again on a later run.
            Assert.Equal({0, 1}, {Avisos(s("aceite")), Avisos(s("filtro"))})
            ' The skipped service left at least one new line in the log.
            Assert.True(IO.File.ReadAllLines(log).Length > antes)
        Finally
            ClsVariablesSesion.Instancia.EquipoVehiculo = Nothing
        End Try
    End Sub
End Class
