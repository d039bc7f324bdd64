<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the session settings at the test database that db/setup.sh makes and opens the session
''' connection, as a program using the library does. All tests share it.
''' </summary>
Public Class BaseDatos
    Implements IDisposable

    Public Sub New()
        ClsVariablesSesion.DbDomain = "127.0.0.1"
        ClsVariablesSesion.DbPort = "3306"
        ClsVariablesSesion.Db = "alrero"
        ClsVariablesSesion.DbUser = "alrero"
        ClsVariablesSesion.DbPass = "alrero"
        ClsVariablesSesion.Instancia.getConn.Open()
    End Sub

    Public ReadOnly Property Conn As MySqlConnection
        Get
            Return ClsVariablesSesion.Instancia.getConn
        End Get
    End Property

    ''' <summary>
    ''' Runs one statement on the session connection and returns the key it generated, for rows
    ''' that no class of the library writes (localidad).
    ''' </summary>
    Public Function Ejecutar(ByVal Sql As String) As Integer
        Using cmd As New MySqlCommand(Sql, Conn)
            cmd.ExecuteNonQuery()
            Return CInt(cmd.LastInsertedId)
        End Using
    End Function

    ''' <summary>
    ''' The plain values of an object (numbers, text, dates, points), one "name=value" a property, so
    ''' that two rows compare in one Assert.Equal.
    ''' </summary>
    Public Shared Function Campos(ByVal O As Object) As String
        Dim l As New List(Of String)
        For Each p In O.GetType.GetProperties
            Dim t = p.PropertyType
            If p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso (t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Date) OrElse t Is GetType(Decimal)) Then
                Dim v = p.GetValue(O)
                ' A DECIMAL column reads back with its own scale: 12.5 comes back as 12.50.
                If TypeOf v Is Decimal Then v = CDec(v).ToString("0.##########")
                l.Add(p.Name & "=" & Convert.ToString(v))
            ElseIf t Is GetType(punto) AndAlso p.GetValue(O) IsNot Nothing Then
                Dim v As punto = p.GetValue(O)
                l.Add(p.Name & "=" & v.lat2string & " " & v.lng2string)
            End If
        Next
        Return String.Join("|", l)
    End Function

    ''' <summary>
    ''' A new object of O's class, filled by its method Llenar (a FillBy… that takes the id) with
    ''' O's id.
    ''' </summary>
    Public Function Leido(ByVal O As Object, ByVal Llenar As String) As Object
        Dim x = Activator.CreateInstance(O.GetType)
        CallByName(x, Llenar, CallType.Method, CInt(O.id), Conn)
        Return x
    End Function

    ''' <summary>
    ''' A new object of O's class, filled by its method Llenar with the values of O's key columns
    ''' Claves, in that order.
    ''' </summary>
    Public Function LeidoPorClave(ByVal O As Object, ByVal Llenar As String, ByVal ParamArray Claves() As String) As Object
        Dim x = Activator.CreateInstance(O.GetType)
        CallByName(x, Llenar, CallType.Method, Claves.Select(Function(c) CallByName(O, c, CallType.Get)).Concat({Conn}).ToArray)
        Return x
    End Function

    Private _Cerrada As MySqlConnection
    ''' <summary>
    ''' A connection of its own to the test database, closed, as a caller hands in one that it has
    ''' not opened: the write it goes to must open it.
    ''' </summary>
    Public Function Cerrada() As MySqlConnection
        If _Cerrada Is Nothing Then _Cerrada = New ClsVariablesSesion().getConn
        _Cerrada.Close()
        Return _Cerrada
    End Function

    ''' <summary>
    ''' Takes O, already inserted, through the other writes of its class, each on a closed
    ''' connection: it reads back equal with Llenar, Update and then InsertUpdate after Cambiar(1)
    ''' and Cambiar(2) read back changed, and after Delete Llenar finds nothing.
    ''' </summary>
    Public Sub Escrituras(ByVal O As Object, ByVal Llenar As String, ByVal Cambiar As Action(Of Integer))
        Assert.Equal(Campos(O), Campos(Leido(O, Llenar)))
        Cambiar(1) : O.Update(Cerrada)
        Assert.Equal(Campos(O), Campos(Leido(O, Llenar)))
        Cambiar(2) : O.InsertUpdate(Cerrada)
        Assert.Equal(Campos(O), Campos(Leido(O, Llenar)))
        O.Delete(Cerrada)
        Assert.NotEqual(Campos(O), Campos(Leido(O, Llenar)))
    End Sub

    ''' <summary>
    ''' A link row goes through Insert, Update after Cambiar(1), InsertUpdate after Cambiar(2) and
    ''' Delete, each on a closed connection, read back each time from the list Listar gives, is in
    ''' FillList, and Llenar, its FillBy, finds it by its key columns Claves.
    ''' </summary>
    Public Sub Vinculo(ByVal O As Object, ByVal Listar As Func(Of IEnumerable(Of Object)), ByVal Cambiar As Action(Of Integer), ByVal Llenar As String, ByVal ParamArray Claves() As String)
        Dim Leer = Function() Campos(Listar().Single())
        O.Insert(Cerrada)
        Assert.Equal(Campos(O), Leer())
        Assert.Equal(Campos(O), Campos(LeidoPorClave(O, Llenar, Claves)))
        Dim todos As IEnumerable(Of Object) = O.GetType.GetMethod("FillList").Invoke(Nothing, {Conn})
        Assert.Contains(Campos(O), todos.Select(Function(x) Campos(x)))
        Cambiar(1) : O.Update(Cerrada)
        Assert.Equal(Campos(O), Leer())
        Cambiar(2) : O.InsertUpdate(Cerrada)
        Assert.Equal(Campos(O), Leer())
        O.Delete(Cerrada)
        Assert.Empty(Listar())
    End Sub

    Private _Smtp As stubs.ServidorSmtp
    ''' <summary>
    ''' The SMTP stand-in on 127.0.0.1:587, started on first use; the tests, as the calling program,
    ''' accept its self-signed certificate.
    ''' </summary>
    Public ReadOnly Property Smtp As stubs.ServidorSmtp
        Get
            If _Smtp Is Nothing Then
                Net.ServicePointManager.ServerCertificateValidationCallback = Function(a, b, c, d) True
                _Smtp = New stubs.ServidorSmtp()
            End If
            Return _Smtp
        End Get
    End Property

    ''' <summary>
    ''' The subject of a message that the SMTP stand-in took, with its encoded words (RFC 2047,
    ''' "Q" encoding, as Mono's SmtpClient writes them) decoded.
    ''' </summary>
    Public Shared Function Asunto(ByVal M As stubs.MensajeSmtp) As String
        Dim cabecera = Text.RegularExpressions.Regex.Match(M.Datos, "^Subject: (.*(\r\n[ \t].*)*)", Text.RegularExpressions.RegexOptions.Multiline).Groups(1).Value.TrimEnd
        Dim bytes As New List(Of Byte)
        For Each palabra As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(cabecera, "=\?utf-8\?Q\?(.*?)\?=", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim t = palabra.Groups(1).Value
            Dim i = 0
            While i < t.Length
                If t(i) = "="c Then
                    bytes.Add(Convert.ToByte(t.Substring(i + 1, 2), 16)) : i += 3
                Else
                    bytes.Add(AscW(If(t(i) = "_"c, " "c, t(i)))) : i += 1
                End If
            End While
        Next
        Return If(bytes.Count > 0, Text.Encoding.UTF8.GetString(bytes.ToArray), cabecera)
    End Function

    ''' <summary>
    ''' The body of a message that the SMTP stand-in took, decoded from base64.
    ''' </summary>
    Public Shared Function Cuerpo(ByVal M As stubs.MensajeSmtp) As String
        Dim partes = M.Datos.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(partes(1).Replace(vbCrLf, "")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _Smtp IsNot Nothing Then _Smtp.Dispose()
        If _Cerrada IsNot Nothing Then _Cerrada.Close()
        ClsVariablesSesion.Instancia.getConn.Close()
    End Sub
End Class

<CollectionDefinition("BaseDatos")>
Public Class BaseDatosCollection
    Implements ICollectionFixture(Of BaseDatos)
End Class
