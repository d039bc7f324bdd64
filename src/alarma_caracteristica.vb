' Maps rows of the alarma_caracteristica table, each linking an alarm id to a characteristic id
' with a decimal value and a text option, to and from objects of this class over MySQL. The shared
' readers format CAMPOS into a SELECT on the table aliased as a and fill a DataTable. They then
' turn each row into an object through CargarLista and CargarFila, which replace NULL columns with
' 0 or an empty string. The instance readers fill the current object instead. The writers open the
' connection when needed and either join a caller's transaction or run in one of their own, while
' the related alarm and characteristic are loaded lazily on first access.
Imports MySql.Data.MySqlClient
Public Class alarma_caracteristica
    Public Property id As Integer
    Public Property alarma_id As Integer
    Public Property caracteristica_id As Integer
    Public Property valor As Decimal
    Public Property opcion As String
    ''' <summary>
    ''' Not read from or written to the database by any method here; the constructor leaves it at
    ''' its default Char value and Clone copies it.
    ''' </summary>
    Public Property EstadoFila As Char

    Private _Alarma As alarma
    ''' <summary>
    ''' Loaded lazily on the first Get and then cached: with alarma_id 0 the result is a new,
    ''' unfilled alarma, and a later change to alarma_id does not reload it unless the property is
    ''' set again.
    ''' </summary>
    Public Property Alarma() As alarma
        Get
            If _Alarma Is Nothing Then
                _Alarma = New alarma
                If alarma_id > 0 Then
                    ' Always uses the session connection from ClsVariablesSesion, since this
                    ' property takes no connection argument.
                    _Alarma.FillByalarma(alarma_id, ClsVariablesSesion.Instancia.getConn)
                End If
            End If
            Return _Alarma
        End Get
        Set(ByVal value As alarma)
            _Alarma = value
        End Set
    End Property
    Private _Caracteristica As caracteristica
    ''' <summary>
    ''' The conn argument matters only on the first Get, while nothing is cached; later reads return
    ''' the cached object whatever connection is passed. Without conn, the session connection is
    ''' used.
    ''' </summary>
    Public Property Caracteristica(Optional ByVal conn As MySqlConnection = Nothing) As caracteristica
        Get
            If _Caracteristica Is Nothing Then
                _Caracteristica = New caracteristica
                If caracteristica_id > 0 Then
                    If Not conn Is Nothing Then
                        _Caracteristica.FillBycaracteristica(caracteristica_id, conn)
                    Else
                        _Caracteristica.FillBycaracteristica(caracteristica_id, ClsVariablesSesion.Instancia.getConn)
                    End If
                End If
            End If
            Return _Caracteristica
        End Get
        Set(ByVal value As caracteristica)
            _Caracteristica = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the same defaults that CargarFila uses for NULL columns, so a new object and a row full
    ''' of NULLs look alike.
    ''' </summary>
    Public Sub New()
        Me.id = 0
        Me.alarma_id = 0
        Me.caracteristica_id = 0
        Me.valor = 0
        Me.opcion = ""
    End Sub
    ''' <summary>
    ''' Copies only the column fields and EstadoFila, not the cached Alarma or Caracteristica, so
    ''' the copy loads its own related objects on first access.
    ''' </summary>
    Public Function Clone() As alarma_caracteristica
        Dim Nuevo As New alarma_caracteristica
        With Nuevo
            .id = Me.id
            .alarma_id = Me.alarma_id
            .caracteristica_id = Me.caracteristica_id
            .valor = Me.valor
            .opcion = Me.opcion
            .EstadoFila = Me.EstadoFila
        End With
        Return Nuevo
    End Function
    ''' <summary>
    ''' Returns one object per row in the whole table, or an empty list when the table is empty;
    ''' MySqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of alarma_caracteristica)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of alarma_caracteristica)
            With comm
                .CommandText = String.Format("SELECT {0} FROM alarma_caracteristica a", CAMPOS)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Only the first matching row is loaded into this object, which is returned; any further rows
    ''' for the same alarm are ignored.
    ''' </summary>
    Public Function FillListByAlarma(ByVal alarma_id As Integer, ByRef _Conexion As MySqlConnection) As alarma_caracteristica
        Using comm As New MySqlCommand
            With comm
                ' The line break keeps the WHERE clause apart from the alias a that ends the
                ' formatted text.
                .CommandText = String.Format("SELECT {0} FROM alarma_caracteristica a" & vbCrLf, CAMPOS)
                .CommandText &= "WHERE alarma_id = ?alarma_id"
                .Parameters.AddWithValue("?alarma_id", alarma_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                ' When no row matches, the object keeps its current field values rather than being
                ' reset to the defaults.
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
        Return Me
    End Function
    ''' <summary>
    ''' Gives one object per link row for the given characteristic, or an empty list when none
    ''' match.
    ''' </summary>
    Public Shared Function FillListByCaracteristica(ByVal caracteristica_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of alarma_caracteristica)
        Using comm As New MySqlCommand
            Dim Lista As New List(Of alarma_caracteristica)
            With comm
                .CommandText = String.Format("SELECT {0} FROM alarma_caracteristica a" & vbCrLf, CAMPOS)
                .CommandText &= "WHERE caracteristica_id = ?caracteristica_id"
                .Parameters.AddWithValue("?caracteristica_id", caracteristica_id)
                .Connection = _Conexion
                Dim Da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                CargarLista(Dt, Lista)
            End With
            Return Lista
        End Using
    End Function
    ''' <summary>
    ''' Builds a fresh object for each row in table order and appends it, so Lista grows by exactly
    ''' Dt.Rows.Count items.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of alarma_caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each dr As DataRow In Dt.Rows
                Dim O As New alarma_caracteristica
                CargarFila(dr, O)
                Lista.Add(O)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reads the five CAMPOS columns by name, so the table must come from a query that selects
    ''' them. Each NULL falls back to the constructor default: a stored NULL valor reads back as 0,
    ''' and a NULL opcion reads back as an empty string.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As alarma_caracteristica)
        If Fila.Item("id") IsNot DBNull.Value Then
            O.id = Fila.Item("id")
        Else
            O.id = 0
        End If
        If Fila.Item("alarma_id") IsNot DBNull.Value Then
            O.alarma_id = Fila.Item("alarma_id")
        Else
            O.alarma_id = 0
        End If
        If Fila.Item("caracteristica_id") IsNot DBNull.Value Then
            O.caracteristica_id = Fila.Item("caracteristica_id")
        Else
            O.caracteristica_id = 0
        End If
        If Fila.Item("valor") IsNot DBNull.Value Then
            O.valor = Fila.Item("valor")
        Else
            O.valor = 0
        End If
        If Fila.Item("opcion") IsNot DBNull.Value Then
            O.opcion = Fila.Item("opcion")
        Else
            O.opcion = ""
        End If

    End Sub
    ''' <summary>
    ''' Loads the row with the given id into this object; with no match, the fields stay as they
    ''' were.
    ''' </summary>
    Public Sub FillByalarma_caracteristica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using comm As New MySqlCommand
            With comm
                .CommandText = String.Format("SELECT {0} FROM alarma_caracteristica a WHERE id=?id", CAMPOS)
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim Da As New MySqlDataAdapter(comm)
                Dim Dt As New DataTable
                Da.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the new row's id and also stores it in id. When _tran is given, the caller owns the
    ''' commit and rollback; otherwise the insert runs in a transaction opened and ended here. The
    ''' connection is opened if needed and left open afterwards.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim pm As New MySqlParameter
        Dim tr As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            comm.Transaction = tr
            comm.Connection = _Conexion
            Try
                With comm
                    .CommandText = "INSERT INTO alarma_caracteristica (alarma_id,caracteristica_id,valor,opcion) VALUES (?alarma_id,?caracteristica_id,?valor,?opcion)"
                    pm = .Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                    ' Zero ids are sent as NULL, which mirrors the readers turning a NULL id into
                    ' 0.
                    If Me.alarma_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.alarma_id
                    End If
                    pm = .Parameters.Add("?caracteristica_id", MySqlDbType.UInt32, 10)
                    If Me.caracteristica_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.caracteristica_id
                    End If
                    pm = .Parameters.Add("?valor", MySqlDbType.Decimal, 7)
                    ' A valor of 0 is stored as NULL, while for example 2.5 is sent as 2.5;
                    ' CargarFila turns that NULL back into 0, so the value survives a write
                    ' followed by a read.
                    If Me.valor = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.valor
                    End If
                    pm = .Parameters.Add("?opcion", MySqlDbType.VarChar, 60)
                    ' Unlike the other fields, opcion is sent as it is, so an empty string is
                    ' stored as an empty string rather than NULL.
                    pm.Value = Me.opcion
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tr.Commit()
                    End If
                End With
            Catch ex As Exception
                ' Rolls back only a transaction started here, then raises a plain Exception that
                ' holds just the original message, so callers cannot catch the MySQL exception by
                ' its type.
                If _tran Is Nothing Then
                    tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Taken from the INSERT this command just executed, after any commit made above.
            Me.id = comm.LastInsertedId()
            Return comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Writes every column of the row whose id equals this object's id, with the same zero-to-NULL
    ''' mapping as Insert. It returns True whenever no exception occurs, whatever number of rows
    ''' matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim pm As New MySqlParameter
        Dim tr As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            comm.Transaction = tr
            comm.Connection = _Conexion
            Try
                With comm
                    .CommandText = "UPDATE alarma_caracteristica SET alarma_id=?alarma_id,caracteristica_id=?caracteristica_id,valor=?valor,opcion=?opcion WHERE id=?id"
                    pm = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    pm.Value = Me.id
                    pm = .Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                    If Me.alarma_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.alarma_id
                    End If
                    pm = .Parameters.Add("?caracteristica_id", MySqlDbType.UInt32, 10)
                    If Me.caracteristica_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.caracteristica_id
                    End If
                    pm = .Parameters.Add("?valor", MySqlDbType.Decimal, 7)
                    If Me.valor = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.valor
                    End If
                    pm = .Parameters.Add("?opcion", MySqlDbType.VarChar, 60)
                    pm.Value = Me.opcion
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tr.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Sends the id as well: an id of 0 goes out as NULL, while a nonzero id that already exists
    ''' makes ON DUPLICATE KEY UPDATE overwrite that row instead of inserting. Transaction handling
    ''' and error rethrowing follow Insert.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim pm As New MySqlParameter
        Dim tr As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            comm.Transaction = tr
            comm.Connection = _Conexion
            Try
                With comm
                    .CommandText = "INSERT INTO alarma_caracteristica (id,alarma_id,caracteristica_id,valor,opcion) VALUES (?id,?alarma_id,?caracteristica_id,?valor,?opcion)" & vbCrLf &
                        " ON DUPLICATE KEY UPDATE alarma_id=?alarma_id,caracteristica_id=?caracteristica_id,valor=?valor,opcion=?opcion"
                    pm = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    If Me.id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.id
                    End If
                    pm = .Parameters.Add("?alarma_id", MySqlDbType.UInt32, 10)
                    If Me.alarma_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.alarma_id
                    End If
                    pm = .Parameters.Add("?caracteristica_id", MySqlDbType.UInt32, 10)
                    If Me.caracteristica_id = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.caracteristica_id
                    End If
                    pm = .Parameters.Add("?valor", MySqlDbType.Decimal, 7)
                    If Me.valor = 0 Then
                        pm.Value = DBNull.Value
                    Else
                        pm.Value = Me.valor
                    End If
                    pm = .Parameters.Add("?opcion", MySqlDbType.VarChar, 60)
                    pm.Value = Me.opcion
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tr.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive reported id replaces id, so a 0 from the statement leaves the
            ' current id in place; the raw reported value is returned either way.
            If comm.LastInsertedId > 0 Then
                Me.id = comm.LastInsertedId()
            End If
            Return comm.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by this object's id only; the object's fields are left unchanged, and True is
    ''' returned whenever no exception occurs.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim pm As New MySqlParameter
        Dim tr As MySqlTransaction
        Using comm As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then
                _Conexion.Open()
            End If
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            comm.Transaction = tr
            comm.Connection = _Conexion
            Try
                With comm
                    .CommandText = "DELETE FROM alarma_caracteristica WHERE id=?id"
                    pm = .Parameters.Add("?id", MySqlDbType.UInt32, 10)
                    pm.Value = Me.id
                    .ExecuteNonQuery()
                    If _tran Is Nothing Then
                        tr.Commit()
                    End If
                End With
            Catch ex As Exception
                If _tran Is Nothing Then
                    tr.Rollback()
                End If
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function
    ''' <summary>
    ''' Every SELECT in this class formats this list into a FROM clause that aliases the table as a,
    ''' and CargarFila reads exactly these columns by name.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "a.id,a.alarma_id,a.caracteristica_id,a.valor,a.opcion"
        End Get
    End Property
End Class
