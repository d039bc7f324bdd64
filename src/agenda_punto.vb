' Maps rows of the MySQL table agenda_punto, keyed by the pair agenda_ruta_id and punto_interes_id
' with an orden value, to and from agenda_punto objects. The shared FillList methods run a SELECT
' into a DataTable, and CargarLista turns each row into an object through CargarFila, which
' FillByagenda_punto also reuses to load a single row into the current instance. Insert, Update,
' InsertUpdate and Delete share one pattern: open the connection if needed, use the caller's
' transaction or start their own, run one parameterized statement, and commit or roll back only a
' transaction they started themselves.
Imports MySql.Data.MySqlClient

Public Class agenda_punto

    Public Property agenda_ruta_id As Integer

    Public Property punto_interes_id As Integer

    Public Property orden As Integer

    ''' <summary>
    ''' Row-state marker kept only in memory: none of the SQL methods here read or write it, and
    ''' Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal value As Char)
            _EstadoFila = value
        End Set 
    End Property 

    ''' <summary>
    ''' Cached parent route, built on first read and reused afterwards, so changing agenda_ruta_id
    ''' later does not reload it; assigning Nothing through the setter forces a fresh load on the
    ''' next read.
    ''' </summary>
    Private _Agenda_ruta As agenda_ruta
    Public Property Agenda_ruta() As agenda_ruta
        Get
            If _Agenda_ruta Is Nothing Then
                _Agenda_ruta = New agenda_ruta
                ' _agenda_ruta_id is the backing field of the auto-property agenda_ruta_id; with
                ' an id of 0 or below the getter returns an empty agenda_ruta without querying.
                If _agenda_ruta_id > 0 Then
                    _Agenda_ruta.FillByagenda_ruta(_agenda_ruta_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Agenda_ruta
        End Get
        Set(ByVal value As agenda_ruta)
            _Agenda_ruta = value
        End Set 
    End Property 
    ''' <summary>
    ''' Column list qualified by the alias "a", so every SELECT that uses it must name the table as
    ''' "agenda_punto a".
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
        Get
            Return "a.agenda_ruta_id,a.punto_interes_id,a.orden"
        End Get
    End Property
    Public Sub New()
        agenda_ruta_id = 0
        punto_interes_id = 0
        orden = 0
    End Sub
    ''' <summary>
    ''' Copies the three columns and EstadoFila but not the cached Agenda_ruta, so the clone loads
    ''' its own parent on first access.
    ''' </summary>
    Public Function Clone() As agenda_punto
        Dim o As New agenda_punto
        With o
            .agenda_ruta_id = agenda_ruta_id
            .punto_interes_id = punto_interes_id
            .orden = orden
            .EstadoFila = EstadoFila
        End With
        Return o
    End Function
    ''' <summary>
    ''' Reads every row of the table with no filter or ordering; an empty table yields an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of agenda_punto)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_punto)
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM agenda_punto a"
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    Public Shared Function FillListByAgenda_ruta(ByVal agenda_ruta_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of agenda_punto)
        Using Cmd As New MySqlCommand
            Dim Lista As New List(Of agenda_punto)
            With Cmd
                ' The line break keeps the WHERE clause separated from the alias "a" when the two
                ' strings are joined.
                .CommandText = "SELECT " & CAMPOS & " FROM agenda_punto a" & vbCrLf
                .CommandText &= "WHERE agenda_ruta_id = ?agenda_ruta_id"
                .Parameters.AddWithValue("?agenda_ruta_id", agenda_ruta_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using

    End Function
    ''' <summary>
    ''' Appends to the list it is given; with zero rows the list is returned unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of agenda_punto))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New agenda_punto
                CargarFila(Fila, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A NULL column assigns Nothing, which for an Integer property is 0, so NULL and a stored 0
    ''' cannot be told apart afterwards.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As agenda_punto)
        If Fila("agenda_ruta_id") IsNot DBNull.Value Then
            O.agenda_ruta_id = Fila("agenda_ruta_id")
        Else
            O.agenda_ruta_id = Nothing
        End If
        If Fila("punto_interes_id") IsNot DBNull.Value Then
            O.punto_interes_id = Fila("punto_interes_id")
        Else
            O.punto_interes_id = Nothing
        End If
        If Fila("orden") IsNot DBNull.Value Then
            O.orden = Fila("orden")
        Else
            O.orden = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Loads the row of the pair agenda_ruta_id and punto_interes_id, the table's key.
    ''' </summary>
    Public Sub FillByagenda_punto(ByVal agenda_ruta_id As Integer, ByVal punto_interes_id As Integer, ByRef _Conexion As MySqlConnection)

        Using Cmd As New MySqlCommand
            With Cmd
                .CommandText = "SELECT " & CAMPOS & " FROM agenda_punto a WHERE agenda_ruta_id=?agenda_ruta_id AND punto_interes_id=?punto_interes_id"
                .Connection = _Conexion
                .Parameters.AddWithValue("?agenda_ruta_id", agenda_ruta_id)
                .Parameters.AddWithValue("?punto_interes_id", punto_interes_id)
                Dim Da As New MySqlDataAdapter(Cmd)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' When no row matches the pair, the current object keeps whatever values it
                ' already held.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub
    ''' <summary>
    ''' If _tran is supplied the caller owns it and must commit or roll back; otherwise this method
    ''' begins, commits or rolls back its own. The connection is opened when needed and left open on
    ''' return.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Cmd As New MySqlCommand
        Dim Parametro As New MySqlParameter
        Dim Tr As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction()
            Else
                Tr = _tran
            End If
            Cmd.Transaction = Tr
            Cmd.Connection = _Conexion
            With Cmd
                Try
                    .CommandText = "INSERT INTO agenda_punto (agenda_ruta_id,punto_interes_id,orden) VALUES (?agenda_ruta_id,?punto_interes_id,?orden)"
                    ' agenda_ruta_id and orden are sent as unsigned 24-bit values (0 to
                    ' 16,777,215) and punto_interes_id as unsigned 32-bit.
                    Parametro = .Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                    Parametro.Value = agenda_ruta_id
                    Parametro = .Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
                    Parametro.Value = punto_interes_id
                    Parametro = .Parameters.Add("?orden", MySqlDbType.UInt24, 5)
                    Parametro.Value = orden
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tr.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tr.Rollback()
                    End If
                    ' Callers receive a plain Exception carrying only the original message, not
                    ' the MySqlException itself.
                    Throw New Exception(ex.Message)
                End Try
                ' Returns whatever LastInsertedId the driver reports for this command; the key
                ' columns are taken from the object, not generated here.
                Return .LastInsertedId
            End With
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever the statement runs without error, including when no row matched the
    ''' key pair.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Cmd As New MySqlCommand
        Dim Parametro As New MySqlParameter
        Dim Tr As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction()
            Else
                Tr = _tran
            End If
            Cmd.Transaction = Tr
            Cmd.Connection = _Conexion
            With Cmd
                Try
                    ' Only orden is changed; the two key columns locate the row and are never
                    ' rewritten.
                    .CommandText = "UPDATE agenda_punto SET orden=?orden WHERE agenda_ruta_id=?agenda_ruta_id AND punto_interes_id=?punto_interes_id"
                    Parametro = .Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                    Parametro.Value = agenda_ruta_id
                    Parametro = .Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
                    Parametro.Value = punto_interes_id
                    Parametro = .Parameters.Add("?orden", MySqlDbType.UInt24, 5)
                    Parametro.Value = orden
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tr.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tr.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Inserts the row, or, when the key pair already exists, changes only its orden. Example: with
    ''' row (3, 7, 1) stored, calling with agenda_ruta_id 3, punto_interes_id 7 and orden 2 leaves
    ''' one row, (3, 7, 2).
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Cmd As New MySqlCommand
        Dim Parametro As New MySqlParameter
        Dim Tr As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction()
            Else
                Tr = _tran
            End If
            Cmd.Transaction = Tr
            Cmd.Connection = _Conexion
            With Cmd
                Try
                    .CommandText = "INSERT INTO agenda_punto (agenda_ruta_id,punto_interes_id,orden) VALUES (?agenda_ruta_id,?punto_interes_id,?orden)" & vbCrLf & " ON DUPLICATE KEY UPDATE orden=?orden"
                    Parametro = .Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                    Parametro.Value = agenda_ruta_id
                    Parametro = .Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
                    Parametro.Value = punto_interes_id
                    Parametro = .Parameters.Add("?orden", MySqlDbType.UInt24, 5)
                    Parametro.Value = orden
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tr.Commit()
                    End If
                Catch ex As Exception
                    If _tran Is Nothing Then
                        Tr.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                ' A positive LastInsertedId overwrites the object's agenda_ruta_id; a value of 0
                ' leaves it as it was.
                If .LastInsertedId > 0 Then
                    agenda_ruta_id = .LastInsertedId
                End If
                Return .LastInsertedId
            End With
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Deletes by the key pair alone, ignoring orden; returns True whenever no error occurs, even
    ''' if no row was removed.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Cmd As New MySqlCommand
        Dim Parametro As New MySqlParameter
        Dim Tr As MySqlTransaction
        Try
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tr = _Conexion.BeginTransaction()
            Else
                Tr = _tran
            End If
            Cmd.Transaction = Tr
            Cmd.Connection = _Conexion
            With Cmd
                Try
                    .CommandText = "DELETE FROM agenda_punto WHERE agenda_ruta_id=?agenda_ruta_id AND punto_interes_id=?punto_interes_id"
                    Parametro = .Parameters.Add("?agenda_ruta_id", MySqlDbType.UInt24, 5)
                    Parametro.Value = agenda_ruta_id
                    Parametro = .Parameters.Add("?punto_interes_id", MySqlDbType.UInt32, 10)
                    Parametro.Value = punto_interes_id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        Tr.Commit()
                    End If
                Catch ex As Exception

                    If _tran Is Nothing Then
                        Tr.Rollback()
                    End If
                    Throw New Exception(ex.Message)
                End Try
                Return True
            End With
        Finally
            ' The command is disposed on every path, but the connection and any transaction passed
            ' in are left to the caller.
            If Cmd IsNot Nothing Then Cmd.Dispose()

        End Try
    End Function
End Class
