''' <summary>
''' Tests for the client-side records (entidad, cliente, contacto, conductor, usuario, the
''' sf_guard_* tables and token) against the shared BaseDatos fixture. The Collection attribute puts
''' every class of that collection into one xUnit collection, so they share one fixture and never
''' run in parallel. Most tests create rows through the model's Insert or InsertUpdate and read them
''' back with Db.Leido and the name of a fill method. They then check the list finders and
''' navigation properties. Last, they hand the object to Db.Escrituras with a lambda that changes
''' one field by an integer.
''' </summary>
<Collection("BaseDatos")>
Public Class ClientesTests
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    ''' <summary>
    ''' Inserts an entidad with fixed contact data and returns it with its id set. Only the name,
    ''' the activo flag and the optional localidad vary, so callers can tell rows apart by name and
    ''' filter on activo.
    ''' </summary>
    Private Function NuevaEntidad(ByVal nya As String, ByVal activo As Integer, Optional ByVal localidad_id As Integer = 0) As entidad
        Dim e As New entidad With {.nya = nya, .mail = "jp@correo.example", .domicilio = "San Martin 100", .fecha_nac = #5/17/1980#,
            .documento = 20123456, .tipo_doc = "DNI", .sexo = "M", .observacion = "cliente viejo", .activo = activo, .localidad_id = localidad_id}
        e.Insert(Db.Conn)
        Return e
    End Function

    Private Function NuevoCliente(ByVal nya As String, Optional ByVal activo As Integer = 1) As cliente
        Dim e = NuevaEntidad(nya, activo)
        Dim c As New cliente With {.entidad_id = e.id, .cuit = "20-12345678-3", .contacto = "Ana", .fechaalta = #3/1/2020#, .tipofactura = "A",
            .nya = e.nya, .mail = e.mail, .domicilio = e.domicilio, .fecha_nac = e.fecha_nac, .documento = e.documento, .tipo_doc = e.tipo_doc,
            .sexo = e.sexo, .observacion = e.observacion, .activo = e.activo}
        c.InsertUpdate(Db.Conn)
        Return c
    End Function

    <Fact>
    Public Sub EntidadEscrituras()
        ' Db.Ejecutar returns a value used below as the new localidad's id, both for the entidad
        ' and for FillListByLocalidad.
        Dim loc = Db.Ejecutar("INSERT INTO localidad (nombre) VALUES ('Rosario')")
        ' Drops the cached localidad list so the row just inserted can be found when the entidad
        ' resolves its Localidad.
        ClsEnumerados.Instancia.lstLocalidad = Nothing
        Dim e = NuevaEntidad("Perez Juan", 1, loc)
        Assert.Equal("Rosario", Db.Leido(e, "FillByentidad").Localidad.nombre)
        ' Exactly one entidad carries this fresh localidad, so the list must hold only e.
        Assert.Equal({e.id}, entidad.FillListByLocalidad(loc, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(entidad.FillList(Db.Conn), Function(x) x.id = e.id)
        ' The lambda gets an integer from Db.Escrituras and changes the name with it, so each
        ' write it makes can be told apart when read back.
        Db.Escrituras(e, "FillByentidad", Sub(n) e.nya = "Perez " & n)
    End Sub

    <Fact>
    Public Sub ClienteEscrituras()
        Dim loc = Db.Ejecutar("INSERT INTO localidad (nombre) VALUES ('Parana')")
        ClsEnumerados.Instancia.lstLocalidad = Nothing
        Dim c = NuevoCliente("Transportes Sur")
        ' The localidad is stored on the entidad row, not the cliente. It is set in SQL here and
        ' mirrored on c so that c still matches what FillBycliente reads.
        Db.Ejecutar("UPDATE entidad SET localidad_id=" & loc & " WHERE id=" & c.entidad_id)
        c.localidad_id = loc
        Dim l As cliente = Db.Leido(c, "FillBycliente")
        ' Every field the cliente exposes, including those taken from its entidad, must round-trip
        ' unchanged.
        Assert.Equal(BaseDatos.Campos(c), BaseDatos.Campos(l))
        Assert.Equal("Parana", l.vLocalidad)
        Assert.Equal("Transportes Sur", l.Entidad(Db.Conn).nya)
        Assert.Contains(cliente.FillList(Db.Conn), Function(x) x.id = c.id)
        Assert.Equal({c.id}, cliente.FillListByEntidad(c.entidad_id, Db.Conn).Select(Function(x) x.id))

        Dim v As New vehiculo With {.chapa = "CLI001", .cliente_id = c.id}
        v.Insert(Db.Conn)
        Dim u As New sf_guard_user With {.username = "cli" & c.id, .cliente_id = c.id, .created_at = Now, .updated_at = Now}
        u.Insert(Db.Conn)
        Assert.Equal({"CLI001"}, l.lstVehiculo.Select(Function(x) x.chapa))
        Assert.Equal({u.id}, l.lstSfGuardUser.Select(Function(x) x.id))

        c.cuit = "30-11111111-9" : c.InsertUpdate(Db.Conn)
        ' InsertUpdate on a cliente that already has an id must update the row, not add a second
        ' one.
        Assert.Equal("30-11111111-9", Db.Leido(c, "FillBycliente").cuit)
        c.Delete(Db.Conn)
        ' Reading a deleted cliente leaves id at 0, which is how a missing row is detected here.
        Assert.Equal(0, Db.Leido(c, "FillBycliente").id)
        ' The vehicle and user point at the deleted cliente, so they are removed separately.
        v.Delete(Db.Conn) : u.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub FillListClientesDejaAfueraLosInactivosYOrdenaPorNombre()
        ' An eight-character random prefix keeps only this test's clients in the filtered list,
        ' whatever other rows the shared database holds.
        Dim tag = Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Beta is inserted before Alfa so that insertion order and name order differ, and the
        ' assert can show sorting by name.
        Dim b = NuevoCliente(tag & " Beta")
        Dim a = NuevoCliente(tag & " Alfa")
        Dim inactivo = NuevoCliente(tag & " Gamma", 0)
        Dim ids = cliente.FillListClientes(Db.Conn).Where(Function(x) x.nya.StartsWith(tag)).Select(Function(x) x.id)
        ' Gamma is inactive and must be absent. Alfa must come before Beta even though it was
        ' created second.
        Assert.Equal({a.id, b.id}, ids)
    End Sub

    <Fact>
    Public Sub VehiculosActivosEInactivosDelCliente()
        Dim c = NuevoCliente("Fletes Norte")
        ' Two vehicles of one client, one reporting now and one an hour ago. The expected split of
        ' one active and one inactive only holds if the activity cutoff lies within that hour.
        For Each fecha In {Now, Now.AddHours(-1)}
            ' Appending the hour makes the two plates differ, since the two times are one hour
            ' apart.
            Dim v As New vehiculo With {.chapa = "ACT" & fecha.Hour, .cliente_id = c.id}
            v.Insert(Db.Conn)
            Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .fechaalta = Today.AddDays(-5)}
            ev.Insert(Db.Conn)
            ' InsertUpdate is the write used for ultimo_punto; the activity counts are computed
            ' from its fechahora.
            Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = fecha, .punto = New punto(-34.6, -58.4)}
            up.InsertUpdate(Db.Conn)
        Next
        Dim l As cliente = Db.Leido(c, "FillBycliente")
        Assert.Equal(1, l.vActivos)
        Assert.Equal(1, l.vInactivos)
    End Sub

    <Fact>
    Public Sub ContactoEscrituras()
        Dim c = NuevoCliente("Logistica Este")
        Dim o As New contacto With {.nombre = "Marta", .mail = "marta@correo.example", .telefono = "341-555", .entidad_id = c.id}
        o.Insert(Db.Conn)
        ' FillListByCliente is given the same id as entidad_id above and must return only this
        ' contact.
        Assert.Equal({o.id}, contacto.FillListByCliente(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal("Logistica Este", Db.Leido(o, "FillBycontacto").Cliente.nya)
        Assert.Contains(contacto.FillList(Db.Conn), Function(x) x.id = o.id)
        Db.Escrituras(o, "FillBycontacto", Sub(n) o.telefono = "341-55" & n)
    End Sub

    <Fact>
    Public Sub ConductorEscrituras()
        Dim o As New conductor With {.nombre = "Raul", .domicilio = "Mitre 5", .fecha_asignacion_vehiculo = #2/2/2024#, .vencimiento_licencia = #12/31/2027#}
        o.Insert(Db.Conn)
        Assert.Contains(conductor.FillList(Db.Conn), Function(x) x.id = o.id)
        ' Each write moves the licence expiry forward by the integer Db.Escrituras passes, so
        ' dates as well as text are checked on round-trip.
        Db.Escrituras(o, "FillByconductor", Sub(n) o.vencimiento_licencia = o.vencimiento_licencia.AddYears(n))
    End Sub

    <Fact>
    Public Sub UsuarioEscrituras()
        Dim c = NuevoCliente("Agro Oeste")
        Dim o As New usuario With {.dd = "agro", .clave = "secreta", .cliente_id = c.id}
        o.Insert(Db.Conn)
        ' The only usuario of this fresh cliente, so the list has exactly one id.
        Assert.Equal({o.id}, usuario.FillListByCliente(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Equal("Agro Oeste", Db.Leido(o, "FillByusuario").Cliente.nya)
        Assert.Contains(usuario.FillList(Db.Conn), Function(x) x.id = o.id)
        Db.Escrituras(o, "FillByusuario", Sub(n) o.clave = "otra" & n)
    End Sub

    Private Function NuevoUsuarioWeb(ByVal nombre As String, Optional ByVal cliente_id As Integer = 0) As sf_guard_user
        ' Fills every column, including timestamps with seconds, so the field comparisons done by
        ' Db.Leido and Db.Escrituras cover them all. cliente_id defaults to 0 for users with no
        ' client.
        Dim u As New sf_guard_user With {.first_name = "Juan", .last_name = "Perez", .email_address = "juan@correo.example", .username = nombre,
            .algorithm = "sha1", .salt = "sal", .password = "clave", .is_active = 1, .is_super_admin = 1, .last_login = #6/1/2025 8:30:00 AM#,
            .cliente_id = cliente_id, .created_at = #1/1/2025 10:00:00 AM#, .updated_at = #1/2/2025 11:00:00 AM#}
        u.Insert(Db.Conn)
        Return u
    End Function

    <Fact>
    Public Sub SfGuardUserEscrituras()
        Dim c = NuevoCliente("Viajes Centro")
        Dim u = NuevoUsuarioWeb("viajes" & c.id, c.id)
        ' CInt converts the user id to the type usuario_id takes. The vehicle id is never looked
        ' up in this test.
        Dim uv As New usuario_vehiculo With {.vehiculo_id = 77, .usuario_id = CInt(u.id)}
        uv.Insert(Db.Conn)
        ' The read-back user resolves its Cliente and lists its vehicle links; only one link
        ' exists, so the list holds just uv.
        Dim l As sf_guard_user = Db.Leido(u, "FillBysf_guard_user")
        Assert.Equal("Viajes Centro", l.Cliente.nya)
        Assert.Equal({uv.id}, l.lstUsuarioVehiculo.Select(Function(x) x.id))
        Assert.Equal({u.id}, sf_guard_user.FillListByCliente(c.id, Db.Conn).Select(Function(x) x.id))
        Assert.Contains(sf_guard_user.FillList(Db.Conn), Function(x) x.id = u.id)
        Db.Escrituras(u, "FillBysf_guard_user", Sub(n) u.last_name = "Gomez" & n)
        ' The link row is removed by hand at the end.
        uv.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub UnUsuarioInactivoGuardadoConInsertUpdateQuedaEnCero()
        Dim u = NuevoUsuarioWeb("inactivo")
        ' Setting is_active to 0 and saving with InsertUpdate must store 0.
        u.is_active = 0 : u.InsertUpdate(Db.Conn)
        ' The stored value is read with plain SQL rather than a fill method, so the assert does
        ' not depend on how the model maps is_active.
        Using cmd As New MySqlCommand("SELECT is_active FROM sf_guard_user WHERE id=?id", Db.Conn)
            cmd.Parameters.AddWithValue("?id", u.id)
            Assert.Equal(0, CInt(cmd.ExecuteScalar))
        End Using
        u.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub SfGuardUserPorNombre()
        Dim u = NuevoUsuarioWeb("porNombre")
        Dim l As New sf_guard_user
        ' This overload takes a username string, not an id.
        l.FillBysf_guard_user("porNombre", Db.Conn)
        Assert.Equal(u.id, l.id)
        Dim antes = BaseDatos.Campos(l)
        ' An unknown username must leave every field of the object as it was after the previous
        ' successful fill, not clear it.
        l.FillBysf_guard_user("nadie", Db.Conn)
        Assert.Equal(antes, BaseDatos.Campos(l))
        u.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub SfGuardGroupYPermission()
        ' Groups and permissions share the same shape, so one test covers both: insert, listing,
        ' then write round-trips via a changed description.
        Dim g As New sf_guard_group With {.name = "admins", .description = "todo", .created_at = #1/1/2025#, .updated_at = #1/3/2025#}
        g.Insert(Db.Conn)
        Assert.Contains(sf_guard_group.FillList(Db.Conn), Function(x) x.id = g.id)
        Db.Escrituras(g, "FillBysf_guard_group", Sub(n) g.description = "casi todo " & n)
        Dim p As New sf_guard_permission With {.name = "ver", .description = "ver mapas", .created_at = #1/1/2025#, .updated_at = #1/3/2025#}
        p.Insert(Db.Conn)
        Assert.Contains(sf_guard_permission.FillList(Db.Conn), Function(x) x.id = p.id)
        Db.Escrituras(p, "FillBysf_guard_permission", Sub(n) p.description = "ver mapas " & n)
    End Sub


    <Fact>
    Public Sub VinculosDeGruposYPermisos()
        ' Now is used for the timestamps of the records being linked; the link rows themselves get
        ' fixed timestamps below.
        Dim g As New sf_guard_group With {.name = "operadores", .created_at = Now, .updated_at = Now}
        g.Insert(Db.Conn)
        Dim p As New sf_guard_permission With {.name = "editar", .created_at = Now, .updated_at = Now}
        p.Insert(Db.Conn)
        Dim u = NuevoUsuarioWeb("vinculos")

        Dim gp As New sf_guard_group_permission With {.group_id = g.id, .permission_id = p.id, .created_at = #1/1/2025 8:00:00 AM#, .updated_at = #1/1/2025 8:00:00 AM#}
        ' The link has not been inserted yet; Sf_guard_group is resolved from group_id alone.
        Assert.Equal("operadores", gp.Sf_guard_group.name)
        ' Db.Vinculo receives the link, a function that lists links by one side, a lambda that
        ' shifts updated_at by n days, the fill method name and the two key columns that identify
        ' the link.
        Db.Vinculo(gp, Function() sf_guard_group_permission.FillListBySf_guard_group(CInt(g.id), Db.Conn), Sub(n) gp.updated_at = gp.updated_at.AddDays(n), "FillBysf_guard_group_permission", "group_id", "permission_id")

        Dim ug As New sf_guard_user_group With {.user_id = u.id, .group_id = g.id, .created_at = #1/1/2025 8:00:00 AM#, .updated_at = #1/1/2025 8:00:00 AM#}
        Assert.Equal("operadores", ug.Sf_guard_group.name)
        ' The user-group link is listed by its group side, and its keys are user_id and group_id.
        Db.Vinculo(ug, Function() sf_guard_user_group.FillListBySf_guard_group(CInt(g.id), Db.Conn), Sub(n) ug.updated_at = ug.updated_at.AddDays(n), "FillBysf_guard_user_group", "user_id", "group_id")

        Dim up As New sf_guard_user_permission With {.user_id = u.id, .permission_id = p.id, .created_at = #1/1/2025 8:00:00 AM#, .updated_at = #1/1/2025 8:00:00 AM#}
        Assert.Equal("editar", up.Sf_guard_permission.name)
        ' The user-permission link is listed from the permission side, so the permission id is
        ' what FillListBySf_guard_permission takes.
        Db.Vinculo(up, Function() sf_guard_user_permission.FillListBySf_guard_permission(CInt(p.id), Db.Conn), Sub(n) up.updated_at = up.updated_at.AddDays(n), "FillBysf_guard_user_permission", "user_id", "permission_id")
    End Sub

    <Fact>
    Public Sub SinIdElUsuarioGrupoOPermisoEsUnObjetoVacio()
        ' An object counts as empty when its fields equal those of a newly constructed instance of
        ' the same type.
        Dim Vacio = Function(o As Object) BaseDatos.Campos(o) = BaseDatos.Campos(Activator.CreateInstance(o.GetType))
        ' Each link or key object is made without setting its foreign key. Its navigation property
        ' must still return an object, one with default fields, rather than fail.
        Assert.True(Vacio(New sf_guard_group_permission().Sf_guard_group))
        Assert.True(Vacio(New sf_guard_user_group().Sf_guard_group))
        Assert.True(Vacio(New sf_guard_user_permission().Sf_guard_permission))
        Assert.True(Vacio(New sf_guard_remember_key().Sf_guard_user))
        Assert.True(Vacio(New sf_guard_forgot_password().Sf_guard_user))
    End Sub

    <Fact>
    Public Sub RememberKeyYForgotPassword()
        Dim u = NuevoUsuarioWeb("olvidadizo")
        ' Remember keys and forgot-password keys both hang off a web user through user_id; each is
        ' checked the same way.
        Dim rk As New sf_guard_remember_key With {.user_id = u.id, .remember_key = "abc123", .ip_address = "127.0.0.1", .created_at = #1/1/2025 8:00:00 AM#, .updated_at = #1/2/2025 8:00:00 AM#}
        rk.Insert(Db.Conn)
        ' The user is fresh, so exactly one remember key belongs to it.
        Assert.Equal({rk.id}, sf_guard_remember_key.FillListBySf_guard_user(CInt(u.id), Db.Conn).Select(Function(x) x.id))
        Assert.Equal("olvidadizo", Db.Leido(rk, "FillBysf_guard_remember_key").Sf_guard_user.username)
        Assert.Contains(sf_guard_remember_key.FillList(Db.Conn), Function(x) x.id = rk.id)
        ' The changed key differs only in its last characters, so each write is visible on
        ' read-back.
        Db.Escrituras(rk, "FillBysf_guard_remember_key", Sub(n) rk.remember_key = "abc12" & n)

        Dim fp As New sf_guard_forgot_password With {.user_id = u.id, .unique_key = "k-1", .expires_at = #1/9/2025 8:00:00 AM#, .created_at = #1/1/2025 8:00:00 AM#, .updated_at = #1/2/2025 8:00:00 AM#}
        fp.Insert(Db.Conn)
        ' The user is fresh, so this forgot-password key is the only one listed for it.
        Assert.Equal({fp.id}, sf_guard_forgot_password.FillListBySf_guard_user(CInt(u.id), Db.Conn).Select(Function(x) x.id))
        Assert.Equal("olvidadizo", Db.Leido(fp, "FillBysf_guard_forgot_password").Sf_guard_user.username)
        Assert.Contains(sf_guard_forgot_password.FillList(Db.Conn), Function(x) x.id = fp.id)
        Db.Escrituras(fp, "FillBysf_guard_forgot_password", Sub(n) fp.unique_key = "k-" & n)
    End Sub

    <Fact>
    Public Sub SfGuardUserDeUnaClaveEsElDeEseId()
        Dim dueno = NuevoUsuarioWeb("dueno")
        ' The second user's username is the first user's id turned into text. A lookup that
        ' matched user_id against username would find this user instead.
        Dim impostor = NuevoUsuarioWeb(dueno.id)
        Dim rk As New sf_guard_remember_key With {.user_id = dueno.id}
        ' Sf_guard_user must resolve by id, so it yields the user named dueno.
        Assert.Equal("dueno", rk.Sf_guard_user.username)
        Dim fp As New sf_guard_forgot_password With {.user_id = dueno.id}
        Assert.Equal("dueno", fp.Sf_guard_user.username)
        ' The impostor is deleted first; both rows are removed so the username lookup stays
        ' unambiguous in later runs.
        impostor.Delete(Db.Conn) : dueno.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub TokenEscrituras()
        ' user_id is a fixed number no other token in this file uses.
        Dim t As New token With {.token_guid = Guid.NewGuid, .user_id = 4242, .result = "ok", .ip_address = "10.0.0.1",
            .created_at = #1/5/2025 8:00:00 AM#, .updated_at = #1/5/2025 9:00:00 AM#, .date_thru = #1/6/2025 8:00:00 AM#}
        t.Insert(Db.Conn)
        Dim l As New token
        ' The token is found by its GUID, and all fields must match the inserted object.
        l.FillByTokenGuid(t.token_guid, Db.Conn)
        Assert.Equal(t.id, l.id)
        Assert.Equal(BaseDatos.Campos(t), BaseDatos.Campos(l))
        Assert.Equal(t.token_guid, l.token_guid)
        ' Update stores the current time as updated_at, whatever the object holds.
        t.result = "fallo" : t.Update(Db.Conn)
        ' Reads back by id, the fill method named here.
        l = Db.Leido(t, "FillById")
        Assert.Equal("fallo", l.result)
        ' The stored updated_at is close to now, not the fixed time the object held, as the
        ' comment above says.
        Assert.InRange(l.updated_at, Now.AddMinutes(-1), Now.AddMinutes(1))
        ' InsertUpdate on a token with an id updates it; the new result proves the row was
        ' rewritten.
        t.result = "fallo 2" : t.InsertUpdate(Db.Conn)
        Assert.Equal("fallo 2", Db.Leido(t, "FillById").result)
        t.Delete(Db.Conn)
        ' After Delete, a read by id leaves id at 0.
        Assert.Equal(0, Db.Leido(t, "FillById").id)
    End Sub

    <Fact>
    Public Sub TokensDeUnUsuarioDesdeUnaFechaLosMasNuevosPrimero()
        ' A random user id keeps tokens left by other runs out of this user's results.
        Dim usuario = New Random().Next(100000, 900000)
        For Each dia In {1, 2, 3, 4}
            ' Four tokens for days 1 to 4 of the same month, each at the same hour.
            Dim t As New token With {.token_guid = Guid.NewGuid, .user_id = usuario, .result = "dia" & dia, .created_at = New Date(2025, 2, dia, 8, 0, 0), .date_thru = New Date(2025, 3, 1)}
            t.Insert(Db.Conn)
        Next
        ' A token for the next user id on day 4, later in the day than day 4's token; it must
        ' never appear in this user's results.
        Dim otro As New token With {.token_guid = Guid.NewGuid, .user_id = usuario + 1, .result = "otro", .created_at = New Date(2025, 2, 4, 9, 0, 0), .date_thru = New Date(2025, 3, 1)}
        otro.Insert(Db.Conn)
        ' From day 2 with a limit of 2: days 2, 3 and 4 qualify, newest first, and the limit keeps
        ' day 4 and day 3.
        Dim l = token.FillListByUserNameFromDateLast(usuario, New Date(2025, 2, 2), 2, Db.Conn)
        Assert.Equal({"dia4", "dia3"}, l.Select(Function(x) x.result))
        ' With a limit of 10 all three qualifying tokens return, still newest first. Day 1 is
        ' before the start and stays out.
        Assert.Equal({"dia4", "dia3", "dia2"}, token.FillListByUserNameFromDateLast(usuario, New Date(2025, 2, 2), 10, Db.Conn).Select(Function(x) x.result))
    End Sub
End Class
