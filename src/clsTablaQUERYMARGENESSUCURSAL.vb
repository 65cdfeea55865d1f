Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class clsTablaQUERYMARGENESSUCURSAL
    ' The account and the server come from the setting, not from the code.
    Private lcl_ConnectionString As String = sConexion
    Private lcl_Tabla As String = "QUERY"
    Private lcl_DireccionDatos As String = ""
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""
    ''' <summary>
    ''' -1 means no current row, which is also the value left when RecargaDatosTabla loads nothing.
    ''' </summary>
    Private lcl_Indice As Integer = -1
    Private lcl_CantidadRegistros As Integer
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "KOPRCT"

    'Esta definicion de campos tiene los datos del select
    Public Datos As New DataTable
    Public oCon As New SqlConnection

    'Esta variable indica que el recordset actual es nuevo
    Private lcl_Nuevo As Boolean = False

    'Campos de la tabla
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

    'Define colleccion de parametros
    Public Property Parametros() As Collection
        Get
            Parametros = lcl_Parametros
        End Get
        Set(ByVal Value As Collection)
            lcl_Parametros = Value
        End Set
    End Property

    'Define si el recordset actual es nuevo para agregado
    Public Property Nuevo() As Boolean
        Get
            Nuevo = lcl_Nuevo
        End Get
        Set(ByVal Value As Boolean)
            lcl_Nuevo = Value
        End Set
    End Property

    Public Sub NuevoRegistro()
        'Parece que se ha iniciado un nuevo registro
        lcl_Nuevo = True
        ' With lcl_Nuevo set, Guardar issues an INSERT instead of an UPDATE.
        LimpiaDatos()
    End Sub

    Public Sub Cancelar()
        'Esta funcion cancela la adicion de un nuevo registro
        lcl_Nuevo = False
        LimpiaDatos()
        ' CargaDatos loads the current row back into the properties; the table keeps its rows.
        CargaDatos(lcl_Indice)


    End Sub

    ''' <summary>
    ''' Count reads Datos live. CantidadRegistros is set only by RecargaDatosTabla and
    ''' CuentaRegistros, so it can lag behind after EjecutaQry, Eliminar or Cancelar.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            'Devuelve la cantidad de registros existentes
            Count = Datos.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            BOF = lcl_BOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = lcl_EOF
        End Get
    End Property

    Public Property Indice() As Integer
        Get
            Indice = lcl_Indice
        End Get
        Set(ByVal Valor As Integer)
            'Esta funcion establece el indice actual, proveniente de una clausula WHERE
            'y actualiza las propiedades con los datos del item requerido
            If Valor > lcl_CantidadRegistros Or Valor < 0 Or Valor >= Datos.Rows.Count Then Exit Property
            ' Values above CantidadRegistros, which is a snapshot, are refused, and so are those
            ' outside the rows of the table: with 10 rows, Indice = 10 or -1 changes nothing.
            lcl_Indice = Valor
            CargaDatos(Valor)
        End Set
    End Property

    ''' <summary>
    ''' Fields are cleared first, so an empty table or an index outside 0..Count-1 leaves every
    ''' field at "" or 0. Each column is checked by name so a narrower SELECT from EjecutaQry still
    ''' loads what it has, and DBNull becomes "" or 0.
    ''' </summary>
    Public Sub CargaDatos(ByVal vIndice As Integer)
        'Esta rutina pasa los datos de la tabla (vIndice) a las propiedades del objeto
        LimpiaDatos()

        'Si no hay datos cargados en la tabla Temporal sale de la funcion
        If Datos.Rows.Count = 0 Or vIndice < 0 Or vIndice >= Datos.Rows.Count Then
            Exit Sub
        End If

        'Traspaso de datos
        If Datos.Columns.Contains("KOPRCT") Then lcl_KOPRCT = IIf(IsDBNull(Datos.Rows(vIndice).Item("KOPRCT")), "", Datos.Rows(vIndice).Item("KOPRCT"))
        If Datos.Columns.Contains("NOKOPR") Then lcl_NOKOPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOKOPR")), "", Datos.Rows(vIndice).Item("NOKOPR"))
        If Datos.Columns.Contains("CANTIDAD") Then lcl_CANTIDAD = IIf(IsDBNull(Datos.Rows(vIndice).Item("CANTIDAD")), 0, Datos.Rows(vIndice).Item("CANTIDAD"))
        If Datos.Columns.Contains("MONTO") Then lcl_MONTO = IIf(IsDBNull(Datos.Rows(vIndice).Item("MONTO")), 0, Datos.Rows(vIndice).Item("MONTO"))
        If Datos.Columns.Contains("COSTO") Then lcl_COSTO = IIf(IsDBNull(Datos.Rows(vIndice).Item("COSTO")), 0, Datos.Rows(vIndice).Item("COSTO"))
        If Datos.Columns.Contains("MARGEN") Then lcl_MARGEN = IIf(IsDBNull(Datos.Rows(vIndice).Item("MARGEN")), 0, Datos.Rows(vIndice).Item("MARGEN"))
        ' PORCEN is Integer, so a fractional value from the row is rounded on assignment.
        If Datos.Columns.Contains("PORCEN") Then lcl_PORCEN = IIf(IsDBNull(Datos.Rows(vIndice).Item("PORCEN")), 0, Datos.Rows(vIndice).Item("PORCEN"))
        If Datos.Columns.Contains("FMPR") Then lcl_FMPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("FMPR")), "", Datos.Rows(vIndice).Item("FMPR"))
        If Datos.Columns.Contains("PFPR") Then lcl_PFPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("PFPR")), "", Datos.Rows(vIndice).Item("PFPR"))
        If Datos.Columns.Contains("HFPR") Then lcl_HFPR = IIf(IsDBNull(Datos.Rows(vIndice).Item("HFPR")), "", Datos.Rows(vIndice).Item("HFPR"))
        If Datos.Columns.Contains("MARCA") Then lcl_MARCA = IIf(IsDBNull(Datos.Rows(vIndice).Item("MARCA")), "", Datos.Rows(vIndice).Item("MARCA"))

    End Sub

    Public Sub MoveNext()
        'Esta rutina pasa al registro siguiente. 
        'Si no hay mas registros deja ribeteando el control
        If lcl_Indice >= (Datos.Rows.Count - 1) Then
            'Si estamos en o mas alla del ultimo registro, deja el indice en ese punto
            lcl_BOF = False
            lcl_EOF = True
            Exit Sub
        End If

        lcl_BOF = False
        lcl_EOF = False
        lcl_Indice += 1
        CargaDatos(lcl_Indice)
    End Sub

    Public Sub MovePrevious()
        'Esta rutina pasa al registro anterior.
        'Si el indice es 0. lo deja ribeteando el control.
        If lcl_Indice <= 0 Then
            lcl_BOF = True
            lcl_EOF = False
            Exit Sub
        End If
        lcl_EOF = False
        lcl_BOF = False
        lcl_Indice -= 1
        CargaDatos(lcl_Indice)

    End Sub

    Public Sub MoveLast()
        'Mueve al registro final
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
        'Mueve al registro inicial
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

    Private Sub LimpiaDatos()
        'Esta rutina limpia las variables que almacenan los valores de los campos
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

    'Datos de la tabla
    Public Property KOPRCT() As String
        Get
            KOPRCT = lcl_KOPRCT
        End Get
        Set(ByVal Value As String)
            lcl_KOPRCT = Value
        End Set
    End Property
    Public Property NOKOPR() As String
        Get
            NOKOPR = lcl_NOKOPR
        End Get
        Set(ByVal Value As String)
            lcl_NOKOPR = Value
        End Set
    End Property
    Public Property CANTIDAD() As Double
        Get
            CANTIDAD = lcl_CANTIDAD
        End Get
        Set(ByVal Value As Double)
            lcl_CANTIDAD = Value
        End Set
    End Property
    Public Property MONTO() As Double
        Get
            MONTO = lcl_MONTO
        End Get
        Set(ByVal Value As Double)
            lcl_MONTO = Value
        End Set
    End Property
    Public Property COSTO() As Double
        Get
            COSTO = lcl_COSTO
        End Get
        Set(ByVal Value As Double)
            lcl_COSTO = Value
        End Set
    End Property
    Public Property MARGEN() As Double
        Get
            MARGEN = lcl_MARGEN
        End Get
        Set(ByVal Value As Double)
            lcl_MARGEN = Value
        End Set
    End Property
    Public Property PORCEN() As Integer
        Get
            PORCEN = lcl_PORCEN
        End Get
        Set(ByVal Value As Integer)
            lcl_PORCEN = Value
        End Set
    End Property
    Public Property FMPR() As String
        Get
            FMPR = lcl_FMPR
        End Get
        Set(ByVal Value As String)
            lcl_FMPR = Value
        End Set
    End Property
    Public Property PFPR() As String
        Get
            PFPR = lcl_PFPR
        End Get
        Set(ByVal Value As String)
            lcl_PFPR = Value
        End Set
    End Property
    Public Property HFPR() As String
        Get
            HFPR = lcl_HFPR
        End Get
        Set(ByVal Value As String)
            lcl_HFPR = Value
        End Set
    End Property
    Public Property MARCA() As String
        Get
            MARCA = lcl_MARCA
        End Get
        Set(ByVal Value As String)
            lcl_MARCA = Value
        End Set
    End Property

    'Propiedades que no afectan a las propiedaddes del objeto
    Public ReadOnly Property CantidadRegistros() As Integer
        Get
            CantidadRegistros = lcl_CantidadRegistros

        End Get
    End Property

    Public Property ConnectionString() As String
        Get
            ConnectionString = lcl_ConnectionString
        End Get
        Set(ByVal Valor As String)
            lcl_ConnectionString = Valor
            'Se ha especificado una Connection String, analiza la cadena indicada
            'la idea es obtener los datos para el objeto oCon
            Dim CadenaConexion As New OleDbConnectionStringBuilder(Valor)
            lcl_ProveedorDeDatos = CadenaConexion.Provider
            lcl_DireccionDatos = CadenaConexion.DataSource
            oCon.ConnectionString = Valor
        End Set
    End Property

    Public ReadOnly Property Tabla() As String
        Get
            Tabla = lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos() As String
        Get
            ProveedorDeDatos = lcl_ProveedorDeDatos
        End Get
        Set(ByVal Valor As String)
            lcl_ProveedorDeDatos = Valor
            'Asigna en forma directa al objeto oCon
            ' Only the data source of the string is set again; SqlClient has no provider key.
            Dim CadenaConexion As New SqlConnectionStringBuilder(lcl_ConnectionString)
            CadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = CadenaConexion.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property DireccionDatos() As String
        Get
            DireccionDatos = lcl_DireccionDatos
        End Get
        Set(ByVal Valor As String)
            lcl_DireccionDatos = Valor
            ' Only the data source of the string changes; every other key stays.
            Dim CadenaConexion As New SqlConnectionStringBuilder(lcl_ConnectionString)
            CadenaConexion.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = CadenaConexion.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    Public Property ParametrosConexion() As String
        Get
            ParametrosConexion = lcl_ParametrosConexion
        End Get
        Set(ByVal Valor As String)
            lcl_ParametrosConexion = Valor
        End Set
    End Property


    ''' <summary>
    ''' Every Buscar overload returns the number of matches and loads the first one into the fields;
    ''' with no match the fields keep their values. lcl_Indice is not moved in either case, so the
    ''' Move methods continue from the old position.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim resultados() As DataRow
        Dim cantidad As Integer
        Dim consulta As String

        consulta = "KOPRCT = '" & Replace(sValorClave, "'", "''") & "'"

        resultados = Datos.Select(consulta)
        cantidad = resultados.Count
        If cantidad > 0 Then
            CargaDatos(Datos.Rows.IndexOf(resultados(0)))
        End If
        Buscar = cantidad

    End Function


    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        'Esta funcion busca un articulo por su parametro
        Dim resultados() As DataRow
        Dim cantidad As Integer
        Dim consulta As String

        ' The column name is bracketed so names with spaces or reserved words still parse in the
        ' filter expression.
        consulta = "[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'"
        resultados = Datos.Select(consulta)
        cantidad = resultados.Count
        If cantidad > 0 Then
            CargaDatos(Datos.Rows.IndexOf(resultados(0)))
        End If


        Buscar = cantidad

    End Function

    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        Dim resultados() As DataRow
        Dim cantidad As Integer
        Dim consulta As String

        ' Integer values carry no decimal separator, so they go into the filter unformatted.
        consulta = "[" & sCampo & "] = " & iValorClave
        resultados = Datos.Select(consulta)
        cantidad = resultados.Count
        If cantidad > 0 Then
            CargaDatos(Datos.Rows.IndexOf(resultados(0)))
        End If
        Buscar = cantidad

    End Function

    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        Dim resultados() As DataRow
        Dim cantidad As Integer
        Dim consulta As String

        consulta = "[" & sCampo & "] = " & lValorClave
        resultados = Datos.Select(consulta)
        cantidad = resultados.Count
        If cantidad > 0 Then
            CargaDatos(Datos.Rows.IndexOf(resultados(0)))
        End If
        Buscar = cantidad

    End Function

    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        'Esta funcion busca un articulo por su parametro double
        Dim resultados() As DataRow
        Dim cantidad As Integer
        Dim consulta As String

        ' DataTable.Select reads numbers with '.' as decimal point whatever the culture; with ','
        ' as separator, 12.5 formats as "12,5" and is sent as "12.5".
        consulta = "[" & sCampo & "] = " & CorrigeDecimal(dValorClave)
        resultados = Datos.Select(consulta)
        cantidad = resultados.Count
        If cantidad > 0 Then
            CargaDatos(Datos.Rows.IndexOf(resultados(0)))
        End If
        Buscar = cantidad

    End Function

    Private Function NuevoIndice() As Integer
        'Devuelve un número para un nuevo registro
        Dim i As Integer = 0

        If Datos.Rows.Count = 0 Then
            i = 0
        Else

            i = Datos.Rows(Datos.Rows.Count - 1).Item(0) + 1
        End If

        NuevoIndice = i

    End Function

    Public Function Guardar() As Integer
        'Esta funcion actualiza el registro activo en la tabla
        'Devuelve la cantidad de registros actualizados, 0 si fracasó

        oCon.Open()

        'Actualiza
        Dim resultados() As DataRow
        Dim Cant As Integer
        Dim daTemp As New SqlDataAdapter("", oCon)
        ' @KOPRCT is used both in the SET and in the WHERE, so the row updated is the one whose
        ' code equals the current KOPRCT. Changing KOPRCT before saving targets the row with the
        ' new code.
        ' After NuevoRegistro the row is inserted instead.
        daTemp.UpdateCommand = New SqlCommand(If(lcl_Nuevo, "INSERT INTO QUERY (KOPRCT, NOKOPR, CANTIDAD, MONTO, COSTO, MARGEN, PORCEN, FMPR, PFPR, HFPR, MARCA) " & _
                                          "VALUES (@KOPRCT, @NOKOPR, @CANTIDAD, @MONTO, @COSTO, @MARGEN, @PORCEN, @FMPR, @PFPR, @HFPR, @MARCA)", _
                                          "UPDATE QUERY SET " & _
                                          "QUERY.KOPRCT = @KOPRCT, " & _
                                          "QUERY.NOKOPR = @NOKOPR, " & _
                                          "QUERY.CANTIDAD = @CANTIDAD, " & _
                                          "QUERY.MONTO = @MONTO, " & _
                                          "QUERY.COSTO = @COSTO, " & _
                                          "QUERY.MARGEN = @MARGEN, " & _
                                          "QUERY.PORCEN = @PORCEN, " & _
                                          "QUERY.FMPR = @FMPR, " & _
                                          "QUERY.PFPR = @PFPR, " & _
                                          "QUERY.HFPR = @HFPR, " & _
                                          "QUERY.MARCA = @MARCA " & _
                                          "WHERE QUERY.KOPRCT = @KOPRCT") _
                                          , _
                                          oCon)
        ' AddWithValue takes the SQL type from the .NET type: String is sent as NVarChar, Double
        ' as Float, Integer as Int.
        daTemp.UpdateCommand.Parameters.AddWithValue("@KOPRCT", lcl_KOPRCT)
        daTemp.UpdateCommand.Parameters.AddWithValue("@NOKOPR", lcl_NOKOPR)
        daTemp.UpdateCommand.Parameters.AddWithValue("@CANTIDAD", lcl_CANTIDAD)
        daTemp.UpdateCommand.Parameters.AddWithValue("@MONTO", lcl_MONTO)
        daTemp.UpdateCommand.Parameters.AddWithValue("@COSTO", lcl_COSTO)
        daTemp.UpdateCommand.Parameters.AddWithValue("@MARGEN", lcl_MARGEN)
        daTemp.UpdateCommand.Parameters.AddWithValue("@PORCEN", lcl_PORCEN)
        daTemp.UpdateCommand.Parameters.AddWithValue("@FMPR", lcl_FMPR)
        daTemp.UpdateCommand.Parameters.AddWithValue("@PFPR", lcl_PFPR)
        daTemp.UpdateCommand.Parameters.AddWithValue("@HFPR", lcl_HFPR)
        daTemp.UpdateCommand.Parameters.AddWithValue("@MARCA", lcl_MARCA)
        'Arroja los resultados
        Try
            ' Returns the rows affected; on any error the message is shown and 0 is returned.
            Cant = daTemp.UpdateCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Cant = 0
        End Try
        daTemp.Dispose()
        oCon.Close()

        'Actualiza la tablatemporal a partir de la cual hizo la consulta
        'el registro que en la tabla existe, en el recordset
        ' Only when the server saved it; a row just inserted is added to the table.
        resultados = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")
        If lcl_Nuevo And Cant > 0 Then
            resultados = {Datos.Rows.Add()}
            lcl_Nuevo = False
        End If
        If Cant = 0 Or resultados.Length = 0 Then Return Cant
        resultados(0).BeginEdit()
        resultados(0)("KOPRCT") = lcl_KOPRCT
        resultados(0)("NOKOPR") = lcl_NOKOPR
        resultados(0)("CANTIDAD") = lcl_CANTIDAD
        resultados(0)("MONTO") = lcl_MONTO
        resultados(0)("COSTO") = lcl_COSTO
        resultados(0)("MARGEN") = lcl_MARGEN
        resultados(0)("PORCEN") = lcl_PORCEN
        resultados(0)("FMPR") = lcl_FMPR
        resultados(0)("PFPR") = lcl_PFPR
        resultados(0)("HFPR") = lcl_HFPR
        resultados(0)("MARCA") = lcl_MARCA

        resultados(0).EndEdit()
        ' Marks the row Unchanged, so the edit no longer shows as pending in its RowState.
        resultados(0).AcceptChanges()

        Guardar = Cant
    End Function

    Public Function Eliminar() As Integer
        'Esta funcion elimina el registro en cuestion de la tabla
        'de la base de datos y actualiza la tabla temporal con el fin
        'de mantener la coherencia de datos de esta clase con los de la BD
        'El valor devuelto es la cantidad de regs afectados. Si falla, devuelve 0

        Dim cantAfectada As Integer
        Dim resultados() As DataRow

        'Elimina de la tabla
        oCon.Open()
        Dim daTemp As New SqlDataAdapter("", oCon)
        daTemp.DeleteCommand = New SqlCommand("DELETE FROM QUERY " & _
                                              "WHERE KOPRCT = @KOPRCT", _
                                              oCon)
        daTemp.DeleteCommand.Parameters.AddWithValue("@KOPRCT", lcl_KOPRCT)
        'Arroja los resultados
        Try
            cantAfectada = daTemp.DeleteCommand.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            cantAfectada = 0
        End Try

        'Saca de la Temporal
        ' Only when the server deleted it.
        resultados = Datos.Select("KOPRCT = '" & Replace(lcl_KOPRCT, "'", "''") & "'")
        If cantAfectada > 0 And resultados.Length > 0 Then Datos.Rows.Remove(resultados(0))

        daTemp.Dispose()
        oCon.Close()

        Eliminar = cantAfectada

    End Function
    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        'Esta función acepta un string y ejecuta una instruccion INSERT, UPDATE, DELETE o SELECT
        'si el string es un SELECT carga el recordset de la Tabla temporal con lo que devuelva la consulta
        'devuelve el número de regs que fueron afectados por la consulta. 
        Dim daTemp As SqlDataAdapter
        Dim par As SqlParameter
        Dim i As Integer = 0

        'Añade parámetros
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString &= lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If

        oCon.Open()
        daTemp = New SqlDataAdapter("", oCon)

        ' Parameters are added to SelectCommand, and every branch runs its statement through it.
        ' A SqlParameter can belong to one parameter collection at a time, so they are let go at
        ' the end and the next call can add them again.
        For Each par In lcl_Parametros
            daTemp.SelectCommand.Parameters.Add(par)
        Next

        ' Only the first six characters, lower-cased, pick the branch. Text with leading spaces or
        ' starting with any other keyword falls to Case Else and is run through Fill; for example,
        ' " select x" gives " selec".
        Select Case LCase(Left(StringQry, 6))
            Case "select"
                'Lanza la consulta
                daTemp.SelectCommand.CommandText = StringQry
                ' Rows.Clear keeps the columns. Fill matches result columns by name and adds any
                ' new ones, so columns from an earlier query stay and read as DBNull, which
                ' CargaDatos turns into "" or 0.
                Datos.Rows.Clear()
                Try
                    ' i holds the rows filled, or the rows affected in the other branches, and
                    ' stays 0 when the statement throws. Neither lcl_Indice nor CantidadRegistros
                    ' is updated here; CuentaRegistros refreshes the count.
                    i = daTemp.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "insert"
                'Realiza inserción
                daTemp.SelectCommand.CommandText = StringQry
                daTemp.InsertCommand = daTemp.SelectCommand

                'Arroja los resultados
                Try
                    i = daTemp.InsertCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case "update"
                'Realiza actualización
                daTemp.SelectCommand.CommandText = StringQry
                daTemp.UpdateCommand = daTemp.SelectCommand

                'Arroja los resultados
                Try
                    i = daTemp.UpdateCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try


            Case "delete"
                'Realiza eliminación
                daTemp.SelectCommand.CommandText = StringQry
                daTemp.DeleteCommand = daTemp.SelectCommand

                'Arroja los resultados
                Try
                    i = daTemp.DeleteCommand.ExecuteNonQuery()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Case Else
                'Lanza la consulta
                daTemp.SelectCommand.CommandText = StringQry
                Datos.Rows.Clear()
                Try
                    i = daTemp.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

        End Select

        daTemp.SelectCommand.Parameters.Clear()
        daTemp.Dispose()
        oCon.Close()

        Return i
    End Function

    Public Sub New()
        Dim CadenaConexion As New OleDbConnectionStringBuilder

        CadenaConexion.DataSource = lcl_DireccionDatos
        CadenaConexion.Provider = lcl_ProveedorDeDatos

        ' Field initializers run before this body, so the builder's string is used only when
        ' lcl_ConnectionString starts empty.
        If lcl_ConnectionString = "" Then
            lcl_ConnectionString = CadenaConexion.ConnectionString
        End If

        oCon.ConnectionString = lcl_ConnectionString
    End Sub

    Public Sub RecargaDatosTabla()
        'Esta funcion recarga la tabla temporal usando los parametros conocidos
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString &= lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If
        ' For each product, sums the MAEDDO lines of types BLV, FCV and NCV in the period. NCV
        ' lines are negated, so credit notes lower every total. COSTO is PPPRPMIFRS times CAPRCO1,
        ' and MARGEN is VANELI minus that cost, line by line. Example: VANELI 1000 with PPPRPMIFRS
        ' 6 and CAPRCO1 100 adds 600 to COSTO and 400 to MARGEN; the same line as NCV adds -600
        ' and -400. PORCEN is always 0, MARCA is a single space when the product has no brand, and
        ' the BOSULIDO 'VC' filter applies to the outer selection only, not to the subquery sums.
        Dim daTemp As New SqlDataAdapter("DECLARE @FINI AS DATE={d '2021-08-01'} DECLARE @FFIN AS DATE={d '2021-08-31'} SELECT DISTINCT TOP 10 M.KOPRCT, M.NOKOPR, (SELECT SUM(CASE WHEN TIDO='NCV' THEN CAPRCO1*-1 ELSE CAPRCO1 END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS CANTIDAD,(SELECT SUM(CASE WHEN TIDO='NCV' THEN VANELI*-1 ELSE VANELI END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MONTO,(SELECT SUM(CASE WHEN TIDO='NCV' THEN (PPPRPMIFRS*CAPRCO1)*-1 ELSE (PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS COSTO,(SELECT SUM(CASE WHEN TIDO='NCV' THEN (VANELI-(PPPRPMIFRS*CAPRCO1))*-1 ELSE VANELI-(PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND (MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MARGEN,0 AS PORCEN,MAEPR.FMPR, MAEPR.PFPR, MAEPR.HFPR,MARCA = COALESCE((SELECT TABMR.NOKOMR FROM TABMR WHERE TABMR.KOMR=(SELECT MRPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT)),' ')   FROM MAEDDO AS M, MAEPR WHERE (M.TIDO IN('BLV','FCV','NCV')) AND M.BOSULIDO!='VC' AND(M.FEEMLI BETWEEN @FINI AND @FFIN) AND (M.KOPRCT=MAEPR.KOPR) " _
                                       , oCon)

        'Carga la tabla temporal
        Datos.Clear()
        ' oCon is not opened here: Fill opens a closed connection itself and closes it again.
        lcl_CantidadRegistros = daTemp.Fill(Datos)
        daTemp.Dispose()

        oCon.Close()

        ' Only the index is reset. The field properties and BOF/EOF keep their earlier values
        ' until a move or the Indice setter loads a row.
        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If
    End Sub


    ''' <summary>
    ''' Brings CantidadRegistros in line with Datos after EjecutaQry or Eliminar, since the Indice
    ''' setter checks against it.
    ''' </summary>
    Public Sub CuentaRegistros()
        lcl_CantidadRegistros = Datos.Rows.Count
    End Sub

    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        'Esta funcion corrige los decimales según LCONFIGREGIONAL
        Dim vCorregido As String = ""
        Dim Ssep As String

        'Averigua cual es el separador de decimales que se está usando
        Ssep = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Ssep <> "." Then
            vCorregido = Replace(vOriginal, Ssep, ".")
        Else
            vCorregido = vOriginal
        End If
        CorrigeDecimal = vCorregido
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        'Esta funcion corrige los decimales según LCONFIGREGIONAL
        Dim vCorregido As String = ""
        Dim Ssep As String

        'Averigua cual es el separador de decimales que se está usando
        Ssep = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Ssep <> "." Then
            vCorregido = vOriginal
            vCorregido = Replace(vCorregido, Ssep, ".")
        Else
            vCorregido = vOriginal
        End If

        Return vCorregido
    End Function

    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        'Esta funcion corrige los decimales según LCONFIGREGIONAL
        Dim vCorregido As String = ""
        Dim Ssep As String

        'Averigua cual es el separador de decimales que se está usando
        Ssep = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If Ssep <> "." Then
            vCorregido = vOriginal
            vCorregido = Replace(vCorregido, Ssep, ".")
        Else
            vCorregido = vOriginal
        End If

        Return vCorregido
    End Function

End Class
