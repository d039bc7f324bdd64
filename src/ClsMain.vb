''' <summary>
''' Base class of the program's service classes, such as enviarEmails.
''' </summary>
Public Class ClsMain
  ''' <summary>
  ''' The database server's date, read once through the session (ClsVariablesSesion.FechaHoy).
  ''' </summary>
  Public Shared ReadOnly Property FechaHoy As DateTime
    Get
      Return ClsVariablesSesion.Instancia.FechaHoy
    End Get
  End Property
End Class
