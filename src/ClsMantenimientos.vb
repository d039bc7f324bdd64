''' <summary>
''' The constructor keeps a session, while the Shared VerificarMantenimientos receives its own.
''' </summary>
Public Class ClsMantenimientos
    Private Session As ClsVariablesSesion

    Public Sub New(ByVal _Session As ClsVariablesSesion)
        Me.Session = _Session

    End Sub

    Public Shared Sub VerificarMantenimientos(ByVal _Session As ClsVariablesSesion)

    End Sub


End Class
