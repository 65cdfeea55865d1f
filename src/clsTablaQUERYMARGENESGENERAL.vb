''' <summary>
''' Caches rows from a per-product totals query in a DataTable and exposes one row at a time through
''' field-backed properties, in the manner of a recordset cursor. RecargaDatosTabla or EjecutaQry
''' fill Datos; the Move methods, the Indice setter and Buscar copy a row into the private fields
''' through CargaDatos, and callers read or change those fields through the properties. Guardar and
''' Eliminar send the current fields to the QUERY table keyed by KOPRCT, then mirror a successful
''' change in the cached rows. NuevoRegistro switches Guardar from update to insert until an insert
''' succeeds or Cancelar is called. Guardar, Eliminar and EjecutaQry open the shared oCon and close
''' it before returning.
''' </summary>
Public Class clsTablaQUERYMARGENESGENERAL


    ' The account and the server come from the setting, not from the code.
    Private lcl_ConnectionString As String = sConexion
    ''' <summary>
    ''' Only Tabla returns this value; the statements in Guardar and Eliminar name QUERY themselves.
    ''' </summary>
    Private lcl_Tabla As String = "QUERY"
    Private lcl_DireccionDatos As String = ""
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""
    ''' <summary>
    ''' -1 means no current row; RecargaDatosTabla sets it to 0 or -1, and the Move methods and the
    ''' Indice setter keep it within 0 to Rows.Count - 1.
    ''' </summary>
    Private lcl_Indice As Integer = -1
    ''' <summary>
    ''' Snapshot of the row count, set by RecargaDatosTabla from Fill and by CuentaRegistros; unlike
    ''' Count it does not follow later changes to Datos, yet the Indice setter checks against it.
    ''' </summary>
    Private lcl_CantidadRegistros As Integer
    ''' <summary>
    ''' BOF and EOF start False and change only in the Move methods.
    ''' </summary>
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean
    ''' <summary>
    ''' Expected to hold SqlParameter objects; EjecutaQry adds each one to its command and releases
    ''' them afterwards, so the same collection can serve several calls.
    ''' </summary>
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "KOPRCT"
    ''' <summary>
    ''' The fields from here to lcl_MARCA hold the current row: CargaDatos fills them, LimpiaDatos
    ''' resets them and Guardar writes them back.
    ''' </summary>
    Private lcl_KOPRCT As String
    Private lcl_NOKOPR As String
    Private lcl_CANTIDAD As Double
    Private lcl_MONTO As Double
    Private lcl_COSTO As Double
    Private lcl_MARGEN As Double
    Private lcl_PORCEN As Integer
    Private lcl_FMPR As String
    Private lcl_PFPR As String
    Private lcl_HFPR As String
    Private lcl_MARCA As String

    ' Recordset.
    Public Datos As New DataTable
    ' Conexion para el objeto.
    Public oCon As New SqlClient.SqlConnection
    ''' <summary>
    ''' When True, Guardar runs INSERT instead of UPDATE; it returns to False after a successful
    ''' insert or after Cancelar.
    ''' </summary>
    Private lcl_Nuevo As Boolean = False
    Public Property Parametros As Collection
        Get
            Parametros = lcl_Parametros
        End Get
        Set(value As Collection)
            lcl_Parametros = value
        End Set
    End Property
    Public Property Nuevo As Boolean
        Get
            Nuevo = lcl_Nuevo
        End Get
        Set(value As Boolean)
            lcl_Nuevo = value
        End Set
    End Property
    ''' <summary>
    ''' Clears the fields so the caller can set the new row's values before Guardar; the cursor
    ''' index is left alone, which Cancelar relies on to reload the previous row.
    ''' </summary>
    Public Sub NuevoRegistro()
        lcl_Nuevo = True
        LimpiaDatos()
    End Sub
    Public Sub Cancelar()
        lcl_Nuevo = False
        LimpiaDatos()
        ' The current row is reloaded; the cache keeps its rows.
        CargaDatos(lcl_Indice)
    End Sub
    ''' <summary>
    ''' Live count of the cached rows, unlike CantidadRegistros.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Count = Datos.Rows.Count
        End Get
    End Property
    Public ReadOnly Property BOF As Boolean
        Get
            BOF = lcl_BOF
        End Get
    End Property
    Public ReadOnly Property EOF As Boolean
        Get
            EOF = lcl_EOF
        End Get
    End Property
    Public Property Indice As Integer
        Get
            Indice = lcl_Indice
        End Get
        Set(value As Integer)
            ' Values above CantidadRegistros, below zero or past the last cached row are refused.
            If value > lcl_CantidadRegistros Or value < 0 Or value >= Datos.Rows.Count Then Exit Property
            ' Only the index changes here; BOF and EOF keep whatever the last Move set.
            lcl_Indice = value
            CargaDatos(value)
        End Set
    End Property
    ''' <summary>
    ''' Copies row vIndice of Datos into the fields column by column; a column the table lacks
    ''' leaves its field at the cleared default, and DBNull becomes an empty string or 0. It does
    ''' not change lcl_Indice, so callers that move the cursor must set it themselves.
    ''' </summary>
    Public Sub CargaDatos(ByVal vIndice As Integer)

        ' The fields are cleared first, so an empty table or an index outside the rows leaves them
        ' empty, not holding the previous row.
        Call LimpiaDatos()

        ' Si no hay datos...
        If Datos.Rows.Count = 0 Or vIndice < 0 Or vIndice >= Datos.Rows.Count Then Exit Sub

        If Datos.Columns.Contains("KOPRCT") Then
            ' IIf evaluates both arguments, so the row value is read even when it is DBNull; the
            ' chosen result is then converted to the field's type.
            lcl_KOPRCT = IIf(IsDBNull(Datos.Rows(vIndice).Item("KOPRCT")), "", Datos.Rows(vIndice).Item("KOPRCT"))
        End If

        If Datos.Columns.Contains("NOKOPR") Then
            lcl_NOKOPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOKOPR")), "", Datos.Rows(vIndice).Item("NOKOPR"))
        End If

        If Datos.Columns.Contains("CANTIDAD") Then
            lcl_CANTIDAD = IIf(IsDBNull(Datos.Rows(vIndice).Item("CANTIDAD")), 0, Datos.Rows(vIndice).Item("CANTIDAD"))
        End If

        If Datos.Columns.Contains("MONTO") Then
            lcl_MONTO = IIf(IsDBNull(Datos.Rows(vIndice).Item("MONTO")), 0, Datos.Rows(vIndice).Item("MONTO"))
        End If

        If Datos.Columns.Contains("COSTO") Then
            lcl_COSTO = IIf(IsDBNull(Datos.Rows(vIndice).Item("COSTO")), 0, Datos.Rows(vIndice).Item("COSTO"))
        End If

        If Datos.Columns.Contains("MARGEN") Then
            lcl_MARGEN = IIf(IsDBNull(Datos.Rows(vIndice).Item("MARGEN")), 0, Datos.Rows(vIndice).Item("MARGEN"))
        End If

        If Datos.Columns.Contains("PORCEN") Then
            ' PORCEN is an Integer, so a fractional value in the column is rounded to a whole
            ' number on conversion.
            lcl_PORCEN = IIf(IsDBNull(Datos.Rows(vIndice).Item("PORCEN")), 0, Datos.Rows(vIndice).Item("PORCEN"))
        End If

        If Datos.Columns.Contains("FMPR") Then
            lcl_FMPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("FMPR")), "", Datos.Rows(vIndice).Item("FMPR"))
        End If

        If Datos.Columns.Contains("PFPR") Then
            lcl_PFPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("PFPR")), "", Datos.Rows(vIndice).Item("PFPR"))
        End If

        If Datos.Columns.Contains("HFPR") Then
            lcl_HFPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("HFPR")), "", Datos.Rows(vIndice).Item("HFPR"))
        End If

        If Datos.Columns.Contains("MARCA") Then
            lcl_MARCA = IIf(IsDBNull(Datos.Rows(vIndice).Item("MARCA")), "", Datos.Rows(vIndice).Item("MARCA"))
        End If

    End Sub
    Public Sub MoveNext()
        ' At the last row the index stays put and only EOF is raised; e.g. with 3 rows and index 2
        ' the call sets EOF and leaves 2. With an empty table the test is -1 >= -1, so EOF is
        ' raised as well.
        If lcl_Indice >= (Datos.Rows.Count - 1) Then
            lcl_BOF = False
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        ' From index -1 with rows present this moves to row 0.
        lcl_Indice = lcl_Indice + 1
        CargaDatos(lcl_Indice)
    End Sub
    Public Sub MovePrevious()
        ' At row 0, or at -1, the index stays and BOF is raised.
        If lcl_Indice <= 0 Then
            lcl_BOF = True
            lcl_EOF = False
            Exit Sub
        End If
        lcl_EOF = False
        lcl_BOF = False
        lcl_Indice = lcl_Indice - 1
        CargaDatos(lcl_Indice)
    End Sub
    Public Sub MoveLast()
        ' An empty table sets both flags and leaves the index as it was.
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        lcl_Indice = Datos.Rows.Count - 1
        CargaDatos(lcl_Indice)
    End Sub
    Public Sub MoveFirst()
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True
            lcl_EOF = True
            Exit Sub
        End If
        lcl_BOF = False
        lcl_EOF = False
        lcl_Indice = 0
        CargaDatos(lcl_Indice)
    End Sub
    ''' <summary>
    ''' Resets every row field to empty or 0; the index, the flags and Datos are untouched.
    ''' </summary>
    Private Sub LimpiaDatos()

        lcl_KOPRCT = ""
        lcl_NOKOPR = ""
        lcl_CANTIDAD = 0
        lcl_MONTO = 0
        lcl_COSTO = 0
        lcl_MARGEN = 0
        lcl_PORCEN = 0
        lcl_FMPR = ""
        lcl_PFPR = ""
        lcl_HFPR = ""
        lcl_MARCA = ""
    End Sub
    Public Property KOPRCT As String
        Get
            KOPRCT = lcl_KOPRCT
        End Get
        Set(value As String)
            lcl_KOPRCT = value
        End Set
    End Property
    Public Property NOKOPR As String
        Get
            NOKOPR = lcl_NOKOPR
        End Get
        Set(value As String)
            lcl_NOKOPR = value
        End Set
    End Property
    Public Property CANTIDAD As Double
        Get
            CANTIDAD = lcl_CANTIDAD
        End Get
        Set(value As Double)
            lcl_CANTIDAD = value
        End Set
    End Property
    Public Property MONTO As Double
        Get
            MONTO = lcl_MONTO
        End Get
        Set(value As Double)
            lcl_MONTO = value
        End Set
    End Property
    Public Property COSTO As Double
        Get
            COSTO = lcl_COSTO
        End Get
        Set(value As Double)
            lcl_COSTO = value
        End Set
    End Property
    Public Property MARGEN As Double
        Get
            MARGEN = lcl_MARGEN
        End Get
        Set(value As Double)
            lcl_MARGEN = value
        End Set
    End Property
    Public Property PORCEN As Integer
        Get
            PORCEN = lcl_PORCEN
        End Get
        Set(value As Integer)
            lcl_PORCEN = value
        End Set
    End Property
    Public Property FMPR As String
        Get
            FMPR = lcl_FMPR
        End Get
        Set(value As String)
            lcl_FMPR = value
        End Set
    End Property
    Public Property PFPR As String
        Get
            PFPR = lcl_PFPR
        End Get
        Set(value As String)
            lcl_PFPR = value
        End Set
    End Property
    Public Property HFPR As String
        Get
            HFPR = lcl_HFPR
        End Get
        Set(value As String)
            lcl_HFPR = value
        End Set
    End Property
    Public Property MARCA As String
        Get
            MARCA = lcl_MARCA
        End Get
        Set(value As String)
            lcl_MARCA = value
        End Set
    End Property

    Public ReadOnly Property CantidadRegistros As Integer
        Get
            CantidadRegistros = lcl_CantidadRegistros
        End Get
    End Property

    Public Property ConnectionString As String
        Get
            ConnectionString = lcl_ConnectionString
        End Get
        Set(value As String)
            lcl_ConnectionString = value
            ' The OLE DB builder is used only to pull the Provider and Data Source keys into
            ' ProveedorDeDatos and DireccionDatos; the full string goes to oCon unchanged.
            Dim CadenaConexion As New OleDb.OleDbConnectionStringBuilder(value)
            lcl_ProveedorDeDatos = CadenaConexion.Provider
            lcl_DireccionDatos = CadenaConexion.DataSource
            oCon.ConnectionString = value
        End Set
    End Property
    Public ReadOnly Property Tabla As String
        Get
            Tabla = lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos As String
        Get
            ProveedorDeDatos = lcl_ProveedorDeDatos
        End Get
        Set(value As String)
            lcl_ProveedorDeDatos = value
            ' Only the data source of the string is set again. The value itself is stored but not
            ' put into the string, as SqlClient has no provider key.
            Dim CadenaConexion As New SqlClient.SqlConnectionStringBuilder(lcl_ConnectionString)
            CadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = CadenaConexion.ConnectionString
            ' Guarda la cadena de conexion para el objeto.
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property DireccionDatos As String
        Get
            DireccionDatos = lcl_DireccionDatos
        End Get
        Set(value As String)
            lcl_DireccionDatos = value
            ' Only the data source of the string changes; every other setting stays.
            Dim CadenaConexion As New SqlClient.SqlConnectionStringBuilder(lcl_ConnectionString)
            CadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = CadenaConexion.ConnectionString
            ' Guarda la cadena de conexion para el objeto.
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' Extra text that EjecutaQry or RecargaDatosTabla append to the connection string once, on
    ''' their next call, and then clear.
    ''' </summary>
    Public Property ParametrosConexion As String
        Get
            ParametrosConexion = lcl_ParametrosConexion
        End Get
        Set(value As String)
            lcl_ParametrosConexion = value
        End Set
    End Property
    ''' <summary>
    ''' Searches the cached Datos, not the database, with a DataTable filter; single quotes in the
    ''' value are doubled so the literal stays closed. Returns the number of matches and loads the
    ''' first one, but lcl_Indice does not move, so a later MoveNext or MovePrevious steps from the
    ''' old position.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim rows() As DataRow = Datos.Select("KOPRCT = '" & Replace(sValorClave, "'", "''") & "'")
        Buscar = rows.Count
        If Buscar > 0 Then
            CargaDatos(Datos.Rows.IndexOf(rows(0)))
        End If
    End Function
    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        ' The column name is wrapped in brackets so names with spaces still parse; the value is
        ' compared as a string literal.
        Dim rows() As DataRow = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        Buscar = rows.Count
        If Buscar > 0 Then
            CargaDatos(Datos.Rows.IndexOf(rows(0)))
        End If
    End Function
    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        ' Integer and Long values go into the filter as bare numeric literals.
        Dim rows() As DataRow = Datos.Select("[" & sCampo & "] = " & iValorClave)
        Buscar = rows.Count
        If Buscar > 0 Then
            CargaDatos(Datos.Rows.IndexOf(rows(0)))
        End If
    End Function
    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        Dim rows() As DataRow = Datos.Select("[" & sCampo & "] = " & lValorClave)
        Buscar = rows.Count
        If Buscar > 0 Then
            CargaDatos(Datos.Rows.IndexOf(rows(0)))
        End If
    End Function
    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        ' CorrigeDecimal gives the Double a '.' decimal point, which the filter syntax needs; e.g.
        ' 2.5 under a culture using ',' comes out of CStr as '2,5' and is turned into '2.5'.
        Dim rows() As DataRow = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        Buscar = rows.Count
        If Buscar > 0 Then
            CargaDatos(Datos.Rows.IndexOf(rows(0)))
        End If
    End Function
    ''' <summary>
    ''' Takes the first column of the last cached row plus one, or 0 for an empty table; e.g. a last
    ''' row whose first column holds 41 gives 42. The result is the highest value plus one only if
    ''' the rows are ordered by that numeric column.
    ''' </summary>
    Private Function NuevoIndice() As Integer
        Dim iNewIndice As Integer = 0
        ' Sacamos el indice mas alto que tenga la tabla.
        If Datos.Rows.Count = 0 Then
            iNewIndice = 0
        Else
            iNewIndice = (Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1)
        End If
        NuevoIndice = iNewIndice
    End Function
    ''' <summary>
    ''' Writes the current fields to QUERY and returns the affected row count: an INSERT after
    ''' NuevoRegistro, otherwise an UPDATE of the rows whose KOPRCT equals the current one. KOPRCT
    ''' is set and matched with the same value, so an update cannot change a row's key.
    ''' </summary>
    Public Function Guardar() As Integer

        oCon.Open()
        ' The adapter only carries the command; the statement runs directly through
        ' ExecuteNonQuery, not through the adapter's Update.
        Dim oAdaptador As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("", oCon)
        ' Actualiza el QUERY
        ' After NuevoRegistro the row is inserted instead.
        oAdaptador.UpdateCommand = New SqlClient.SqlCommand(If(lcl_Nuevo, "INSERT INTO QUERY (KOPRCT, NOKOPR, CANTIDAD, MONTO, COSTO, MARGEN, PORCEN, FMPR, PFPR, HFPR, MARCA) VALUES (@KOPRCT, @NOKOPR, @CANTIDAD, @MONTO, @COSTO, @MARGEN, @PORCEN, @FMPR, @PFPR, @HFPR, @MARCA)", "UPDATE QUERY SET QUERY.KOPRCT = @KOPRCT, QUERY.NOKOPR = @NOKOPR, QUERY.CANTIDAD = @CANTIDAD, QUERY.MONTO = @MONTO, QUERY.COSTO = @COSTO, QUERY.MARGEN = @MARGEN, QUERY.PORCEN = @PORCEN, QUERY.FMPR = @FMPR, QUERY.PFPR = @PFPR, QUERY.HFPR = @HFPR, QUERY.MARCA = @MARCA WHERE QUERY.KOPRCT = @KOPRCT"), oCon)
        ' If(x, "") gives each text parameter a string value even when its field is Nothing.
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@KOPRCT", If(lcl_KOPRCT, ""))
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@NOKOPR", If(lcl_NOKOPR, ""))
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@CANTIDAD", lcl_CANTIDAD)
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@MONTO", lcl_MONTO)
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@COSTO", lcl_COSTO)
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@MARGEN", lcl_MARGEN)
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@PORCEN", lcl_PORCEN)
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@FMPR", If(lcl_FMPR, ""))
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@PFPR", If(lcl_PFPR, ""))
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@HFPR", If(lcl_HFPR, ""))
        oAdaptador.UpdateCommand.Parameters.AddWithValue("@MARCA", If(lcl_MARCA, ""))
        Dim iResultado As Integer
        ' On a database error the message is shown and 0 is returned.
        Try
            iResultado = oAdaptador.UpdateCommand.ExecuteNonQuery
        Catch ex As Exception
            MsgBox(ex.Message)
            iResultado = 0
        End Try
        oAdaptador.Dispose()
        oCon.Close()

        ' The cached row with the current KOPRCT, or a new one after an insert, changes only when
        ' the server saved it. AcceptChanges leaves the row marked unchanged, so it is not seen as
        ' a pending edit.
        Dim rows() As DataRow = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")
        ' The cache gains a row only when the insert reached the server; a failed insert keeps
        ' lcl_Nuevo True, so the next Guardar tries INSERT again.
        If lcl_Nuevo And iResultado > 0 Then
            rows = {Datos.Rows.Add()}
            lcl_Nuevo = False
        End If
        ' Returns early when nothing was saved or when the update matched no cached row; e.g. an
        ' update that changed 1 server row whose KOPRCT is not in Datos returns 1 and leaves the
        ' cache as it was.
        If iResultado = 0 Or rows.Length = 0 Then Return iResultado
        ' Setting each column by name needs Datos to hold the eleven columns that the query in
        ' RecargaDatosTabla returns.
        rows(0).BeginEdit()
        rows(0).Item("KOPRCT") = lcl_KOPRCT
        rows(0).Item("NOKOPR") = lcl_NOKOPR
        rows(0).Item("CANTIDAD") = lcl_CANTIDAD
        rows(0).Item("MONTO") = lcl_MONTO
        rows(0).Item("COSTO") = lcl_COSTO
        rows(0).Item("MARGEN") = lcl_MARGEN
        rows(0).Item("PORCEN") = lcl_PORCEN
        rows(0).Item("FMPR") = lcl_FMPR
        rows(0).Item("PFPR") = lcl_PFPR
        rows(0).Item("HFPR") = lcl_HFPR
        rows(0).Item("MARCA") = lcl_MARCA
        rows(0).EndEdit()
        rows(0).AcceptChanges()

        Guardar = iResultado

    End Function
    ''' <summary>
    ''' Deletes every QUERY row whose KOPRCT equals the current field, returns the number the server
    ''' removed and drops the first matching cached row. The fields are not cleared, so they still
    ''' show the deleted row until the next load.
    ''' </summary>
    Public Function Eliminar() As Integer

        oCon.Open()

        Dim oAdaptador As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter("", oCon)
        oAdaptador.DeleteCommand = New SqlClient.SqlCommand("DELETE FROM QUERY WHERE KOPRCT = @KOPRCT", oCon)
        oAdaptador.DeleteCommand.Parameters.AddWithValue("@KOPRCT", If(lcl_KOPRCT, ""))
        Dim iResultado As Integer
        Try
            iResultado = oAdaptador.DeleteCommand.ExecuteNonQuery
        Catch ex As Exception
            MsgBox(ex.Message)
            iResultado = 0
        End Try

        ' The cached row with the current KOPRCT is removed only when the server deleted it.
        Dim rows() As DataRow = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")
        If iResultado > 0 And rows.Length > 0 Then Datos.Rows.Remove(rows(0))
        oAdaptador.Dispose()

        oCon.Close()

        Eliminar = iResultado
    End Function

    ''' <summary>
    ''' Runs caller-supplied SQL on oCon, using its first six characters, lowercased, to choose
    ''' between filling Datos and running a non-query. Returns the rows filled or affected, or 0
    ''' after an error, which is shown in a message box. lcl_CantidadRegistros is not updated, so
    ''' call CuentaRegistros afterwards if Indice must accept the new rows.
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer

        Dim iResultado As Integer = 0

        ' An unset value counts as "" in this comparison and is skipped. A set value is appended
        ' once and then emptied, so after setting it once and calling twice, the text is added
        ' only on the first call.
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString + lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If

        oCon.Open()
        Dim oAdaptador As New SqlClient.SqlDataAdapter("", oCon)
        Dim oParametro As SqlClient.SqlParameter
        ' The parameters go into SelectCommand, and every kind of statement runs through it. They
        ' are let go at the end, so that the next call can add them again.
        For Each oParametro In lcl_Parametros
            oAdaptador.SelectCommand.Parameters.Add(oParametro)
        Next
        ' Statements with leading spaces or another first word fall to Case Else; e.g. ' select
        ' ...' yields ' selec' and is filled with the longer timeout instead of taking the select
        ' branch.
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                oAdaptador.SelectCommand.CommandText = StringQry
                ' Rows.Clear keeps the columns, so columns from an earlier, different query remain
                ' in Datos beside any new ones that Fill adds.
                Datos.Rows.Clear()
                Try
                    iResultado = oAdaptador.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "insert"
                oAdaptador.SelectCommand.CommandText = StringQry
                ' The SelectCommand object itself becomes InsertCommand, so the parameters added
                ' above are already on it.
                oAdaptador.InsertCommand = oAdaptador.SelectCommand
                Try
                    iResultado = oAdaptador.InsertCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "update"
                oAdaptador.SelectCommand.CommandText = StringQry
                oAdaptador.UpdateCommand = oAdaptador.SelectCommand
                Try
                    iResultado = oAdaptador.UpdateCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "delete"
                oAdaptador.SelectCommand.CommandText = StringQry
                oAdaptador.DeleteCommand = oAdaptador.SelectCommand
                Try
                    iResultado = oAdaptador.DeleteCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case Else
                oAdaptador.SelectCommand.CommandText = StringQry
                ' Only this branch raises the timeout, to 180 seconds; the other branches keep the
                ' SqlCommand default of 30.
                oAdaptador.SelectCommand.CommandTimeout = 180
                Datos.Rows.Clear()
                Try
                    iResultado = oAdaptador.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

        End Select

        oAdaptador.SelectCommand.Parameters.Clear()
        oAdaptador.Dispose()
        oCon.Close()

        EjecutaQry = iResultado

    End Function

    ''' <summary>
    ''' Field initializers run before this body, so lcl_ConnectionString already holds sConexion;
    ''' the OLE DB string built from the empty provider and data source is used only when sConexion
    ''' is empty.
    ''' </summary>
    Public Sub New()

        ' Obtenemos la cadena de conexion principal para el objeto.
        Dim CadenaConexion As New OleDb.OleDbConnectionStringBuilder
        CadenaConexion.DataSource = lcl_DireccionDatos
        CadenaConexion.Provider = lcl_ProveedorDeDatos

        If lcl_ConnectionString = "" Then
            lcl_ConnectionString = CadenaConexion.ConnectionString
        End If
        ' Guarda la cadena de conexion para el objeto.
        oCon.ConnectionString = lcl_ConnectionString

    End Sub

    ''' <summary>
    ''' Replaces the cached rows with the per-product totals query and stores the number filled in
    ''' lcl_CantidadRegistros. It sets lcl_Indice to 0 or -1 but loads no row into the fields and
    ''' leaves BOF and EOF as they were, so call MoveFirst or CargaDatos before reading the
    ''' properties.
    ''' </summary>
    Public Sub RecargaDatosTabla()

        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString + lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If

        ' For each product code on MAEDDO lines of types BLV, FCV and NCV within a fixed date
        ' range and with BOSULIDO other than 'VC', the subqueries sum quantity, net amount, cost
        ' as PPPRPMIFRS times CAPRCO1, and amount minus that cost, counting NCV lines as negative.
        ' PORCEN is always 0, and MARCA falls back to a single space.
        Dim oAdaptador As New SqlClient.SqlDataAdapter("DECLARE @FINI AS DATE={d '2021-08-01'} DECLARE @FFIN AS DATE={d '2021-08-31'} SELECT DISTINCT M.KOPRCT, M.NOKOPR, (SELECT SUM(CASE WHEN TIDO='NCV' THEN CAPRCO1*-1 ELSE CAPRCO1 END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS CANTIDAD,(SELECT SUM(CASE WHEN TIDO='NCV' THEN VANELI*-1 ELSE VANELI END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MONTO,(SELECT SUM(CASE WHEN TIDO='NCV' THEN (PPPRPMIFRS*CAPRCO1)*-1 ELSE (PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS COSTO,(SELECT SUM(CASE WHEN TIDO='NCV' THEN (VANELI-(PPPRPMIFRS*CAPRCO1))*-1 ELSE VANELI-(PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MARGEN,0 AS PORCEN,MAEPR.FMPR, MAEPR.PFPR, MAEPR.HFPR,MARCA = COALESCE((SELECT TABMR.NOKOMR FROM TABMR WHERE TABMR.KOMR=(SELECT MRPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT)),' ')   FROM MAEDDO AS M, MAEPR WHERE (M.TIDO IN('BLV','FCV','NCV')) AND M.BOSULIDO!='VC' AND (M.FEEMLI BETWEEN @FINI AND @FFIN) AND (M.KOPRCT=MAEPR.KOPR) ", oCon)
        Datos.Clear()
        ' Fill opens the closed oCon for this call and closes it again, so the Close below matters
        ' only if the connection was already open.
        lcl_CantidadRegistros = oAdaptador.Fill(Datos)
        oAdaptador.Dispose()
        oCon.Close()

        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If

    End Sub

    ''' <summary>
    ''' Brings lcl_CantidadRegistros in line with the rows now cached, e.g. after EjecutaQry, or
    ''' after Guardar or Eliminar changed the row count.
    ''' </summary>
    Public Sub CuentaRegistros()

        lcl_CantidadRegistros = Datos.Rows.Count

    End Sub
    ''' <summary>
    ''' Replaces each occurrence of the culture's decimal separator with '.', in text the caller has
    ''' already formatted.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        Dim sCaracterDecimal As String
        Dim sNuevoValor As String = ""
        sCaracterDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If sCaracterDecimal <> "." Then
            sNuevoValor = Replace(vOriginal, sCaracterDecimal, ".")
        Else
            sNuevoValor = vOriginal
        End If
        CorrigeDecimal = sNuevoValor
    End Function
    ''' <summary>
    ''' CStr formats with the current culture and adds no group separators, so swapping the decimal
    ''' separator is enough to give '.' notation.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        Dim sCaracterDecimal As String
        Dim sNuevoValor As String = ""
        sCaracterDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If sCaracterDecimal <> "." Then
            sNuevoValor = CStr(vOriginal)
            sNuevoValor = Replace(sNuevoValor, sCaracterDecimal, ".")
        Else
            sNuevoValor = CStr(vOriginal)
        End If
        CorrigeDecimal = sNuevoValor
    End Function

    ''' <summary>
    ''' Same conversion for Double, which the Double overload of Buscar uses to build its filter.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        Dim sCaracterDecimal As String
        Dim sNuevoValor As String = ""
        sCaracterDecimal = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If sCaracterDecimal <> "." Then
            sNuevoValor = CStr(vOriginal)
            sNuevoValor = Replace(sNuevoValor, sCaracterDecimal, ".")
        Else
            sNuevoValor = CStr(vOriginal)
        End If
        CorrigeDecimal = sNuevoValor
    End Function

End Class
