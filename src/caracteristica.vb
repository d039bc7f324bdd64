' Maps rows of the MySQL table caracteristica to objects of this class and writes them back. Reads
' build a SELECT from CAMPOS, fill a DataTable and copy each row through CargarFila, so FillList
' and FillBycaracteristica share one rule for turning nulls into defaults. Insert, Update,
' InsertUpdate and Delete share one transaction pattern: they open the connection if it is closed,
' then join the caller's transaction or begin, commit and roll back their own. The caller owns the
' connection and none of these methods closes it. lstAlarmaCaracteristica is neither loaded nor
' saved by any query here.
Imports MySql.Data.MySqlClient
Public Class caracteristica
#Region "Atributos"
    Private _id As Integer
    Private _nombre As String
    Private _evento_d As Integer
    Private _evento_h As Integer
    ''' <summary>
    ''' Kept only in memory: no query reads or writes it, the constructor leaves it unset, and only
    ''' Clone copies it.
    ''' </summary>
    Private _EstadoFila As Char
    Private _lstAlarmaCaracteristica As List(Of modEntitiesAlrero.alarma_caracteristica)

#End Region

#Region "Columns Names"
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal Value As String)
            _nombre = Value
        End Set
    End Property
    Public Property evento_d() As Integer
        Get
            Return _evento_d
        End Get
        Set(ByVal Value As Integer)
            _evento_d = Value
        End Set
    End Property
    Public Property evento_h() As Integer
        Get
            Return _evento_h
        End Get
        Set(ByVal Value As Integer)
            _evento_h = Value
        End Set
    End Property
    Public Property EstadoFila() As Char
        Get
            Return _EstadoFila
        End Get
        Set(ByVal Value As Char)
            _EstadoFila = Value
        End Set
    End Property
    Public Property lstAlarmaCaracteristica() As List(Of modEntitiesAlrero.alarma_caracteristica)
        Get
            ' Created on first read, so callers can add to the list without a null check; a list
            ' assigned through the setter is returned as is.
            If _lstAlarmaCaracteristica Is Nothing Then _lstAlarmaCaracteristica = New List(Of modEntitiesAlrero.alarma_caracteristica)
            Return _lstAlarmaCaracteristica
        End Get
        Set(ByVal value As List(Of modEntitiesAlrero.alarma_caracteristica))
            _lstAlarmaCaracteristica = value
        End Set
    End Property

#End Region
#Region "Funciones Predeterminadas"
    ''' <summary>
    ''' Every column carries the alias c, so any query that uses CAMPOS must name the table with the
    ''' alias c, as the SELECTs below do.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS() As String
    Get
        Return "c.id,c.nombre,c.evento_d,c.evento_h"
    End Get
End Property
''' <summary>
''' These defaults match the ones CargarFila uses for DBNull columns. An id of 0 marks an object
''' that is not yet stored, and InsertUpdate relies on that.
''' </summary>
Sub New()
        id = 0
        nombre = ""
        evento_d = 0
        evento_h = 0
    End Sub

    ''' <summary>
    ''' Copies only the scalar fields. The clone's lstAlarmaCaracteristica is left unset, so its
    ''' getter gives the clone a new empty list rather than sharing this one.
    ''' </summary>
    Function Clone() As caracteristica
        Dim _res As New caracteristica
        With _res
            .id = id
            .nombre = nombre
            .evento_d = evento_d
            .evento_h = evento_h
            .EstadoFila = EstadoFila
        End With
        Return _res
    End Function

    ''' <summary>
    ''' Returns one object for every row in the table, or an empty list when the table is empty. The
    ''' connection is passed ByRef but is never reassigned.
    ''' </summary>
    Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of caracteristica)
        Using cmd As New MySqlCommand
            Dim lst As New List(Of caracteristica)
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caracteristica c"
                .Connection = _Conexion
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                CargarLista(dt, lst)
            End With
            Return lst
        End Using
    End Function

    ''' <summary>
    ''' Appends to Lista without clearing it, so any items already in the list are kept ahead of the
    ''' new rows.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of caracteristica))
        If Dt.Rows.Count > 0 Then
            For Each row As DataRow In Dt.Rows
                Dim O As New caracteristica
                CargarFila(row, O)
                Lista.Add(O)
            Next
        End If
    End Sub

    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As caracteristica)
        ' Each DBNull column becomes 0 or "", the same values the constructor sets. A non-null
        ' value that CType cannot convert throws. EstadoFila and the alarm list are left
        ' untouched.
        If Not Fila("id") Is DBNull.Value Then O.id = CType(Fila("id"), Integer) Else O.id = 0
        If Not Fila("nombre") Is DBNull.Value Then O.nombre = CType(Fila("nombre"), String) Else O.nombre = ""
        If Not Fila("evento_d") Is DBNull.Value Then O.evento_d = CType(Fila("evento_d"), Integer) Else O.evento_d = 0
        If Not Fila("evento_h") Is DBNull.Value Then O.evento_h = CType(Fila("evento_h"), Integer) Else O.evento_h = 0
    End Sub

    Sub FillBycaracteristica(ByVal Id As Integer, ByRef _Conexion As MySqlConnection)
        Using cmd As New MySqlCommand
            With cmd
                .CommandText = "SELECT " & CAMPOS & " FROM caracteristica c WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim da As New MySqlDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)
                ' Only the first matching row is used. When no row has this Id, every field of Me
                ' keeps its previous value, so a miss shows only by checking the fields
                ' afterwards.
                If dt.Rows.Count > 0 Then CargarFila(dt.Rows(0), Me)
            End With
        End Using
    End Sub

    Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            ' BeginTransaction needs an open connection, so a closed connection is opened here and
            ' is still open when the method returns.
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO caracteristica (nombre,evento_d,evento_h) VALUES (?nombre,?evento_d,?evento_h)"
                prm = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                prm.Value = Me.nombre
                prm = cmd.Parameters.Add("?evento_d", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_d
                prm = cmd.Parameters.Add("?evento_h", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_h
                cmd.ExecuteNonQuery()
                ' Commits only a transaction this method began itself. A transaction passed in is
                ' left for the caller to commit or roll back, so several saves can succeed or fail
                ' together.
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                ' Only the message is passed on: the new Exception has neither the original
                ' exception type nor its stack trace.
                Throw New Exception(ex.Message)
            End Try
            ' LastInsertedId is the key the server generated for the new row. Storing it in id
            ' means a later Update or Delete on this object targets that row.
            id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' Returns True whenever no exception is thrown, even if no row has this id,
                ' because the count from ExecuteNonQuery is not checked.
                cmd.CommandText = "UPDATE caracteristica SET nombre=?nombre,evento_d=?evento_d,evento_h=?evento_h WHERE id=?id"
                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                prm.Value = Me.id
                prm = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                prm.Value = Me.nombre
                prm = cmd.Parameters.Add("?evento_d", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_d
                prm = cmd.Parameters.Add("?evento_h", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_h
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

    Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim prm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                cmd.CommandText = "INSERT INTO caracteristica (id,nombre,evento_d,evento_h) VALUES (?id,?nombre,?evento_d,?evento_h)" & vbCrLf & _
                " ON DUPLICATE KEY UPDATE nombre=?nombre,evento_d=?evento_d,evento_h=?evento_h"
                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                ' An id of 0 is sent as NULL, so the server generates a new key for the row. A
                ' nonzero id inserts a row with that key, or, if the key already exists, updates
                ' that row. For example, with id 7 on an existing row 7, the name and events of
                ' row 7 are overwritten.
                If id = 0 Then
                    prm.Value = DBNull.Value
                Else
                    prm.Value = id
                End If
                prm = cmd.Parameters.Add("?nombre", MySqlDbType.VarChar, 150)
                prm.Value = Me.nombre
                prm = cmd.Parameters.Add("?evento_d", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_d
                prm = cmd.Parameters.Add("?evento_h", MySqlDbType.UInt16, 3)
                prm.Value = Me.evento_h
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' id is overwritten only by a positive LastInsertedId, so a reported value of 0 leaves
            ' the current id unchanged. The returned value may still be 0, so callers should read
            ' id rather than the return value.
            If cmd.LastInsertedId > 0 Then id = cmd.LastInsertedId
            Return cmd.LastInsertedId
        End Using
    End Function

    Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim prm As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using cmd As New MySqlCommand
            If _Conexion.State <> ConnectionState.Open Then _Conexion.Open()
            If _tran Is Nothing Then
                Tran = _Conexion.BeginTransaction()
            Else
                Tran = _tran
            End If
            cmd.Transaction = Tran
            cmd.Connection = _Conexion
            Try
                ' Deletes by the current id and returns True even when no row matched. The object
                ' keeps all its field values, id included, after the row is removed.
                cmd.CommandText = "DELETE FROM caracteristica WHERE id=?id"
                prm = cmd.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                prm.Value = id
                cmd.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Using
    End Function

#End Region

End Class
