' Stand-in for the SMTP server that enviarEmails sends through (smtp.gmail.com, port 587, STARTTLS),
' which can't be had here. test.sh maps smtp.gmail.com to 127.0.0.1 in /etc/hosts and makes the
' self-signed certificate smtp.pfx with openssl. The server listens on 127.0.0.1, answers EHLO with
' STARTTLS and AUTH, switches to TLS on STARTTLS (TLS 1.0 allowed, all that Mono's SmtpClient
' offers), accepts any AUTH (or, with RechazarLogin set, refuses it with 535), takes MAIL FROM,
' RCPT TO, DATA up to the lone "." and QUIT, and keeps each message in Mensajes for the tests to read.
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' One message as the server took it: the sender, the recipients and the data (headers and body).
''' </summary>
Public Class MensajeSmtp
    Public Property De As String
    Public Property Para As New List(Of String)
    Public Property Datos As String
End Class

Public Class ServidorSmtp
    Inherits ServidorTcp

    Private ReadOnly Certificado As X509Certificate2
    Private ReadOnly _Mensajes As New List(Of MensajeSmtp)

    Public Sub New(Optional ByVal Puerto As Integer = 587)
        MyBase.New(Puerto)
        Certificado = New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "smtp.pfx"), "")
    End Sub

    ''' <summary>
    ''' A copy of the messages taken so far.
    ''' </summary>
    Public ReadOnly Property Mensajes As List(Of MensajeSmtp)
        Get
            SyncLock _Mensajes
                Return _Mensajes.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' When set, every AUTH is refused, as a server does with wrong credentials.
    ''' </summary>
    Public Property RechazarLogin As Boolean

    Public Sub Vaciar()
        SyncLock _Mensajes
            _Mensajes.Clear()
        End SyncLock
    End Sub

    Protected Overrides Sub Atender(ByVal Cliente As TcpClient)
        Dim flujo As Stream = Cliente.GetStream()
        Dim lector As New StreamReader(flujo)
        Dim escritor As New StreamWriter(flujo) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim mensaje As MensajeSmtp = Nothing
        escritor.WriteLine("220 localhost ESMTP")
        Do
            Dim linea = lector.ReadLine()
            If linea Is Nothing Then Exit Do
            Dim partes = linea.Split(" "c)
            Select Case partes(0).ToUpperInvariant
                Case "EHLO", "HELO"
                    escritor.WriteLine("250-localhost")
                    If Not TypeOf flujo Is SslStream Then escritor.WriteLine("250-STARTTLS")
                    escritor.WriteLine("250 AUTH LOGIN PLAIN")
                Case "STARTTLS"
                    escritor.WriteLine("220 Ready to start TLS")
                    Dim ssl As New SslStream(flujo)
                    ssl.AuthenticateAsServer(Certificado, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                    flujo = ssl
                    lector = New StreamReader(flujo)
                    escritor = New StreamWriter(flujo) With {.AutoFlush = True, .NewLine = vbCrLf}
                Case "AUTH"
                    ' LOGIN asks for the user and the password; PLAIN may bring them on its line.
                    If partes(1).ToUpperInvariant = "LOGIN" Then
                        escritor.WriteLine("334 VXNlcm5hbWU6") : lector.ReadLine()
                        escritor.WriteLine("334 UGFzc3dvcmQ6") : lector.ReadLine()
                    ElseIf partes.Length < 3 Then
                        escritor.WriteLine("334 ") : lector.ReadLine()
                    End If
                    escritor.WriteLine(If(RechazarLogin, "535 Authentication credentials invalid", "235 Authentication successful"))
                Case "MAIL"
                    mensaje = New MensajeSmtp With {.De = Direccion(linea)}
                    escritor.WriteLine("250 OK")
                Case "RCPT"
                    mensaje.Para.Add(Direccion(linea))
                    escritor.WriteLine("250 OK")
                Case "DATA"
                    escritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim datos As New Text.StringBuilder
                    Do
                        linea = lector.ReadLine()
                        If linea Is Nothing OrElse linea = "." Then Exit Do
                        ' A leading dot was doubled by the sender.
                        If linea.StartsWith(".") Then linea = linea.Substring(1)
                        datos.Append(linea).Append(vbCrLf)
                    Loop
                    mensaje.Datos = datos.ToString
                    SyncLock _Mensajes
                        _Mensajes.Add(mensaje)
                    End SyncLock
                    escritor.WriteLine("250 OK")
                Case "QUIT"
                    escritor.WriteLine("221 Bye")
                    Exit Do
                Case "RSET", "NOOP"
                    escritor.WriteLine("250 OK")
                Case Else
                    escritor.WriteLine("502 Command not implemented")
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' The address between the angle brackets of a MAIL FROM or RCPT TO line.
    ''' </summary>
    Private Shared Function Direccion(ByVal Linea As String) As String
        Dim desde = Linea.IndexOf("<"c) + 1
        Return Linea.Substring(desde, Linea.IndexOf(">"c) - desde)
    End Function
End Class
