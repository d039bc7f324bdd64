' Maps rows of the mantenimiento_aviso MySQL table to objects and back. All four readers build a
' DataTable and pass its rows through CargarLista and CargarFila, which turn DBNull columns into
' 0. Insert, Update, InsertUpdate and Delete share one pattern: open the connection if it is
' closed, then use the caller's transaction or begin their own, and commit or roll back only a
' transaction they began. The related service and contact objects are loaded lazily through the
' session connection the first time their properties are read.
Option Strict Off


Imports System
Imports System.Data
Imports MySql.Data.MySqlClient

Public Class mantenimiento_aviso

    ''' <summary>
    ''' Holds 0 until the row is stored; Insert and InsertUpdate overwrite it with the key the
    ''' database reports.
    ''' </summary>
    Public Property id As Integer
    Public Property contacto_id As Integer
    Public Property mantenimiento_servicio_id As Integer
    ''' <summary>
    ''' In the write methods, `= Nothing` on an Integer is true for 0, so a count of 0 is written as
    ''' NULL, and CargarFila reads that NULL back as 0.
    ''' </summary>
    Public Property cantidad_avisos_hechos As Integer

    ''' <summary>
    ''' Clone copies this flag, but none of the queries in this class read or write it.
    ''' </summary>
    Public Property EstadoFila As Char
    
    Private _Mantenimiento_servicio As mantenimiento_servicio
    Public Property Mantenimiento_servicio() As mantenimiento_servicio
        Get
            ' The object is created before the id check, so with mantenimiento_servicio_id = 0 the
            ' getter returns an empty default object instead of Nothing. Once cached, it is not
            ' reloaded if mantenimiento_servicio_id changes later.
            If _Mantenimiento_servicio Is Nothing Then
                _Mantenimiento_servicio = New mantenimiento_servicio
                If _mantenimiento_servicio_id > 0 Then _Mantenimiento_servicio.FillBymantenimiento_servicio(_mantenimiento_servicio_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Mantenimiento_servicio
        End Get
        Set(value As mantenimiento_servicio)
            _Mantenimiento_servicio = value
        End Set
    End Property
    
    Private _Contacto As contacto
    Public Property Contacto() As contacto
        Get
            If _Contacto Is Nothing Then
                _Contacto = New contacto
                ' Same lazy rule as Mantenimiento_servicio: with contacto_id = 0 an empty contacto
                ' is returned, and later changes to contacto_id do not refresh the cached object.
                If _contacto_id > 0 Then _Contacto.FillBycontacto(_contacto_id, ClsVariablesSesion.Instancia.getConn)
            End If
            Return _Contacto
        End Get
        Set(value As contacto)
            _Contacto = value
        End Set
    End Property
    
    ''' <summary>
    ''' Every SELECT in this class aliases the table as m to match these prefixes. CargarFila reads
    ''' columns by name, so their order here does not matter, but each name must exist in the
    ''' result.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "m.id,m.contacto_id,m.mantenimiento_servicio_id,m.cantidad_avisos_hechos"
        End Get
    End Property

    ''' <summary>
    ''' EstadoFila is not set here, so it keeps the default Char value.
    ''' </summary>
    Public Sub New()
        id = 0
        contacto_id = 0
        mantenimiento_servicio_id = 0
        cantidad_avisos_hechos = 0
    End Sub

    ''' <summary>
    ''' Copies every column and EstadoFila. The Mantenimiento_servicio and Contacto objects are not
    ''' copied, so the clone loads its own on first access.
    ''' </summary>
    Public Function Clone() As mantenimiento_aviso
        Dim O As New mantenimiento_aviso
        With O

            .id = id
            .contacto_id = contacto_id
            .mantenimiento_servicio_id = mantenimiento_servicio_id
            .cantidad_avisos_hechos = cantidad_avisos_hechos
            .EstadoFila = EstadoFila
        End With
        Return O
    End Function

    ''' <summary>
    ''' Returns every row of the table in no set order. The adapter's Fill opens a closed connection
    ''' and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion as MySqlConnection) As List(Of mantenimiento_aviso)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of mantenimiento_aviso)

            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento_aviso m"
                .Connection = _Conexion

                Dim dad As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                dad.Fill(Dt)

                CargarLista(Dt, Lista)

            End With
            Return Lista
        End Using
    End Function

    Public Shared Function FillListByMantenimiento_servicio(mantenimiento_servicio_id As Integer, ByRef _Conexion as MySqlConnection) As List(Of mantenimiento_aviso)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of mantenimiento_aviso)

            With _cmd
                ' The vbCrLf keeps the appended WHERE clause from running into the table alias.
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento_aviso m" & vbCrLf
                .CommandText &= "WHERE mantenimiento_servicio_id = ?mantenimiento_servicio_id"
                .Parameters.AddWithValue("?mantenimiento_servicio_id", mantenimiento_servicio_id)
                .Connection = _Conexion

                Dim dad As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                dad.Fill(Dt)

                CargarLista(Dt, Lista)
                
            End With
            Return Lista
        End Using
    End Function
    
    ''' <summary>
    ''' An unknown contacto_id yields an empty list rather than an error.
    ''' </summary>
    Public Shared Function FillListByContacto(contacto_id As Integer, ByRef _Conexion as MySqlConnection) As List(Of mantenimiento_aviso)
        Using _cmd As New MySqlCommand
            Dim Lista As New List(Of mantenimiento_aviso)

            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento_aviso m" & vbCrLf
                .CommandText &= "WHERE contacto_id = ?contacto_id"
                .Parameters.AddWithValue("?contacto_id", contacto_id)
                .Connection = _Conexion

                Dim dad As New MySqlDataAdapter(_cmd)
                Dim Dt As New DataTable
                dad.Fill(Dt)

                CargarLista(Dt, Lista)
                
            End With
            Return Lista
        End Using
    End Function
    
    ''' <summary>
    ''' Appends to the list it is given and does not clear it. An empty table leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista as List(Of mantenimiento_aviso))
        If Dt.Rows.Count > 0 Then
            For Each Fila As DataRow In Dt.Rows
                Dim O As New mantenimiento_aviso
                CargarFila(Fila, O)
                Lista.Add(O)
            Next 
        End If
    End Sub
    
    Private Shared Sub CargarFila(ByRef Fila as DataRow, ByRef O as mantenimiento_aviso)
        ' Each column is mapped on its own: DBNull becomes 0, and a value outside the Integer
        ' range makes CType raise an OverflowException.
        If Not Fila("id") Is DBNull.Value Then O.id = CType(Fila("id"), Integer) Else O.id = 0 
        If Not Fila("contacto_id") Is DBNull.Value Then O.contacto_id = CType(Fila("contacto_id"), Integer) Else O.contacto_id = 0 
        If Not Fila("mantenimiento_servicio_id") Is DBNull.Value Then O.mantenimiento_servicio_id = CType(Fila("mantenimiento_servicio_id"), Integer) Else O.mantenimiento_servicio_id = 0 
        If Not Fila("cantidad_avisos_hechos") Is DBNull.Value Then O.cantidad_avisos_hechos = CType(Fila("cantidad_avisos_hechos"), Integer) Else O.cantidad_avisos_hechos = 0 
    End Sub

    ''' <summary>
    ''' Loads into the current instance. If no row matches Id, every field keeps its previous value,
    ''' so callers cannot tell "not found" from the object's state alone.
    ''' </summary>
    Public Sub FillBymantenimiento_aviso(Id As Integer, ByRef _Conexion as MySqlConnection)
        Using _cmd As New MySqlCommand
            With _cmd
                .CommandText = "SELECT " & CAMPOS & " FROM mantenimiento_aviso m WHERE id=?id"
                .Connection = _Conexion
                .Parameters.AddWithValue("id", Id)
                Dim dad As New MySqlDataAdapter(_cmd)
                Dim dt As New DataTable
                dad.Fill(dt)
                If dt.Rows.Count > 0 Then
                    Dim Fila As DataRow = dt.Rows(0)
                    CargarFila(Fila, Me)
                End If
            End With
        End Using
    End Sub
    
    ''' <summary>
    ''' id is left out of the INSERT, so the database chooses the key. Returns that key and also
    ''' stores it in id. Any failure is rethrown as a plain Exception carrying only the message, so
    ''' the original exception type and stack trace are lost.
    ''' </summary>
    Public Function Insert(ByRef _Conexion as MySqlConnection, Optional ByRef _tran as MySqlTransaction = Nothing) as Integer
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Query As New MySqlCommand
            ' A connection opened here is left open when the method returns.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            ' With a caller transaction, commit and rollback are left to the caller; otherwise
            ' this method owns the transaction it begins.
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Query.Transaction = Tran
            Query.Connection = _Conexion
            
            Try
                Query.CommandText = "INSERT INTO mantenimiento_aviso (contacto_id,mantenimiento_servicio_id,cantidad_avisos_hechos) VALUES (?contacto_id,?mantenimiento_servicio_id,?cantidad_avisos_hechos)"

                _Parameter = Query.Parameters.Add("?contacto_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = contacto_id
                _Parameter = Query.Parameters.Add("?mantenimiento_servicio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = mantenimiento_servicio_id
                _Parameter = Query.Parameters.Add("?cantidad_avisos_hechos", MySqlDbType.UInt32, 10)
                If cantidad_avisos_hechos = Nothing Then _Parameter.Value = DBNull.Value Else _Parameter.Value = cantidad_avisos_hechos

                Query.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            
            ' LastInsertedId is a Long; assigning it to the Integer id relies on Option Strict Off
            ' for the implicit narrowing.
            id = Query.LastInsertedId
            Return Query.LastInsertedId
        End Using
    End Function
    
    ''' <summary>
    ''' Returns True whenever no exception occurs, even when no row has this id, because the
    ''' affected-row count from ExecuteNonQuery is ignored.
    ''' </summary>
    Public Function Update(ByRef _Conexion as MySqlConnection, Optional ByRef _tran as MySqlTransaction = Nothing) as Boolean
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Query As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Query.Transaction = Tran
            Query.Connection = _Conexion
            
            Try
                Query.CommandText = "UPDATE mantenimiento_aviso SET contacto_id=?contacto_id,mantenimiento_servicio_id=?mantenimiento_servicio_id,cantidad_avisos_hechos=?cantidad_avisos_hechos WHERE id=?id"

                _Parameter = Query.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Parameter.Value = id
                _Parameter = Query.Parameters.Add("?contacto_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = contacto_id
                _Parameter = Query.Parameters.Add("?mantenimiento_servicio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = mantenimiento_servicio_id
                _Parameter = Query.Parameters.Add("?cantidad_avisos_hechos", MySqlDbType.UInt32, 10)
                ' As in Insert, a count of 0 is stored as NULL.
                If cantidad_avisos_hechos = Nothing Then _Parameter.Value = DBNull.Value Else _Parameter.Value = cantidad_avisos_hechos

                Query.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            
            Return True
        End Using
    End Function
    
    ''' <summary>
    ''' Inserts a row, or updates the existing one when the id collides with a key. An id of 0 is
    ''' sent as NULL, letting the database choose the key; for example, if it assigns 57, the
    ''' object's id becomes 57.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion as MySqlConnection, Optional ByRef _tran as MySqlTransaction = Nothing) as Integer
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Query As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Query.Transaction = Tran
            Query.Connection = _Conexion
            
            Try
                Query.CommandText = "INSERT INTO mantenimiento_aviso (id,contacto_id,mantenimiento_servicio_id,cantidad_avisos_hechos) VALUES (?id,?contacto_id,?mantenimiento_servicio_id,?cantidad_avisos_hechos)" & vbNewLine & _
                    " ON DUPLICATE KEY UPDATE contacto_id=?contacto_id,mantenimiento_servicio_id=?mantenimiento_servicio_id,cantidad_avisos_hechos=?cantidad_avisos_hechos"

                _Parameter = Query.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                ' For an Integer, `id = Nothing` means id = 0.
                If id = Nothing Then _Parameter.Value = DBNull.Value Else _Parameter.Value = id
                _Parameter = Query.Parameters.Add("?contacto_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = contacto_id
                _Parameter = Query.Parameters.Add("?mantenimiento_servicio_id", MySqlDbType.UInt32, 10)
                _Parameter.Value = mantenimiento_servicio_id
                _Parameter = Query.Parameters.Add("?cantidad_avisos_hechos", MySqlDbType.UInt32, 10)
                If cantidad_avisos_hechos = Nothing Then _Parameter.Value = DBNull.Value Else _Parameter.Value = cantidad_avisos_hechos

                Query.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' The > 0 guard keeps the current id when the command reports no new key, which can
            ' happen when an existing row was updated.
            If Query.LastInsertedId > 0 Then id = Query.LastInsertedId
            Return Query.LastInsertedId
        End Using
    End Function
    
    ''' <summary>
    ''' Returns True when no exception occurs, whether or not a row was deleted. The object's
    ''' fields, including id, are left as they were.
    ''' </summary>
    Public Function Delete(ByRef _Conexion as MySqlConnection, Optional ByRef _tran as MySqlTransaction = Nothing) as Boolean
        Dim _Parameter As New MySqlParameter
        Dim Tran As MySqlTransaction
        Using Query As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then Tran = _Conexion.BeginTransaction() Else Tran = _tran
            Query.Transaction = Tran
            Query.Connection = _Conexion
            
            Try
                Query.CommandText = "DELETE FROM mantenimiento_aviso WHERE id=?id"

                ' Only id identifies the row to remove; the other fields play no part in the
                ' delete.
                _Parameter = Query.Parameters.Add("?id", MySqlDbType.UInt24, 5)
                _Parameter.Value = id

                Query.ExecuteNonQuery()
                If _tran Is Nothing Then Tran.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then Tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
            
            Return True
        End Using
    End Function
    
End Class
