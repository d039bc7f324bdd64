Imports System.Net.Mail

''' <summary>
''' Builds and sends plain-text alert mails for alarms and maintenance reminders to the contacts
''' attached to them.
''' </summary>
Public Class enviarEmails
    Inherits ClsMain

    Dim _de As String
    ''' <summary>
    ''' Recipient list. Neither builder clears it before adding, so on a reused instance the
    ''' addresses left from an earlier call stay in it. After an EnviarAlarma that sent the CC copy,
    ''' those are the CC addresses.
    ''' </summary>
    Dim _lst_para As List(Of String)
    Dim _asunto As String
    ''' <summary>
    ''' Plain-text body. EnviarMail appends to it before sending, so it is not left exactly as the
    ''' builders set it.
    ''' </summary>
    Dim _cuerpo As String

#Region "Variables Locales"
    ''' <summary>
    ''' The message and client are created on first use by the private properties and kept for the
    ''' life of the instance. Every EnviarMail call on one instance reuses the same MailMessage and
    ''' SmtpClient.
    ''' </summary>
    Dim _mail As System.Net.Mail.MailMessage
    Dim _cliente As System.Net.Mail.SmtpClient

    ''' <summary>
    ''' Filled only by CargarConfiguracion, at the start of each EnviarMail.
    ''' </summary>
    Dim _sevidorSMTP As String
    Dim _puerto As Integer
    Dim _usuCorreo As String
    Dim _contrasena As String
#End Region

    ''' <summary>
    ''' Session settings; only isccalertas and ccalertas are read, to decide on and supply the CC
    ''' recipients.
    ''' </summary>
    Dim _session As ClsVariablesSesion
    Public Sub New(ByVal Sesion As ClsVariablesSesion)
        _session = Sesion
    End Sub

    Public Property de() As String
        Get
            Return Me._de
        End Get
        Set(ByVal value As String)
            Me._de = value
        End Set

    End Property
    ''' <summary>
    ''' The getter creates the list on first read, so callers can Add without a null check. Setting
    ''' Nothing is allowed, and the next read then yields a new empty list.
    ''' </summary>
    Public Property lst_Para() As List(Of String)
        Get

            If Me._lst_para Is Nothing Then Me._lst_para = New List(Of String)
            Return Me._lst_para
        End Get
        Set(ByVal value As List(Of String))
            Me._lst_para = value
        End Set
    End Property
    Public Property asunto() As String
        Get
            Return Me._asunto
        End Get
        Set(ByVal value As String)
            Me._asunto = value
        End Set
    End Property
    Public Property cuerpo() As String
        Get
            Return Me._cuerpo
        End Get
        Set(ByVal value As String)
            Me._cuerpo = value
        End Set
    End Property

    Private Property mail() As System.Net.Mail.MailMessage
        Get
            If Me._mail Is Nothing Then Me._mail = New System.Net.Mail.MailMessage()
            Return Me._mail
        End Get
        Set(ByVal value As System.Net.Mail.MailMessage)
            Me._mail = value
        End Set
    End Property
    Private Property cliente() As System.Net.Mail.SmtpClient
        Get
            If Me._cliente Is Nothing Then Me._cliente = New System.Net.Mail.SmtpClient
            Return Me._cliente
        End Get
        Set(ByVal value As System.Net.Mail.SmtpClient)
            Me._cliente = value
        End Set
    End Property

    Private Property sevidorSMTP() As String
        Get
            Return Me._sevidorSMTP
        End Get
        Set(ByVal value As String)
            Me._sevidorSMTP = value
        End Set
    End Property

    Private Property puerto() As Integer
        Get
            Return Me._puerto
        End Get
        Set(ByVal value As Integer)
            Me._puerto = value
        End Set
    End Property

    Private Property usuCorreo() As String
        Get
            Return Me._usuCorreo
        End Get
        Set(ByVal value As String)
            Me._usuCorreo = value
        End Set
    End Property

    Private Property contrasena() As String
        Get
            Return Me._contrasena
        End Get
        Set(ByVal value As String)
            Me._contrasena = value
        End Set
    End Property


    ''' <summary>
    ''' Sets the sender, SMTP account, server and port to fixed values. The second group of
    ''' assignments overwrites the account, password and sender from the first group, while the
    ''' server and port keep the first group's values. EnviarMail calls this before every send, so a
    ''' value a caller put in de beforehand is replaced.
    ''' </summary>
    Private Sub CargarConfiguracion()
        'aca levantamos la configuracion
        Me.usuCorreo = "alertas@empresa.example"
        Me.contrasena = "<SMTP_PASSWORD_1>"
        Me.de = "alertas@empresa.example"
        Me.sevidorSMTP = "smtp.gmail.com"
        Me.puerto = 587


        Me.usuCorreo = "alertas.sistema@correo.example"
        Me.contrasena = "<SMTP_PASSWORD_2>"
        Me.de = "alertas.sistema@correo.example"
    End Sub

    ''' <summary>
    ''' Uses the alarm of the history entry and the contact of each of its alerts.
    ''' </summary>
    Public Function EnviarAlarma(ByVal ah As alarma_historial) As Boolean


        ' The chain through Alarma, Equipo_vehiculo and Vehiculo is read before any Try. A missing
        ' link throws to the caller instead of turning into a False result.
        Dim VehiculoMarca = ah.Alarma.Equipo_vehiculo.Vehiculo.marca

        Dim VehiculoPatente = ah.Alarma.Equipo_vehiculo.Vehiculo.chapa

        Dim Msg As String = ""
        Msg += "Alarma Alrero " & vbNewLine
        Msg += "Vehiculo: " & VehiculoMarca & " - Patente: " & VehiculoPatente & " " + vbNewLine
        Msg += "Descripcion: " + ah.Alarma.descripcion + vbNewLine
        Msg += "Mensaje: " + ah.Alarma.mensaje + vbNewLine + vbNewLine
        Msg += "Detalle: " + ah.Alarma.detalleExtra + vbNewLine
        ' TimeSpan.ToString gives hh:mm:ss, with a fraction only if there are fractional seconds,
        ' e.g. 14:05:09. The date uses the current culture's short date format.
        Msg += "Hora:" + ah.fechahora.TimeOfDay.ToString + vbNewLine
        Msg += "Fecha:" + ah.fechahora.Date.ToShortDateString + vbNewLine
        ' distancia is in meters, e.g. 123456 becomes "123.46 Km."
        Msg += "Odometro:" + Math.Round(ah.distancia / 1000, 2).ToString("0.00") + " Km." + vbNewLine
        Msg += "Lugar:" + ah.ubicacion + vbNewLine
        Msg += "Ubicacion: https://maps.google.com.ar/maps?q=" + ah.punto.lat2string + "," + ah.punto.lng2string + vbNewLine
        Msg += vbNewLine + "ALRERO - Informe de Alarma" + vbNewLine
        Me.cuerpo = Msg
        ' For example, a Caracteristica named "velocidad" with asuntoExtra "exceso" gives "[ALERTA
        ' - VELOCIDAD] exceso".
        Me.asunto = "[ALERTA - " + ah.Alarma.Caracteristica.nombre.ToUpper + "] " + ah.Alarma.asuntoExtra

        ' One address per alert, with no de-duplication, so a contact attached to two alerts is
        ' added to To twice.
        For Each a As alerta In ah.Alarma.lstAlerta
            Me.lst_Para.Add(a.Contacto.mail)
        Next

        ' A failed send, which EnviarMail reports as False, gives False; so does an exception raised
        ' before the send, such as a malformed address in To.Add.
        Try
            If Not Me.EnviarMail() Then Return False
        Catch ex As Exception
            Return False
        End Try

        ' The CC list goes out as a separate mail with the recipients replaced. This runs only
        ' after the first send went out. The CC send's result does not change the True returned.
        If _session.isccalertas AndAlso _session.ccalertas IsNot Nothing Then
            ' Clearing first makes the second mail go to the CC addresses only. The body already
            ' carries the two line breaks added by the first send, and this send appends two more.
            lst_Para.Clear()
            For Each cc As String In _session.ccalertas
                lst_Para.Add(cc)
            Next
            Me.EnviarMail()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the reminder for one service from its vehicle, next-service targets and the latest
    ''' odometer reading, then sends it to every aviso contact plus the session CC list. The body
    ''' sent is the plain text gathered in MsgMail.
    ''' </summary>
    Public Function EnviarMailAlarmaPorMantenimiento(ByVal MantenimientoServicio As mantenimiento_servicio, ByVal UltimoPunto As ultimo_punto) As Boolean
        Dim DetalleHtml As String = ""
        Dim Detalle As String = ""
        Dim Plantilla As String = ""

        ' Uppercased service name, reused in the body lines and in the subject.
        Detalle = MantenimientoServicio.Servicio.nombre.ToUpper()
        Dim VehiculoMarca = MantenimientoServicio.Mantenimiento.vehiculo().marca
            Dim VehiculoPatente = MantenimientoServicio.Mantenimiento.vehiculo().chapa
            DetalleHtml = "<P style='margin-left:20px; font-weight:bold; color:#9c9e9f; font-size: 11pt;line-height:17px;'>Alerta por mantenimiento:<span style='font-weight:normal; color:#000'> " + Detalle + " km/h" + vbNewLine

        ' 1900-01-01 means no date is set; the date line is then left out.
        If MantenimientoServicio.proximo_servicio_f <> DateTime.Parse("1900-01-01") Then
            ' Concatenation with & formats the date by the current culture's default DateTime
            ' format.
            Plantilla += "PROXIMO SERVICIO FECHA: " & MantenimientoServicio.proximo_servicio_f & vbNewLine
        End If

        ' proximo_servicio_o is printed as stored, with no unit conversion, unlike the current
        ' reading below.
        Plantilla += "PROXIMO SERVICIO KM.: " & MantenimientoServicio.proximo_servicio_o & vbNewLine

        ' distancia is in meters; e.g. 15000 prints as 15.
        Plantilla += "kM. ACTUAL: " & (UltimoPunto.distancia / 1000)


            Dim Msg As String = ""
            Dim MsgMail As String = ""

            Msg = ("<html xmlns='http://www.w3.org/1999/xhtml'>" + vbNewLine)
            Msg += ("<head>" + vbNewLine)
            Msg += ("<meta http-equiv='Content-Type' content='text/html; charset=utf-8' />" + vbNewLine)
            Msg += ("<title>Alarma Alrero</title>" + vbNewLine)
            ' MsgMail gathers the plain-text lines in step with the HTML builder: header, vehicle
            ' line, service name, Plantilla, then the footer.
            MsgMail += ("Alarma Alrero " + vbNewLine)
            Msg += ("</head>" + vbNewLine)
            Msg += ("<body bgcolor='#fff'>" + vbNewLine)
            Msg += ("" + vbNewLine)
            Msg += ("<div>" + vbNewLine)
            Msg += ("<div valign='middle' align='center'>" + vbNewLine)
            Msg += ("<div style='background-color:#9c9e9f; height:300px; width:500px; padding:10px 10px 10px 10px;'>" + vbNewLine)
            Msg += ("<div style='line-height:12px; text-align:left; font-size: 12pt; font-family:trebuchet ms, verdana, sans-serif; " + vbNewLine)
            Msg += ("background-color:#fff; height:300px; width:500px; color:#000; -moz-border-radius: 10px; -webkit-border-radius: 10px; border-radius: 10px'>" + vbNewLine)
            Msg += ("&nbsp;" + vbNewLine)
            Msg += ("<P style='margin-left:20px; font-size: 12pt; font-weight:bold'>" + VehiculoMarca + " - Patente: " + VehiculoPatente + " " + vbNewLine)
            MsgMail += ("" + VehiculoMarca + " - Patente: " + VehiculoPatente + " " + vbNewLine)
            Msg += ("<P style='margin-left:20px; font-weight:bold; color:#000'>Se dispar&oacute; la alarma por <span style='color:red; font-weight:bold'>" + Detalle + "</span>" + vbNewLine)
            MsgMail += ("" + Detalle + "" + vbNewLine)
            Msg += ("<div style='height:60px'>")
            Msg += (DetalleHtml)
            MsgMail += (Plantilla)
            Msg += ("</div>")
            Msg += ("</div> " + vbNewLine)
            Msg += ("</div>" + vbNewLine)
            Msg += ("</div>" + vbNewLine)
            Msg += ("<div valign='middle' align='center' style='font-size:12pt; color:#cacaca; font-weight:bold; font-family:arial, verdana, sans-serif; '>" + vbNewLine)
            Msg += ("<P>ALRERO - Informe de Alarma</div>" + vbNewLine)
            ' Plantilla ends without a line break, so this leading vbNewLine closes the current-km
            ' line before the blank line and footer.
            MsgMail += vbNewLine + "ALRERO - Informe de Alarma" + vbNewLine
            Msg += ("</div>" + vbNewLine)
            Msg += ("</body>" + vbNewLine)
            Msg += ("</html>" + vbNewLine)

        Me.cuerpo = MsgMail
        ' For example, Detalle "CAMBIO DE ACEITE" gives "[SERVICIO] (CAMBIO DE ACEITE)".
        Me.asunto = "[SERVICIO] (" + Detalle + ")"

        For Each a As mantenimiento_aviso In MantenimientoServicio.lstMantenimientoAviso
            Me.lst_Para.Add(a.Contacto.mail)
        Next
        ' Here the CC addresses join the same mail rather than a second one, so one send covers
        ' everyone.
        If _session.isccalertas Then
            For Each cc As String In _session.ccalertas
                Me.lst_Para.Add(cc)
            Next
        End If

        ' The single send's result is returned. Exceptions raised while filling To are not caught
        ' in this method and reach the caller.
        Return EnviarMail()
    End Function


    ''' <summary>
    ''' Returns False instead of throwing when the SMTP send fails. Each call appends two line
    ''' breaks to cuerpo, so repeated sends grow the body.
    ''' </summary>
    Public Function EnviarMail() As Boolean
        ' Starts False, and stays so unless Send returns without throwing.
        Dim _enviado As Boolean

        ' The settings are reloaded on every call, so the sender, credentials, host and port
        ' always come from CargarConfiguracion.
        Me.CargarConfiguracion()

        Me.cuerpo += "" + vbNewLine + vbNewLine


        With Me.mail

            ' The UTF-8 encoding applies to the display name. A sender address that MailAddress
            ' rejects throws here, outside the Try below.
            .From = New MailAddress(Me.de, "Alertas ALRERO", System.Text.Encoding.UTF8)
            .Subject = Me.asunto
            .SubjectEncoding = System.Text.Encoding.UTF8

            ' Clears the previous recipients, so the current lst_Para replaces them on a reused
            ' instance.
            .To.Clear()
            ' MailAddressCollection.Add throws for an empty or malformed address. That happens
            ' before the Try around Send, so it propagates; EnviarAlarma catches it, but
            ' EnviarMailAlarmaPorMantenimiento does not.
            For Each para As String In Me.lst_Para
                .To.Add(para)
            Next

            .Body = Me.cuerpo
            .BodyEncoding = System.Text.Encoding.UTF8
            ' Sent as plain text, matching the text bodies both builders assign to cuerpo.
            .IsBodyHtml = False

        End With

        With Me.cliente
            ' A fresh credential and the host are set on the reused client each time, so a changed
            ' configuration takes effect on the next call.
            .Credentials = New System.Net.NetworkCredential(Me.usuCorreo, Me.contrasena)
            .Port = Me.puerto
            .Host = Me.sevidorSMTP
            ' Port 587 expects the connection to be upgraded with STARTTLS, which EnableSsl
            ' requests.
            .EnableSsl = True
        End With
        Try
            ' Synchronous send. Any exception, such as an SmtpException from authentication or
            ' connection, is turned into False and its details are discarded.
            Me.cliente.Send(Me.mail)
            _enviado = True
        Catch ex As Exception
            _enviado = False
        End Try


        Return _enviado
    End Function
End Class
