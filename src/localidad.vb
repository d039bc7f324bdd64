Imports MySql.Data.MySqlClient
''' <summary>
''' One locality, stored as one row of the localidad table. ClsEnumerados keeps the list that
''' entidad.Localidad looks up.
''' </summary>
Public Class localidad
  Property id As Int32
  Property nombre As String = ""
  ''' <summary>
  ''' Every column has the alias "l", so each query using this list must name the table "localidad l".
  ''' </summary>
  Shared ReadOnly Property CAMPOS As String
    Get
      Return "l.id,l.nombre"
    End Get
  End Property
  Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of localidad)
    Using cmd As New MySqlCommand
      Dim _Lista As New List(Of localidad)
      With cmd
        .CommandText = "SELECT " & CAMPOS & " FROM localidad l"
        .Connection = _Conexion
        Dim dap As New MySqlDataAdapter(cmd)
        Dim dt As New DataTable
        dap.Fill(dt)
        CargarLista(dt, _Lista)
      End With
      Return _Lista
    End Using
  End Function
  Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of localidad))
    For Each Fila As DataRow In Dt.Rows
      Dim _nuevo = New localidad
      CargarFila(Fila, _nuevo)
      Lista.Add(_nuevo)
    Next
  End Sub
  Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As localidad)
    If Fila("id") IsNot DBNull.Value Then O.id = Fila.Item("id")
    If Fila("nombre") IsNot DBNull.Value Then O.nombre = Fila.Item("nombre")
  End Sub
End Class
