''' <summary>
''' Checks the session singleton and the ClsEnumerados lookup against the shared "BaseDatos"
''' fixture: the session connection must be open, its dates must equal today's date and the clock
''' within one minute, and an equipo_vehiculo must resolve its vehiculo by id.
''' </summary>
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
        ' The cached vehicle list is set to Nothing after the insert, so ev.Vehiculo is not looked
        ' up in a list that was cached before this vehicle existed.
        ClsEnumerados.Instancia.lstVehiculo = Nothing
        Dim ev As New equipo_vehiculo With {.vehiculo_id = v.id}
        Assert.Equal("ENUM01", ev.Vehiculo.chapa)
        v.Delete(Db.Conn)
    End Sub
End Class
