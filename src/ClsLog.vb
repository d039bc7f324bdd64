''' <summary>
''' Appends a timestamped line to a text file in an AlreroLogs folder on the desktop, creating the
''' folder when missing. The file name is a space, then Seccion, then ".txt", and any failure is
''' swallowed.
''' </summary>
Public Class ClsLog


    Public Shared Sub Log(ByVal Seccion As String, ByVal MensajePuro As String)
        Try


            Dim dirPathLocal As String
            dirPathLocal = My.Computer.FileSystem.SpecialDirectories.Desktop
            dirPathLocal += IO.Path.DirectorySeparatorChar + "AlreroLogs"

            If Not My.Computer.FileSystem.DirectoryExists(dirPathLocal) Then
                My.Computer.FileSystem.CreateDirectory(dirPathLocal)
            End If

            My.Computer.FileSystem.WriteAllText(dirPathLocal + IO.Path.DirectorySeparatorChar + " " + Seccion + ".txt", Now + " " + MensajePuro + vbNewLine, True)
        Catch ex As Exception

        End Try

    End Sub
End Class
