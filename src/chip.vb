' Maps rows of the MySQL `chip` table to objects and back. Each instance holds one row's columns
' in private fields behind plain properties. The shared list loaders and the instance `Fill*`
' methods select the columns named in `CAMPOS` into a `DataTable` and turn rows into objects
' through `CargarLista` and `CargarFila`. `Insert`, `Update`, `InsertUpdate` and `Delete` each
' open a closed connection, then either join the caller's transaction or run and finish their own.
' `Equipo_vehiculo` loads the linked record on first read and caches it, and `vImeiVehiculo`
' builds a display label from that cached record.
Imports MySql.Data.MySqlClient

Public Class chip    
    
    ''' <summary>
    ''' Zero means the row has not been stored. `Insert` replaces it with the generated key, and
    ''' `InsertUpdate` sends NULL for it.
    ''' </summary>
    Private _id As Integer
    Private _imei As String
    Private _empresa As String
    Private _numero As String
    Private _servicio As String
    Private _costo_fijo As Decimal
    Private _costo_variable As Decimal
    ''' <summary>
    ''' Zero stands for "no linked record". The write methods send NULL for zero, and `CargarFila`
    ''' turns a NULL back into zero, so the two forms round-trip.
    ''' </summary>
    Private _equipo_vehiculo_id As Integer
    ''' <summary>
    ''' No query in this class reads or writes this value; only `Clone` copies it. The constructor
    ''' does not set it, so a new instance holds the default `Char`.
    ''' </summary>
    Private _EstadoFila As Char
    ''' <summary>
    ''' Filled by the `Equipo_vehiculo` getter on first read and kept from then on. The getter does
    ''' not compare it with `_equipo_vehiculo_id` again, so changing that id later leaves this
    ''' object as it was until the setter replaces it.
    ''' </summary>
    Private _Equipo_vehiculo As equipo_vehiculo

    Property id As Integer 
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set 
    End Property
    
    Property imei As String 
        Get
            Return _imei
        End Get
        Set(value As String)
            _imei = value
        End Set 
    End Property
    
    Property empresa As String 
        Get
            Return _empresa
        End Get
        Set(value As String)
            _empresa = value
        End Set 
    End Property
    
    Property numero As String 
        Get
            Return _numero
        End Get
        Set(value As String)
            _numero = value
        End Set 
    End Property
    
    Property servicio As String 
        Get
            Return _servicio
        End Get
        Set(value As String)
            _servicio = value
        End Set 
    End Property
    
    Property costo_fijo As Decimal 
        Get
            Return _costo_fijo
        End Get
        Set(value As Decimal)
            _costo_fijo = value
        End Set 
    End Property
    
    Property costo_variable As Decimal 
        Get
            Return _costo_variable
        End Get
        Set(value As Decimal)
            _costo_variable = value
        End Set 
    End Property
    
    Property equipo_vehiculo_id As Integer 
        Get
            Return _equipo_vehiculo_id
        End Get
        Set(value As Integer)
            _equipo_vehiculo_id = value
        End Set 
    End Property
    
    Property EstadoFila As Char 
        Get
            Return _EstadoFila
        End Get
        Set(value As Char)
            _EstadoFila = value
        End Set 
    End Property  

    ''' <summary>
    ''' On the first read this creates an `equipo_vehiculo` and fills it only when the link id is
    ''' positive, using `_conn` or, if that is Nothing, the session connection. With an id of zero
    ''' the cached result is an empty object, not Nothing. Once cached, later reads ignore `_conn`.
    ''' </summary>
    Public Property Equipo_vehiculo(Optional _conn As MySqlConnection = Nothing) As equipo_vehiculo
        Get
            If _Equipo_vehiculo Is Nothing Then
                _Equipo_vehiculo = New equipo_vehiculo
                If _equipo_vehiculo_id>0 Then
                    If _conn Is Nothing Then
                        _conn = ClsVariablesSesion.Instancia.getConn
                    End If
                    _Equipo_vehiculo.FillByequipo_vehiculo(_equipo_vehiculo_id, _conn)
                End If
            End If
            Return _Equipo_vehiculo
        End Get
        Set(value As equipo_vehiculo)
            _Equipo_vehiculo = value
        End Set
    End Property

    ''' <summary>
    ''' Every column carries the alias `c`, so each query using this list must alias the table as
    ''' `c`. The prefix also keeps `id` unambiguous in `FillListActivos`, which joins
    ''' `equipo_vehiculo`. `CargarFila` reads columns by name, so their order here does not matter.
    ''' </summary>
    Public Shared ReadOnly Property CAMPOS As String
        Get
            Return "c.id,c.imei,c.empresa,c.numero,c.servicio,c.costo_fijo,c.costo_variable,c.equipo_vehiculo_id"
        End Get
    End Property 
    
    ''' <summary>
    ''' Strings start as "" rather than Nothing, which matches how `CargarFila` maps NULLs and how
    ''' the write methods test `servicio` for "".
    ''' </summary>
    Public Sub New()
         _id = 0
         _imei = ""
         _empresa = ""
         _numero = ""
         _servicio = ""
         _costo_fijo = 0
         _costo_variable = 0
         _equipo_vehiculo_id = 0
    End Sub
    
    ''' <summary>
    ''' Copies every scalar field, including `EstadoFila`, but not the cached linked record. The
    ''' copy therefore loads its own `equipo_vehiculo` on first read.
    ''' </summary>
    Public Function Clone() As chip
        Dim ObjetoCopia = New chip
        With ObjetoCopia
             .id = _id
             .imei = _imei
             .empresa = _empresa
             .numero = _numero
             .servicio = _servicio
             .costo_fijo = _costo_fijo
             .costo_variable = _costo_variable
             .equipo_vehiculo_id = _equipo_vehiculo_id
             .EstadoFila = _EstadoFila
        End With
        Return ObjetoCopia
    End Function
    
    ''' <summary>
    ''' Returns every row in whatever order the server sends, since there is no ORDER BY. An empty
    ''' table yields an empty list, never Nothing. `DbDataAdapter.Fill` opens a closed connection
    ''' itself and closes it again afterwards.
    ''' </summary>
    Public Shared Function FillList(ByRef _Conexion As MySqlConnection) As List(Of chip)
        Using Comando As New MySqlCommand
            Dim myLista = New List(Of chip)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM chip c"
                .Connection = _Conexion                                            
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Chips stored without a link hold NULL in the column, so calling this with 0 does not return
    ''' them: NULL never equals 0 in SQL.
    ''' </summary>
    Public Shared Function FillListByEquipo_vehiculo(equipo_vehiculo_id As Integer, ByRef _Conexion As MySqlConnection) As List(Of chip)
        Using Comando As New MySqlCommand
            Dim myLista = New List(Of chip)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM chip c" & vbNewLine & _
                               "WHERE equipo_vehiculo_id = ?equipo_vehiculo_id"
                .Parameters.AddWithValue("?equipo_vehiculo_id", equipo_vehiculo_id)
                .Connection = _Conexion                                            
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Appends to the given list without clearing it first, so passing a non-empty list mixes old
    ''' and new items.
    ''' </summary>
    Private Shared Sub CargarLista(ByRef Dt As DataTable, ByRef Lista As List(Of chip))
        Dim Fila As DataRow
        If Dt.Rows.Count > 0 Then
             For Each Fila In Dt.Rows
                 Dim chipAux As New chip
                 CargarFila(Fila, chipAux)
                 Lista.Add(chipAux)
             Next
        End If
    End Sub

    ''' <summary>
    ''' Reads each column by name and replaces DBNull with 0 or "". For example, a row whose
    ''' `servicio` is NULL gives `servicio` = "", and a later `Update` writes NULL back because ""
    ''' is sent as DBNull. The assignments from `Object` rely on implicit conversion. A column left
    ''' out of the select would make the lookup throw.
    ''' </summary>
    Private Shared Sub CargarFila(ByRef Fila As DataRow, ByRef O As chip)
          If Fila("id") IsNot DBNull.Value Then
               O.id = Fila("id")
          Else
               O.id = 0
          End If
          If Fila("imei") IsNot DBNull.Value Then
               O.imei = Fila("imei")
          Else
               O.imei = ""
          End If
          If Fila("empresa") IsNot DBNull.Value Then
               O.empresa = Fila("empresa")
          Else
               O.empresa = ""
          End If
          If Fila("numero") IsNot DBNull.Value Then
               O.numero = Fila("numero")
          Else
               O.numero = ""
          End If
          If Fila("servicio") IsNot DBNull.Value Then
               O.servicio = Fila("servicio")
          Else
               O.servicio = ""
          End If
          If Fila("costo_fijo") IsNot DBNull.Value Then
               O.costo_fijo = Fila("costo_fijo")
          Else
               O.costo_fijo = 0
          End If
          If Fila("costo_variable") IsNot DBNull.Value Then
               O.costo_variable = Fila("costo_variable")
          Else
               O.costo_variable = 0
          End If
          If Fila("equipo_vehiculo_id") IsNot DBNull.Value Then
               O.equipo_vehiculo_id = Fila("equipo_vehiculo_id")
          Else
               O.equipo_vehiculo_id = 0
          End If
    End Sub     

    ''' <summary>
    ''' Loads only the first matching row into this instance. If nothing matches, every field keeps
    ''' its previous value, so callers cannot tell a miss from a hit by the fields alone.
    ''' </summary>
    Public Sub FillBychip(idChip As Integer,ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                 .CommandText = "SELECT " & CAMPOS & " FROM chip c " & _
                                "WHERE id=?id"
                 .Connection = _Conexion
                 .Parameters.AddWithValue("id", idChip)
                 Dim Adaptador As New MySqlDataAdapter(Comando)
                 Dim Dt As New DataTable
                 Adaptador.Fill(Dt)
                 If Dt.Rows.Count > 0 Then
                     CargarFila(Dt.Rows(0), Me)
                 End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' When several chips share the same link, only the first row returned is loaded.
    ''' </summary>
    Public Sub FillByEquipoVehiculo(equipo_vehiculo_id As Integer,ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                 .CommandText = "SELECT " & CAMPOS & " FROM chip c " & _
                                "WHERE equipo_vehiculo_id=?equipo_vehiculo_id"
                 .Connection = _Conexion
                 .Parameters.AddWithValue("equipo_vehiculo_id", equipo_vehiculo_id)
                 Dim Adaptador As New MySqlDataAdapter(Comando)
                 Dim Dt As New DataTable
                 Adaptador.Fill(Dt)
                 If Dt.Rows.Count > 0 Then
                     CargarFila(Dt.Rows(0), Me)
                 End If
            End With
        End Using
    End Sub    
        
    ''' <summary>
    ''' The key is left to the database and read back through `LastInsertedId`, which is stored in
    ''' `id` and also returned. When the caller passes `_tran`, commit and rollback are left to the
    ''' caller. On failure the caller receives a plain `Exception` carrying only the original
    ''' message.
    ''' </summary>
    Public Function Insert(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer 
        Dim Param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using Comando As New MySqlCommand
            ' The connection is opened here if needed and left open afterwards; closing it is the
            ' caller's job.
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            Comando.Transaction = tr
            Comando.Connection = _Conexion         
            Try
              Comando.CommandText="INSERT INTO chip " & _
              "(imei,empresa,numero,servicio,costo_fijo,costo_variable,equipo_vehiculo_id) " & _
              "VALUES (?imei,?empresa,?numero,?servicio,?costo_fijo,?costo_variable,?equipo_vehiculo_id)" 
              Param = Comando.Parameters.Add("?imei",MySqlDbType.VarChar,30)
              Param.Value = imei        
              Param = Comando.Parameters.Add("?empresa",MySqlDbType.VarChar,10)
              Param.Value = empresa        
              Param = Comando.Parameters.Add("?numero",MySqlDbType.String,20)
              Param.Value = numero        
              Param = Comando.Parameters.Add("?servicio",MySqlDbType.VarChar,250)
              ' An empty `servicio` is stored as NULL, and a zero link id below is stored as NULL
              ' in the same way, keeping the round-trip with `CargarFila`.
              If servicio="" Then
                  Param.Value = DBNull.Value
              Else
                  Param.Value = servicio
              End If
              Param = Comando.Parameters.Add("?costo_fijo",MySqlDbType.Decimal,7)
              Param.Value = costo_fijo        
              Param = Comando.Parameters.Add("?costo_variable",MySqlDbType.Decimal,7)
              Param.Value = costo_variable        
              Param = Comando.Parameters.Add("?equipo_vehiculo_id",MySqlDbType.Int32,11)
              If equipo_vehiculo_id=0 Then
                  Param.Value = DBNull.Value
              Else
                  Param.Value = equipo_vehiculo_id
              End If
              Comando.ExecuteNonQuery()                  
              If _tran Is Nothing Then tr.Commit()                  
              
            Catch ex As Exception
              If _tran Is Nothing Then tr.Rollback()                  
              Throw New Exception(ex.Message)
            End Try
            ' This runs after the commit, or, with a caller's transaction, before that transaction
            ' is finished. So `id` keeps the new value even if the caller later rolls back.
            id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        End Using
    End Function
        
    ''' <summary>
    ''' Matches the row by `id`. The affected-row count from `ExecuteNonQuery` is ignored, so this
    ''' returns True whenever no exception occurs, even when `id` is 0 or no row matched.
    ''' </summary>
    Public Function Update(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean 
        Dim Param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            Comando.Transaction = tr
            Comando.Connection = _Conexion         
            Try
              Comando.CommandText="UPDATE chip " & _
              "SET imei=?imei,empresa=?empresa,numero=?numero,servicio=?servicio,costo_fijo=?costo_fijo,costo_variable=?costo_variable,equipo_vehiculo_id=?equipo_vehiculo_id " & _
              "WHERE id=?id" 
              Param = Comando.Parameters.Add("?id",MySqlDbType.UInt32,10)
              Param.Value = id        
              Param = Comando.Parameters.Add("?imei",MySqlDbType.VarChar,30)
              Param.Value = imei        
              Param = Comando.Parameters.Add("?empresa",MySqlDbType.VarChar,10)
              Param.Value = empresa        
              Param = Comando.Parameters.Add("?numero",MySqlDbType.String,20)
              Param.Value = numero        
              Param = Comando.Parameters.Add("?servicio",MySqlDbType.VarChar,250)
              If servicio="" Then
                  Param.Value = DBNull.Value
              Else
                  Param.Value = servicio
              End If
              Param = Comando.Parameters.Add("?costo_fijo",MySqlDbType.Decimal,7)
              Param.Value = costo_fijo        
              Param = Comando.Parameters.Add("?costo_variable",MySqlDbType.Decimal,7)
              Param.Value = costo_variable        
              Param = Comando.Parameters.Add("?equipo_vehiculo_id",MySqlDbType.Int32,11)
              If equipo_vehiculo_id=0 Then
                  Param.Value = DBNull.Value
              Else
                  Param.Value = equipo_vehiculo_id
              End If
              Comando.ExecuteNonQuery()                  
              If _tran Is Nothing Then tr.Commit()                  
              
            Catch ex As Exception
              If _tran Is Nothing Then tr.Rollback()                  
              Throw New Exception(ex.Message)
            End Try
            Return true
        End Using
     End Function     

    ''' <summary>
    ''' A zero `id` is sent as NULL. When the values collide with an existing key, the ON DUPLICATE
    ''' KEY branch overwrites that row's columns with this object's values instead of adding a row.
    ''' Transaction handling and error rethrowing follow `Insert`.
    ''' </summary>
    Public Function InsertUpdate(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Integer
        Dim Param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            Comando.Transaction = tr
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "INSERT INTO chip " & _
                "(id,imei,empresa,numero,servicio,costo_fijo,costo_variable,equipo_vehiculo_id) " & _
                "VALUES (?id,?imei,?empresa,?numero,?servicio,?costo_fijo,?costo_variable,?equipo_vehiculo_id)" & vbNewLine & _
                " ON DUPLICATE KEY " & _
                "UPDATE imei=?imei,empresa=?empresa,numero=?numero,servicio=?servicio,costo_fijo=?costo_fijo,costo_variable=?costo_variable,equipo_vehiculo_id=?equipo_vehiculo_id"
                Param = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                If id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = id
                End If
                Param = Comando.Parameters.Add("?imei", MySqlDbType.VarChar, 30)
                Param.Value = imei
                Param = Comando.Parameters.Add("?empresa", MySqlDbType.VarChar, 10)
                Param.Value = empresa
                Param = Comando.Parameters.Add("?numero", MySqlDbType.String, 20)
                Param.Value = numero
                Param = Comando.Parameters.Add("?servicio", MySqlDbType.VarChar, 250)
                If servicio = "" Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = servicio
                End If
                Param = Comando.Parameters.Add("?costo_fijo", MySqlDbType.Decimal, 7)
                Param.Value = costo_fijo
                Param = Comando.Parameters.Add("?costo_variable", MySqlDbType.Decimal, 7)
                Param.Value = costo_variable
                Param = Comando.Parameters.Add("?equipo_vehiculo_id", MySqlDbType.Int32, 11)
                If equipo_vehiculo_id = 0 Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = equipo_vehiculo_id
                End If
                
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            ' Only a positive value reported by the driver replaces `id`, so an existing `id`
            ' survives when no new key was produced. The return value can be 0 even when the
            ' statement succeeded.
            If Comando.LastInsertedId > 0 Then id = Comando.LastInsertedId
            Return Comando.LastInsertedId
        End Using
    End Function

    ''' <summary>
    ''' Deletes by `id` only. It returns True whenever no exception occurs, including when no row
    ''' had that id.
    ''' </summary>
    Public Function Delete(ByRef _Conexion As MySqlConnection, Optional ByRef _tran As MySqlTransaction = Nothing) As Boolean
        Dim Param As New MySqlParameter
        Dim tr As MySqlTransaction
        Using Comando As New MySqlCommand
            If _Conexion.State = ConnectionState.Closed Then _Conexion.Open()
            If _tran Is Nothing Then
                tr = _Conexion.BeginTransaction
            Else
                tr = _tran
            End If
            Comando.Transaction = tr
            Comando.Connection = _Conexion
            Try
                Comando.CommandText = "DELETE FROM chip WHERE id=?id"
                Param = Comando.Parameters.Add("?id", MySqlDbType.UInt32, 10)
                Param.Value = id
                Comando.ExecuteNonQuery()
                If _tran Is Nothing Then tr.Commit()
            Catch ex As Exception
                If _tran Is Nothing Then tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
            Return true
        End Using
    End Function 
    
    ''' <summary>
    ''' Builds "imei - marca chapa"; for example imei "A1", marca "M" and chapa "X9" give "A1 - M
    ''' X9". The first read triggers the lazy load through the session connection. The second getter
    ''' call returns the same cached object, so it does not query again.
    ''' </summary>
    Public ReadOnly Property vImeiVehiculo() As String
        Get
            Return imei & " - " & Equipo_vehiculo(Nothing).Vehiculo.marca & " " & Equipo_vehiculo(Nothing).Vehiculo.chapa    
        End Get
    End Property

    ''' <summary>
    ''' The `MDID` argument is matched against the `imei` column; only the first matching row is
    ''' loaded, and a miss leaves the fields unchanged.
    ''' </summary>
    Public Sub FillByMDID(MDID As String,ByRef _Conexion As MySqlConnection)
        Using Comando As New MySqlCommand
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM chip c WHERE imei=?imei"
                .Connection = _Conexion
                .Parameters.AddWithValue("imei", MDID)
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                If Dt.Rows.Count > 0 Then
                    CargarFila(Dt.Rows(0), Me)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' A link counts as active when its `fechabaja` is NULL or not yet past. A chip is returned
    ''' when it has no link, or when its link is not among the active ids. For example, a link whose
    ''' `fechabaja` was yesterday makes the chip available, while one due tomorrow does not. A link
    ''' to an id absent from `equipo_vehiculo` also counts as available.
    ''' </summary>
    Public Shared Function FillListDisponibles(ByRef _Conexion As MySqlConnection) As List(Of chip)
        Using Comando As New MySqlCommand
            Dim myLista = New List(Of chip)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM chip c" & vbNewLine & _
                               "WHERE c.equipo_vehiculo_id not in (select id from equipo_vehiculo where isnull(fechabaja) or fechabaja>=now()) or ISNULL(c.equipo_vehiculo_id)"
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function

    ''' <summary>
    ''' Uses the same activity test as `FillListDisponibles`, but through an inner join. Chips with
    ''' a NULL link, or with a link to a missing record, are therefore excluded here, whereas
    ''' `FillListDisponibles` includes them.
    ''' </summary>
    Public Shared Function FillListActivos(ByRef _Conexion As MySqlConnection) As List(Of chip)
        Using Comando As New MySqlCommand
            Dim myLista = New List(Of chip)
            With Comando
                .CommandText = "SELECT " & CAMPOS & " FROM chip c" & vbNewLine & _
                               " JOIN equipo_vehiculo ev on ev.id=c.equipo_vehiculo_id" & vbNewLine & _
                               " WHERE ev.fechabaja>=NOW() OR ISNULL(ev.fechabaja)"
                .Connection = _Conexion
                Dim Adaptador As New MySqlDataAdapter(Comando)
                Dim Dt As New DataTable
                Adaptador.Fill(Dt)
                CargarLista(Dt, myLista)
            End With
            Return myLista
        End Using
    End Function
    
End Class
