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
    ''' The plain values of an object (numbers, text, dates), one "name=value" a property, so that two
    ''' rows compare in one Assert.Equal.
    ''' </summary>
    Public Shared Function Campos(ByVal O As Object) As String
        Dim l As New List(Of String)
        For Each p In O.GetType.GetProperties
            Dim t = p.PropertyType
            If p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso (t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(Date) OrElse t Is GetType(Decimal)) Then
                l.Add(p.Name & "=" & Convert.ToString(p.GetValue(O)))
            End If
        Next
        Return String.Join("|", l)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ClsVariablesSesion.Instancia.getConn.Close()
    End Sub
End Class

<CollectionDefinition("BaseDatos")>
Public Class BaseDatosCollection
    Implements ICollectionFixture(Of BaseDatos)
End Class
