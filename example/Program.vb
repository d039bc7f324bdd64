''' <summary>
''' Saves a vehicle with a device assignment and its last position, then reads them back through
''' the library. Run it against the database that db/setup.sh makes.
''' </summary>
Module Program
    Sub Main()
        ClsVariablesSesion.DbDomain = "127.0.0.1"
        ClsVariablesSesion.DbPort = "3306"
        ClsVariablesSesion.Db = "alrero"
        ClsVariablesSesion.DbUser = "alrero"
        ClsVariablesSesion.DbPass = "alrero"
        Dim conn = ClsVariablesSesion.Instancia.getConn
        conn.Open()
        Try
            Dim v As New vehiculo With {.marca = "Toyota Hilux", .chapa = "AC123BD", .codigo = "T-1"}
            v.Insert(conn)
            Dim eq As New equipo With {.descripcion = "Rastreador GPS", .marca = "Generica", .modelo = "G1"}
            eq.Insert(conn)
            Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id, .equipo_id = eq.id, .serie = "SN-0001",
                .fechaalta = ClsVariablesSesion.Instancia.FechaHoy.AddDays(-1)}
            ev.Insert(conn)
            Dim up As New ultimo_punto With {.equipo_vehiculo_id = ev.id, .fechahora = ClsVariablesSesion.Instancia.FechaHora,
                .punto = New punto(-34.6037, -58.3816), .velocidad = 42, .distancia = 15000, .ubicacion = "Av. Corrientes 1000, CABA"}
            up.InsertUpdate(conn)

            Dim leido As New vehiculo
            leido.FillByvehiculo(v.id, conn)
            Dim actual = leido.vEquipoVehiculoActual
            Console.WriteLine("Patente: " & leido.chapa & " (" & leido.marca & ")")
            Console.WriteLine("Equipo actual: " & actual.Equipo.descripcion & ", serie " & actual.serie & ", desde " & actual.fechaalta.ToShortDateString)
            Console.WriteLine("Posicion: " & actual.UltimoPunto.punto.lat2string & ", " & actual.UltimoPunto.punto.lng2string &
                " - " & actual.UltimoPunto.ubicacion & " a las " & actual.UltimoPunto.fechahora.ToString)
        Finally
            ' Under Mono a process that exits with a MySqlConnection open dies in MySql.Data's pool manager.
            conn.Close()
        End Try
    End Sub
End Module
