<Collection("BaseDatos")>
Public Class SesionTests
    Private ReadOnly Db As BaseDatos

    Public Sub New(ByVal Db As BaseDatos)
        Me.Db = Db
    End Sub

    <Fact>
    Public Sub LaSesionLeeLaFechaDelServidor()
        Dim s = ClsVariablesSesion.Instancia
        Assert.Equal(ConnectionState.Open, s.getConn.State)
        Assert.Equal(Date.Today, s.FechaHoy)
        Assert.Equal(Date.Today, ClsMain.FechaHoy)
        Assert.InRange(s.FechaHora, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub EquipoVehiculoEncuentraSuVehiculoEnClsEnumerados()
        Dim v As New vehiculo With {.marca = "Ford", .chapa = "ENUM01"}
        v.Insert(Db.Conn)
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id}
        Assert.Equal("ENUM01", ev.Vehiculo.chapa)
        v.Delete(Db.Conn)
    End Sub

    <Fact>
    Public Sub VehiculoIdaYVuelta()
        Dim v As New vehiculo With {.marca = "Fiat", .chapa = "AB123CD", .tipo_vehiculo = "auto", .color = "rojo",
            .combustible = "nafta", .cliente_id = 7, .vehiculo_tipo_id = 3, .odometro = 15000, .conductor_id = 4, .codigo = "V-1"}
        v.Insert(Db.Conn)
        Assert.True(v.id > 0)
        Dim leido As New vehiculo
        leido.FillByvehiculo(v.id, Db.Conn)
        Assert.Equal(BaseDatos.Campos(v), BaseDatos.Campos(leido))

        v.marca = "Renault" : v.odometro = 20000
        v.Update(Db.Conn)
        leido = New vehiculo
        leido.FillByvehiculo(v.id, Db.Conn)
        Assert.Equal("Renault", leido.marca)
        Assert.Equal(20000, leido.odometro)

        v.Delete(Db.Conn)
        leido = New vehiculo
        leido.FillByvehiculo(v.id, Db.Conn)
        Assert.Equal(0, leido.id)
    End Sub
End Class
