<Collection("BaseDatos")>
Public Class AlarmasTests
    ''' <summary>
    ''' Given by xUnit through the "BaseDatos" collection, so every test class in that collection
    ''' shares one instance, one session connection and one SMTP server.
    ''' </summary>
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    Private Function NuevoContacto(ByVal mail As String) As contacto
        ' The name is built from the mail, so each contact stays apart even when several are made
        ' in one call.
        Dim c As New contacto With {.nombre = "Contacto " & mail, .mail = mail}
        ' The tests rely on Insert filling id, which is then used as the foreign key.
        c.Insert(Db.Conn)
        Return c
    End Function

    ''' <summary>
    ''' An alarm of a vehicle (Fiat AB123CD) with the characteristic "exceso de velocidad", an alerta
    ''' for each mail and a history row at 123456 m.
    ''' </summary>
    Private Function AlarmaDisparada(ByVal ParamArray mails() As String) As alarma_historial
        Dim v As New vehiculo With {.marca = "Fiat", .chapa = "AB123CD"}
        v.Insert(Db.Conn)
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .fechaalta = #1/1/2025#}
        ev.Insert(Db.Conn)
        ' Cleared after the vehicle insert, so anything it held was built before this vehicle
        ' existed.
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        Dim c As New caracteristica With {.nombre = "exceso de velocidad", .evento_d = 1, .evento_h = 2}
        c.Insert(Db.Conn)
        Dim a As New alarma With {.descripcion = "Velocidad maxima", .mensaje = "Supero 100 km/h", .activo = 1, .equipo_vehiculo_id = ev.id, .caracteristica_id = c.id}
        a.Insert(Db.Conn)
        For Each mail In mails
            Dim al As New alerta With {.mail = 1, .contacto_id = NuevoContacto(mail).id, .alarma_id = a.id}
            al.Insert(Db.Conn)
        Next
        ' These values are checked elsewhere: 123456 m shows as "Odometro:123.46 Km." in the mail
        ' and matches the odometer search, and the time 10:11:12 sits between the two search
        ' starts, 10:00 and 10:30.
        Dim ah As New alarma_historial With {.fechahora = #3/4/2025 10:11:12 AM#, .punto = New punto(-34.5, -58.25), .velocidad = 120, .curso = 90,
            .ubicacion = "Ruta 2 km 100", .distancia = 123456, .alarma_id = a.id}
        ah.Insert(Db.Conn)
        Return ah
    End Function

    <Fact>
    Public Sub EnviarAlarmaMandaUnMailALosContactos()
        ' The server and its message list outlive each test, so earlier mails are dropped first.
        Db.Smtp.Vaciar()
        Dim ah = AlarmaDisparada("uno@correo.example", "dos@correo.example")
        ah.Alarma.asuntoExtra = "Ruta 2"
        ah.Alarma.detalleExtra = "120 km/h"
        Assert.True(New enviarEmails(ClsVariablesSesion.Instancia).EnviarAlarma(ah))
        ' Single: both contacts of one alarm go in one message, with the recipients in the order
        ' their alertas were inserted.
        Dim m = Db.Smtp.Mensajes.Single
        Assert.Equal({"uno@correo.example", "dos@correo.example"}, m.Para)
        ' The subject is the characteristic's name in upper case inside the brackets, followed by
        ' asuntoExtra; Asunto decodes the encoded words of the header first.
        Assert.Equal("[ALERTA - EXCESO DE VELOCIDAD] Ruta 2", BaseDatos.Asunto(m))
        Dim cuerpo = BaseDatos.Cuerpo(m)
        ' Odometro is distancia in km with two decimals: 123456 / 1000 = 123.456, shown as 123.46;
        ' the map link carries the point's lat and lng.
        For Each texto In {"Vehiculo: Fiat - Patente: AB123CD", "Descripcion: Velocidad maxima", "Mensaje: Supero 100 km/h", "Detalle: 120 km/h",
                           "Odometro:123.46 Km.", "Lugar:Ruta 2 km 100", "https://maps.google.com.ar/maps?q=-34.5,-58.25"}
            Assert.Contains(texto, cuerpo)
        Next
    End Sub

    <Fact>
    Public Sub EnviarAlarmaConCopiaALasAlertasDeLaSesion()
        Db.Smtp.Vaciar()
        ' A session of its own, so the shared Instancia keeps its cc settings for the other tests.
        Dim s As New ClsVariablesSesion With {.isccalertas = True, .ccalertas = New List(Of String) From {"cc1@correo.example", "cc2@correo.example"}}
        Dim ah = AlarmaDisparada("tres@correo.example")
        Assert.True(New enviarEmails(s).EnviarAlarma(ah))
        ' Two messages in send order: one to the contact, then one with both cc addresses as its
        ' recipients.
        Assert.Equal({"tres@correo.example", "cc1@correo.example,cc2@correo.example"}, Db.Smtp.Mensajes.Select(Function(x) String.Join(",", x.Para)))
    End Sub

    <Fact>
    Public Sub EnviarAlarmaConUnContactoSinMailNoManda()
        Db.Smtp.Vaciar()
        ' One contact with an empty mail makes the whole send fail, so even the valid address gets
        ' nothing.
        Dim ah = AlarmaDisparada("cuatro@correo.example", "")
        Assert.False(New enviarEmails(ClsVariablesSesion.Instancia).EnviarAlarma(ah))
        Assert.Empty(Db.Smtp.Mensajes)
    End Sub

    <Fact>
    Public Sub EnviarAlarmaConElLoginRechazadoDaFalse()
        Dim ah = AlarmaDisparada("nueve@correo.example")
        Db.Smtp.Vaciar()
        Db.Smtp.RechazarLogin = True
        Try
            Assert.False(New enviarEmails(ClsVariablesSesion.Instancia).EnviarAlarma(ah))
        Finally
            ' Reset in Finally because the server is shared; left set, every later mail test would
            ' fail.
            Db.Smtp.RechazarLogin = False
        End Try
        Assert.Empty(Db.Smtp.Mensajes)
    End Sub

    <Fact>
    Public Sub AlarmaEscrituras()
        Dim ah = AlarmaDisparada("cinco@correo.example")
        Dim a As alarma = ah.Alarma
        ' Fields left unset by the insert are given values, so the read-back in Escrituras
        ' compares them too.
        a.nro_evento = 7 : a.procesado = #3/4/2025 10:12:00 AM# : a.valor = 100.5D
        a.Update(Db.Conn)
        Dim az As New alarma_zona With {.numero = 1, .nombre = "zona", .dias_laboral = "lunes", .alarma_id = a.id}
        az.Insert(Db.Conn)
        Dim ac As New alarma_caracteristica With {.alarma_id = a.id, .caracteristica_id = a.caracteristica_id, .valor = 100, .opcion = "max"}
        ac.Insert(Db.Conn)
        Dim ad As New alarma_detenido With {.timer_encendido = 5, .alarma_id = a.id}
        ad.Insert(Db.Conn)
        Dim g As New geofence With {.punto = New punto(-34.5, -58.5), .radio = 300, .alarma_id = a.id}
        g.Insert(Db.Conn)

        ' A fresh object filled by id, so each navigation below goes through what was read back
        ' and not through the inserted object.
        Dim l As alarma = Db.Leido(a, "FillByalarma")
        Assert.Equal("AB123CD", l.Equipo_vehiculo(Db.Conn).Vehiculo.chapa)
        Assert.Equal("exceso de velocidad", l.Caracteristica.nombre)
        Assert.Equal(az.id, l.alarma_zona.id)
        Assert.Equal(ac.id, l.AlarmaCaracteristica.id)
        Assert.Equal({ad.id}, l.lstAlarmaDetenido.Select(Function(x) x.id))
        Assert.Equal({"cinco@correo.example"}, l.lstAlerta.Select(Function(x) x.Contacto.mail))
        Assert.Equal({g.id}, l.lstGeofence.Select(Function(x) x.id))
        ' Exact, since AlarmaDisparada makes a new equipo_vehiculo on each call.
        Assert.Equal({a.id}, alarma.FillListByEquipo_vehiculo(a.equipo_vehiculo_id, Db.Conn).Select(Function(x) x.id))
        ' Cambiar turns the message into "Supero 1", then "Supero 2".
        Db.Escrituras(a, "FillByalarma", Sub(n) a.mensaje = "Supero " & n)
    End Sub

    <Fact>
    Public Sub LasAlarmasInactivasQuedanAfuera()
        ' With no mails there is no alerta, only the vehicle, alarm and history row.
        Dim activa = AlarmaDisparada().Alarma
        ' It shares the vehicle, so the by-vehicle list below shows that activo = 0 filters it
        ' out, not the vehicle id.
        Dim inactiva As New alarma With {.descripcion = "apagada", .activo = 0, .equipo_vehiculo_id = activa.equipo_vehiculo_id}
        inactiva.Insert(Db.Conn)
        Dim ids = alarma.FillList(Db.Conn).Select(Function(x) x.id).ToList
        Assert.Contains(activa.id, ids)
        Assert.DoesNotContain(inactiva.id, ids)
        Assert.Equal({activa.id}, alarma.FillListByEquipo_vehiculo(activa.equipo_vehiculo_id, Db.Conn).Select(Function(x) x.id))
    End Sub

    <Fact>
    Public Sub CaracteristicaYAlarmaCaracteristica()
        Dim c As New caracteristica With {.nombre = "detenido", .evento_d = 3, .evento_h = 4}
        c.Insert(Db.Conn)
        Assert.Contains(caracteristica.FillList(Db.Conn), Function(x) x.id = c.id)
        Dim a As New alarma With {.descripcion = "parada", .activo = 1}
        a.Insert(Db.Conn)
        Dim ac As New alarma_caracteristica With {.alarma_id = a.id, .caracteristica_id = c.id, .valor = 15.25D, .opcion = "minutos"}
        ' Written on a closed connection, so the insert itself must open it.
        ac.Insert(Db.Cerrada)
        Dim primera As New alarma_caracteristica
        ' An instance FillListByAlarma fills this object with the one row of the alarm.
        primera.FillListByAlarma(a.id, Db.Conn)
        ' Campos trims the DECIMAL scale, so 15.25 compares equal after it is read back from the
        ' column.
        Assert.Equal(BaseDatos.Campos(ac), BaseDatos.Campos(primera))
        Assert.Equal({ac.id}, alarma_caracteristica.FillListByCaracteristica(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal("parada", primera.Alarma.descripcion)
        Assert.Equal("detenido", primera.Caracteristica.nombre)
        Assert.Contains(alarma_caracteristica.FillList(Db.Conn), Function(x) x.id = ac.id)
        Db.Escrituras(ac, "FillByalarma_caracteristica", Sub(n) ac.opcion = "horas" & n)
        Db.Escrituras(c, "FillBycaracteristica", Sub(n) c.evento_h = 4 + n)
    End Sub

    <Fact>
    Public Sub AlarmaDetenidoYHorario()
        Dim a As New alarma With {.descripcion = "detenida", .activo = 1}
        a.Insert(Db.Conn)
        Dim ad As New alarma_detenido With {.timer_encendido = 10, .timer_apagado = 20, .tiempo_encendido = 300, .tiempo_apagado = 600, .dias_laboral = "lunes,martes", .alarma_id = a.id,
            .tiempo_cliente_no_hoja_ruta = 30, .tiempo_cliente_si_hoja_ruta = 45}
        ad.Insert(Db.Conn)
        ' 08:30 to 18:00 today; Escrituras moves the end to 19:00 and then 20:00.
        Dim h As New alarma_detenido_horario With {.hora_desde = Today.AddHours(8.5), .hora_hasta = Today.AddHours(18), .alarma_detenido_id = ad.id}
        h.Insert(Db.Conn)
        Dim l As alarma_detenido = Db.Leido(ad, "FillByalarma_detenido")
        Assert.Equal("detenida", l.Alarma.descripcion)
        Assert.Equal({h.id}, l.lstAlarmaDetenidoHorario.Select(Function(x) x.id))
        Assert.Equal({ad.id}, alarma_detenido.FillListByAlarma(a.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alarma_detenido.FillList(Db.Conn), Function(x) x.id = ad.id)
        Dim lh As alarma_detenido_horario = Db.Leido(h, "FillByalarma_detenido_horario")
        Assert.Equal(ad.id, lh.Alarma_detenido.id)
        Assert.Equal({h.id}, alarma_detenido_horario.FillListByAlarma_detenido(ad.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alarma_detenido_horario.FillList(Db.Conn), Function(x) x.id = h.id)
        Db.Escrituras(h, "FillByalarma_detenido_horario", Sub(n) h.hora_hasta = Today.AddHours(18 + n))
        Db.Escrituras(ad, "FillByalarma_detenido", Sub(n)
                                                       ad.timer_apagado = 20 + n
                                                       ad.tiempo_cliente_no_hoja_ruta = 30 + n
                                                       ad.tiempo_cliente_si_hoja_ruta = 45 + n
                                                   End Sub)
    End Sub

    <Fact>
    Public Sub AlarmaZonaYSusPuntos()
        Dim a As New alarma With {.descripcion = "zona", .activo = 1}
        a.Insert(Db.Conn)
        Dim az As New alarma_zona With {.numero = 3, .nombre = "Puerto", .dias_laboral = "sabado", .alarma_id = a.id}
        ' Written on a closed connection, as at the alarm_caracteristica insert.
        az.Insert(Db.Cerrada)
        Dim p As New alarma_zona_punto With {.punto = New punto(-34.61, -58.37), .alarma_zona_id = az.id}
        p.Insert(Db.Conn)
        Dim porAlarma As New alarma_zona
        porAlarma.FillByalarma(a.id, Db.Conn)
        Assert.Equal(BaseDatos.Campos(az), BaseDatos.Campos(porAlarma))
        Assert.Equal("zona", porAlarma.Alarma.descripcion)
        ' The point reads back as the text of its two coordinates, as Campos prints it.
        Assert.Equal({"-34.61 -58.37"}, porAlarma.lstAlarmaZonaPunto.Select(Function(x) x.punto.lat2string & " " & x.punto.lng2string))
        Assert.Equal({az.id}, alarma_zona.FillListByAlarma(a.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alarma_zona.FillList(Db.Conn), Function(x) x.id = az.id)
        Dim lp As alarma_zona_punto = Db.Leido(p, "FillByalarma_zona_punto")
        Assert.Equal("Puerto", lp.Alarma_zona.nombre)
        Assert.Equal({p.id}, alarma_zona_punto.FillListByAlarma_zona(az.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alarma_zona_punto.FillList(Db.Conn), Function(x) x.id = p.id)
        ' Each step moves only the latitude: to -35.61, then -36.61.
        Db.Escrituras(p, "FillByalarma_zona_punto", Sub(n) p.punto = New punto(-34.61 - n, -58.37))
        Db.Escrituras(az, "FillByalarma_zona", Sub(n) az.numero = 3 + n)
    End Sub

    <Fact>
    Public Sub AlertaYGeofence()
        Dim a As New alarma With {.descripcion = "alertas", .activo = 1}
        a.Insert(Db.Conn)
        Dim c = NuevoContacto("seis@correo.example")
        Dim al As New alerta With {.mail = 1, .telefono = 1, .contacto_id = c.id, .alarma_id = a.id}
        al.Insert(Db.Conn)
        Dim l As alerta = Db.Leido(al, "FillByalerta")
        Assert.Equal("alertas", l.Alarma.descripcion)
        Assert.Equal("seis@correo.example", l.Contacto.mail)
        Assert.Equal({al.id}, alerta.FillListByAlarma(a.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alerta.FillList(Db.Conn), Function(x) x.id = al.id)
        Db.Escrituras(al, "FillByalerta", Sub(n) al.telefono = 1 + n)

        Dim g As New geofence With {.punto = New punto(-31.42, -64.18), .radio = 500, .alarma_id = a.id}
        g.Insert(Db.Conn)
        ' Leido returns Object, hence the cast before reaching Alarma.
        Assert.Equal("alertas", CType(Db.Leido(g, "FillBygeofence"), geofence).Alarma.descripcion)
        Assert.Equal({g.id}, geofence.FillListByAlarma(a.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(geofence.FillList(Db.Conn), Function(x) x.id = g.id)
        Db.Escrituras(g, "FillBygeofence", Sub(n) g.radio = 500 + n)
    End Sub

    <Fact>
    Public Sub AlarmaHistorialEscrituras()
        Dim ah = AlarmaDisparada("siete@correo.example")
        ah.procesado = #3/4/2025 10:15:00 AM#
        ah.Update(Db.Conn)
        Dim l As alarma_historial = Db.Leido(ah, "FillByalarma_historial")
        Assert.Equal("Velocidad maxima", l.Alarma.descripcion)
        Dim ultimo As New alarma_historial
        ' FillUltimo takes no id, so the comparison holds only while ah is the newest history row;
        ' the tests of the assembly run one at a time.
        ultimo.FillUltimo()
        Assert.Equal(BaseDatos.Campos(ah), BaseDatos.Campos(ultimo))
        Assert.Equal({ah.id}, alarma_historial.FillListByAlarma(ah.alarma_id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(alarma_historial.FillList(Db.Conn), Function(x) x.id = ah.id)
        Db.Escrituras(ah, "FillByalarma_historial", Sub(n) ah.ubicacion = "Ruta " & n)
    End Sub

    <Fact>
    Public Sub AlarmaYaDisparadaSoloParaElMismoVehiculoCaracteristicaYOdometro()
        Dim ah = AlarmaDisparada("ocho@correo.example")
        Dim a = ah.Alarma
        ' x.id stays 0 when nothing matches, which the assertions below test for.
        Dim Buscar = Function(distancia As ULong, caracteristica As Integer, ev As Integer, desde As Date) As Integer
                         Dim x As New alarma_historial
                         x.FillByAlarmaYaDisparada(distancia, caracteristica, ev, desde, Db.Conn)
                         Return x.id
                     End Function
        ' A search from 10:00 with the same odometer, characteristic and vehicle finds the row
        ' stamped 10:11:12.
        Assert.Equal(ah.id, Buscar(123456, a.caracteristica_id, a.equipo_vehiculo_id, #3/4/2025 10:00:00 AM#))
        Assert.Equal(0, Buscar(123456, a.caracteristica_id, a.equipo_vehiculo_id + 1, #3/4/2025 10:00:00 AM#))
        Assert.Equal(0, Buscar(123456, a.caracteristica_id + 1, a.equipo_vehiculo_id, #3/4/2025 10:00:00 AM#))
        ' A distance off by one metre (123457) already misses, so the odometer must match exactly.
        Assert.Equal(0, Buscar(123457, a.caracteristica_id, a.equipo_vehiculo_id, #3/4/2025 10:00:00 AM#))
        ' Starting at 10:30, after the row's 10:11:12, finds nothing.
        Assert.Equal(0, Buscar(123456, a.caracteristica_id, a.equipo_vehiculo_id, #3/4/2025 10:30:00 AM#))
    End Sub
End Class
