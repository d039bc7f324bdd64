''' <summary>
''' The constructor keeps a session, while the Shared VerificarMantenimientos receives its own.
''' </summary>
Public Class ClsMantenimientos
    Private Session As ClsVariablesSesion

    Public Sub New(ByVal _Session As ClsVariablesSesion)
        Me.Session = _Session

    End Sub

    ''' <summary>
    ''' Mails the contacts of each due service of the session's vehicle, once a contact. A service
    ''' (the newest record of each) is due when its aviso_fecha is set and has come, or its
    ''' aviso_odometro is set and reached by the last position's odometer, in km. The avisos still at
    ''' 0 are the recipients, and each one mailed is counted in cantidad_avisos_hechos. An error on one
    ''' service is logged and the next one goes on.
    ''' </summary>
    Public Shared Sub VerificarMantenimientos(ByVal _Session As ClsVariablesSesion)
        If _Session.EquipoVehiculo Is Nothing Then Exit Sub
        Dim UltimoPunto = _Session.EquipoVehiculo.UltimoPunto
        Dim Kilometros = UltimoPunto.distancia / 1000
        For Each Servicio In _Session.EquipoVehiculo.Vehiculo.lstMantenimientoServicio
            Try
                If (Servicio.aviso_fecha <> CDate("1900-01-01") AndAlso Servicio.aviso_fecha <= _Session.FechaHoy) OrElse
                   (Servicio.aviso_odometro > 0 AndAlso Servicio.aviso_odometro <= Kilometros) Then
                    Servicio.lstMantenimientoAviso = Servicio.lstMantenimientoAviso.Where(Function(a) a.cantidad_avisos_hechos = 0).ToList
                    If Servicio.lstMantenimientoAviso.Count > 0 AndAlso New enviarEmails(_Session).EnviarMailAlarmaPorMantenimiento(Servicio, UltimoPunto) Then
                        For Each Aviso In Servicio.lstMantenimientoAviso
                            Aviso.cantidad_avisos_hechos += 1
                            Aviso.Update(_Session.getConn)
                        Next
                    End If
                End If
            Catch ex As Exception
                ClsLog.Log("Mantenimientos", ex.Message)
            End Try
        Next
    End Sub


End Class
