''' <summary>
''' Keeps rows of the EMAEEDO table in the Datos DataTable and exposes one row at a time through
''' typed properties, working like a recordset cursor. RecargaDatosTabla or a select passed to
''' EjecutaQry fills Datos; the Move methods, Indice and Buscar then pick a row, and CargaDatos
''' copies its columns into the private fields behind the properties. Agregar, Guardar and Eliminar
''' send those fields to the server over the shared oCon connection, which is opened and closed
''' around each command, and then mirror the change in Datos when the server reports affected rows.
''' The connection properties rewrite lcl_ConnectionString and oCon.ConnectionString together so the
''' two stay in step.
''' </summary>
Public Class clsTablaEMAEEDO
    ' The account and the server come from the setting, not from the code.
    Private lcl_ConnectionString As String = sConexion
    ''' <summary>
    ''' The SQL in this class names the table directly and never reads this field, so changing it
    ''' only changes what Tabla returns.
    ''' </summary>
    Private lcl_Tabla As String = "EMAEEDO"
    ''' <summary>
    ''' Filled by the ConnectionString setter from the Data Source key, and written back into the
    ''' string by DireccionDatos and ProveedorDeDatos.
    ''' </summary>
    Private lcl_DireccionDatos As String = ""
    ''' <summary>
    ''' Text appended to the connection string at the next RecargaDatosTabla or EjecutaQry, then
    ''' emptied so it is appended only once.
    ''' </summary>
    Private lcl_ParametrosConexion As String
    Private lcl_ProveedorDeDatos As String = ""

    ''' <summary>
    ''' -1 means no current row; RecargaDatosTabla sets it to 0 or -1 depending on whether rows came
    ''' back.
    ''' </summary>
    Private lcl_Indice As Integer = -1
    ''' <summary>
    ''' Set only by RecargaDatosTabla and CuentaRegistros; Agregar, Eliminar and selects through
    ''' EjecutaQry leave it alone, so it can differ from Count.
    ''' </summary>
    Private lcl_CantidadRegistros As Integer
    ''' <summary>
    ''' BOF and EOF change only in the Move methods; the Indice setter and Buscar leave them as they
    ''' were.
    ''' </summary>
    Private lcl_BOF As Boolean
    Private lcl_EOF As Boolean

    ''' <summary>
    ''' Expected to hold SqlParameter objects; EjecutaQry adds each one to its command on every
    ''' call.
    ''' </summary>
    Private lcl_Parametros As New Collection
    Private lcl_CampoClave As String = "IDMAEEDO"

    ''' <summary>
    ''' Values of the current row: CargaDatos fills them, LimpiaDatos resets them, and Agregar,
    ''' Guardar and Eliminar send them to the server.
    ''' </summary>
    Dim lcl_IDMAEEDO As Integer
    Dim lcl_FEEMDO As Date
    Dim lcl_ENTREGADO As Boolean
    Dim lcl_DESTINO As String
    Dim lcl_CLIENTE As String
    Dim lcl_DIRECCION As String
    Dim lcl_TELEFONO As String

    ''' <summary>
    ''' Local cache of the rows; positions in it are what lcl_Indice counts.
    ''' </summary>
    Public Datos As New DataTable
    ''' <summary>
    ''' Shared by every command in the class; each method opens it and closes it again before
    ''' returning.
    ''' </summary>
    Public oCon As New System.Data.SqlClient.SqlConnection  ' ADO Connection
    Dim lcl_Nuevo As Boolean = False

    Public Property Parametros() As Collection
        Get
            Return lcl_Parametros
        End Get
        Set(ByVal value As Collection)
            lcl_Parametros = value
        End Set
    End Property

    Public Property Nuevo() As Boolean
        Get
            Return lcl_Nuevo
        End Get
        Set(ByVal value As Boolean)
            lcl_Nuevo = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the fields so the caller can set the properties and then call Agregar; lcl_Indice
    ''' keeps pointing at the previous row.
    ''' </summary>
    Public Sub NuevoRegistro()
        lcl_Nuevo = True
        LimpiaDatos()
    End Sub
    ''' <summary>
    ''' Drops any edited values by reloading the row at lcl_Indice; when that is -1, CargaDatos
    ''' exits early and the fields stay cleared.
    ''' </summary>
    Public Sub Cancelar()
        lcl_Nuevo = False
        LimpiaDatos()
        CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' Live row count of Datos, unlike CantidadRegistros, which only changes when it is set
    ''' explicitly.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return Datos.Rows.Count
        End Get
    End Property
    Public ReadOnly Property BOF() As Boolean
        Get
            Return lcl_BOF
        End Get
    End Property
    Public ReadOnly Property EOF() As Boolean
        Get
            Return lcl_EOF
        End Get
    End Property

    Public Property Indice() As Integer
        Get
            Return lcl_Indice
        End Get
        Set(ByVal Value As Integer)
            ' Values above lcl_CantidadRegistros, below zero or past the last loaded row are
            ' rejected.
            If Value > lcl_CantidadRegistros Or Value < 0 Or Value >= Datos.Rows.Count Then
                Exit Property
            End If
            lcl_Indice = Value
            ' With 5 rows loaded, Indice = 4 loads the last row, while Indice = 5 is rejected by
            ' the test above and changes nothing.
            CargaDatos(Value)
        End Set
    End Property
    ''' <summary>
    ''' Clears first, so an empty table or an index outside 0 to Rows.Count - 1 leaves the fields at
    ''' their defaults. Each column is copied only when Datos has it, so a narrower select run
    ''' through EjecutaQry still loads the columns it returned. IIf evaluates both branches, which
    ''' is harmless here because both are plain reads.
    ''' </summary>
    Public Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()
        If (Datos.Rows.Count = 0) Or (vIndice >= Datos.Rows.Count) Or (vIndice < 0) Then
            Exit Sub
        End If
        If Datos.Columns.Contains("IDMAEEDO") Then
            lcl_IDMAEEDO = IIf(IsDBNull(Datos.Rows(vIndice).Item("IDMAEEDO")), 0, Datos.Rows(vIndice).Item("IDMAEEDO"))
        End If
        If Datos.Columns.Contains("FEEMDO") Then
            lcl_FEEMDO = IIf(IsDBNull(Datos.Rows(vIndice).Item("FEEMDO")), "#12:00:00#", Datos.Rows(vIndice).Item("FEEMDO"))
        End If
        If Datos.Columns.Contains("ENTREGADO") Then
            ' Unlike the other columns, ENTREGADO is read without a DBNull test, so this column
            ' must hold a value in the row.
            lcl_ENTREGADO = Datos.Rows(vIndice).Item("ENTREGADO")
        End If
        If Datos.Columns.Contains("DESTINO") Then
            lcl_DESTINO = IIf(IsDBNull(Datos.Rows(vIndice).Item("DESTINO")), "", Datos.Rows(vIndice).Item("DESTINO"))
        End If
        If Datos.Columns.Contains("CLIENTE") Then
            lcl_CLIENTE = IIf(IsDBNull(Datos.Rows(vIndice).Item("CLIENTE")), "", Datos.Rows(vIndice).Item("CLIENTE"))
        End If
        If Datos.Columns.Contains("DIRECCION") Then
            lcl_DIRECCION = IIf(IsDBNull(Datos.Rows(vIndice).Item("DIRECCION")), "", Datos.Rows(vIndice).Item("DIRECCION"))
        End If
        If Datos.Columns.Contains("TELEFONO") Then
            lcl_TELEFONO = IIf(IsDBNull(Datos.Rows(vIndice).Item("TELEFONO")), "", Datos.Rows(vIndice).Item("TELEFONO"))
        End If
    End Sub
    ''' <summary>
    ''' At the last row, and also when Datos is empty (index -1 against a limit of -1), only EOF is
    ''' raised and the index stays. Example: with 3 rows at index 2, EOF becomes True and the fields
    ''' keep row 2.
    ''' </summary>
    Public Sub MoveNext()

        'Si es el último avisar
        If lcl_Indice >= (Datos.Rows.Count - 1) Then
            lcl_BOF = False : lcl_EOF = True
            Exit Sub
        End If

        lcl_BOF = False
        lcl_EOF = False

        'Mover al siguiente registro
        lcl_Indice += 1
        CargaDatos(lcl_Indice)
    End Sub
    ''' <summary>
    ''' At index 0, or at -1 when nothing is loaded, only BOF is raised and the fields are not
    ''' reloaded.
    ''' </summary>
    Public Sub MovePrevious()

        'Si es el primer registro, avisar
        If lcl_Indice <= 0 Then
            lcl_BOF = True : lcl_EOF = False
            Exit Sub
        End If

        lcl_EOF = False : lcl_BOF = False

        lcl_Indice -= 1
        CargaDatos(lcl_Indice)
    End Sub
    ''' <summary>
    ''' On an empty table both flags go True and lcl_Indice is not touched.
    ''' </summary>
    Public Sub MoveLast()
        'Si no hay datos
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True : lcl_EOF = True
            Exit Sub
        Else
            lcl_BOF = False : lcl_EOF = False
        End If

        lcl_Indice = Datos.Rows.Count - 1
        CargaDatos(lcl_Indice)
    End Sub
    Public Sub MoveFirst()
        'Si no hay datos
        If Datos.Rows.Count = 0 Then
            lcl_BOF = True : lcl_EOF = True
            Exit Sub
        Else
            lcl_BOF = False : lcl_EOF = False
        End If
        lcl_Indice = 0
        CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>
    ''' New Date is the minimum Date value, the same default FEEMDO has before any row is loaded.
    ''' </summary>
    Private Sub LimpiaDatos()
        lcl_IDMAEEDO = 0
        lcl_FEEMDO = New Date
        lcl_ENTREGADO = False
        lcl_DESTINO = ""
        lcl_CLIENTE = ""
        lcl_DIRECCION = ""
        lcl_TELEFONO = ""

    End Sub

    ''' <summary>
    ''' These setters only change the in-memory field; nothing reaches the server or Datos until
    ''' Agregar or Guardar runs.
    ''' </summary>
    Public Property IDMAEEDO() As Integer
        Set(ByVal Value As Integer)
            lcl_IDMAEEDO = Value
        End Set
        Get
            Return lcl_IDMAEEDO
        End Get
    End Property
    Public Property FEEMDO() As Date
        Set(ByVal Value As Date)
            lcl_FEEMDO = Value
        End Set
        Get
            Return lcl_FEEMDO
        End Get
    End Property
    Public Property ENTREGADO() As Boolean
        Set(ByVal Value As Boolean)
            lcl_ENTREGADO = Value
        End Set
        Get
            Return lcl_ENTREGADO
        End Get
    End Property
    Public Property DESTINO() As String
        Set(ByVal Value As String)
            lcl_DESTINO = Value
        End Set
        Get
            Return lcl_DESTINO
        End Get
    End Property
    Public Property CLIENTE() As String
        Set(ByVal Value As String)
            lcl_CLIENTE = Value
        End Set
        Get
            Return lcl_CLIENTE
        End Get
    End Property
    Public Property DIRECCION() As String
        Set(ByVal Value As String)
            lcl_DIRECCION = Value
        End Set
        Get
            Return lcl_DIRECCION
        End Get
    End Property
    Public Property TELEFONO() As String
        Set(ByVal Value As String)
            lcl_TELEFONO = Value
        End Set
        Get
            Return lcl_TELEFONO
        End Get
    End Property

    ''' <summary>
    ''' Value from the last RecargaDatosTabla or CuentaRegistros call, not a live count.
    ''' </summary>
    Public ReadOnly Property CantidadRegistros() As Integer
        Get
            Return lcl_CantidadRegistros
        End Get
    End Property

    Public Property ConnectionString() As String
        Get
            Return lcl_ConnectionString
        End Get
        Set(ByVal value As String)
            lcl_ConnectionString = value
            ' The OLE DB builder is used only to pull out the Provider and Data Source keys; the
            ' same string still goes unchanged to the SqlConnection.
            Dim Construye As New Data.OleDb.OleDbConnectionStringBuilder(value)
            lcl_ProveedorDeDatos = Construye.Provider
            lcl_DireccionDatos = Construye.DataSource
            oCon.ConnectionString = value
        End Set
    End Property

    Public ReadOnly Property Tabla() As String
        Get
            Return lcl_Tabla
        End Get
    End Property

    Public Property ProveedorDeDatos() As String
        Get
            Return lcl_ProveedorDeDatos
        End Get
        Set(ByVal value As String)
            lcl_ProveedorDeDatos = value
            ' Only the data source of the string is set again; the provider is only stored, as
            ' SqlClient has no such key.
            Dim Construye As New Data.SqlClient.SqlConnectionStringBuilder(lcl_ConnectionString)
            Construye.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = Construye.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property
    ''' <summary>
    ''' Example: with "Data Source=a;Initial Catalog=b", setting "c" gives "Data Source=c;Initial
    ''' Catalog=b". A string holding a key SqlClient does not know, such as Provider, makes the
    ''' builder throw.
    ''' </summary>
    Public Property DireccionDatos() As String
        Get
            Return lcl_DireccionDatos
        End Get
        Set(ByVal value As String)
            lcl_DireccionDatos = value
            ' Only the data source of the string changes; every other key stays.
            Dim Construye As New Data.SqlClient.SqlConnectionStringBuilder(lcl_ConnectionString)
            Construye.DataSource = lcl_DireccionDatos
            lcl_ConnectionString = Construye.ConnectionString
            oCon.ConnectionString = lcl_ConnectionString
        End Set
    End Property

    ''' <summary>
    ''' Concatenated directly onto the connection string, so any separating semicolon has to be part
    ''' of one of the two strings.
    ''' </summary>
    Public Property ParametrosConexion() As String
        Get
            Return lcl_ParametrosConexion
        End Get
        Set(ByVal value As String)
            lcl_ParametrosConexion = value
        End Set
    End Property

    ''' <summary>
    ''' Compares IDMAEEDO with a quoted literal that DataTable.Select converts to the column type.
    ''' It returns the number of matches and loads the first one, but lcl_Indice is not moved, so
    ''' the next MoveNext or MovePrevious starts from the old position.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String) As Integer
        Dim DR() As DataRow
        Dim Resultado As Integer

        ' Doubling quotes keeps the literal intact in the filter expression: O'Hara becomes
        ' 'O''Hara'.
        DR = Datos.Select("IDMAEEDO = '" & Replace(sValorClave, "'", "''") & "'")
        Resultado = DR.Count
        If Resultado > 0 Then
            CargaDatos(Datos.Rows.IndexOf(DR(0)))
        End If
        Return Resultado

    End Function
    ''' <summary>
    ''' Square brackets let the column name contain spaces; the value is compared as quoted text.
    ''' </summary>
    Public Function Buscar(ByVal sValorClave As String, ByVal sCampo As String) As Integer
        Dim DR() As DataRow
        Dim Resultado As Integer

        DR = Datos.Select("[" & sCampo & "] = '" & Replace(sValorClave, "'", "''") & "'")
        Resultado = DR.Count
        If Resultado > 0 Then
            CargaDatos(Datos.Rows.IndexOf(DR(0)))
        End If
        Return Resultado

    End Function
    ''' <summary>
    ''' Integer and Long values go into the filter unquoted, as numeric literals.
    ''' </summary>
    Public Function Buscar(ByVal iValorClave As Integer, ByVal sCampo As String) As Integer
        Dim DR() As DataRow
        Dim Resultado As Integer

        DR = Datos.Select("[" & sCampo & "] = " & iValorClave)
        Resultado = DR.Count
        If Resultado > 0 Then
            CargaDatos(Datos.Rows.IndexOf(DR(0)))
        End If
        Return Resultado

    End Function
    Public Function Buscar(ByVal lValorClave As Long, ByVal sCampo As String) As Integer
        Dim DR() As DataRow
        Dim Resultado As Integer

        DR = Datos.Select("[" & sCampo & "] = " & lValorClave)
        Resultado = DR.Count
        If Resultado > 0 Then
            CargaDatos(Datos.Rows.IndexOf(DR(0)))
        End If
        Return Resultado

    End Function
    Public Function Buscar(ByVal dValorClave As Double, ByVal sCampo As String) As Integer
        Dim DR() As DataRow
        Dim Resultado As Integer

        ' The filter expression needs "." as decimal point whatever the culture: 1,5 under a comma
        ' culture becomes 1.5 here.
        DR = Datos.Select("[" & sCampo & "] = " & CorrigeDecimal(dValorClave))
        Resultado = DR.Count
        If Resultado > 0 Then
            CargaDatos(Datos.Rows.IndexOf(DR(0)))
        End If
        Return Resultado

    End Function
    ''' <summary>
    ''' Next value after column 0 of the last cached row, or 0 when Datos is empty; it relies on the
    ''' last row holding the largest value in that column.
    ''' </summary>
    Private Function NuevoIndice() As Integer
        Dim SigIndice As Integer = 0
        If Datos.Rows.Count = 0 Then
            SigIndice = 0
        Else
            SigIndice = Datos.Rows(Datos.Rows.Count - 1)(0) + 1
        End If

        Return SigIndice
    End Function
    Public Function Agregar() As Integer

        ' Open sits outside the Try, so a failed connection raises to the caller instead of
        ' showing a message.
        oCon.Open()

        Dim Adaptador As New System.Data.SqlClient.SqlDataAdapter("", oCon)
        Dim Resultado As Integer
        With Adaptador
            .InsertCommand = New System.Data.SqlClient.SqlCommand( _
                    "INSERT INTO EMAEEDO " & _
                    "(" & _
                    "IDMAEEDO" & _
                    ",FEEMDO" & _
                    ",ENTREGADO" & _
                    ",DESTINO" & _
                    ",CLIENTE" & _
                    ",DIRECCION" & _
                    ",TELEFONO" & _
                    ")" & _
                    "VALUES" & _
                    "(" & _
                    "@IDMAEEDO" & _
                    ",@FEEMDO" & _
                    ",@ENTREGADO" & _
                    ",@DESTINO" & _
                    ",@CLIENTE" & _
                    ",@DIRECCION" & _
                    ",@TELEFONO" & _
                    ")" _
                    , oCon)
            .InsertCommand.Parameters.AddWithValue("@IDMAEEDO", lcl_IDMAEEDO)
            ' Only the date part is sent, so any time of day is dropped on the server, while the
            ' cached row below keeps the full value.
            .InsertCommand.Parameters.AddWithValue("@FEEMDO", lcl_FEEMDO.Date)
            .InsertCommand.Parameters.AddWithValue("@ENTREGADO", lcl_ENTREGADO)
            .InsertCommand.Parameters.AddWithValue("@DESTINO", lcl_DESTINO)
            .InsertCommand.Parameters.AddWithValue("@CLIENTE", lcl_CLIENTE)
            .InsertCommand.Parameters.AddWithValue("@DIRECCION", lcl_DIRECCION)
            .InsertCommand.Parameters.AddWithValue("@TELEFONO", lcl_TELEFONO)
            ' Errors are shown in a message box and reported as 0, so callers tell success from
            ' failure only by the return value.
            Try
                Resultado = Adaptador.InsertCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Resultado = 0
            End Try

        End With
        Adaptador.Dispose()
        oCon.Close()


        ' On an empty cache the whole table is reloaded whatever the insert returned, and
        ' MoveFirst then replaces the fields with row 0.
        If Datos.Rows.Count = 0 Then
            Me.RecargaDatosTabla()
            MoveFirst()

        ElseIf Resultado > 0 Then

            ' With rows already loaded, the row the server took is appended locally without
            ' querying the server again. lcl_Nuevo is reset only on this path.
            Dim newRow As DataRow = Datos.NewRow()

            newRow.BeginEdit()
            newRow("IDMAEEDO") = lcl_IDMAEEDO
            newRow("FEEMDO") = lcl_FEEMDO
            newRow("ENTREGADO") = lcl_ENTREGADO
            newRow("DESTINO") = lcl_DESTINO
            newRow("CLIENTE") = lcl_CLIENTE
            newRow("DIRECCION") = lcl_DIRECCION
            newRow("TELEFONO") = lcl_TELEFONO

            newRow.EndEdit()
            Datos.Rows.Add(newRow)
            lcl_Nuevo = False

        End If
        Return Resultado

    End Function

    Public Function Guardar() As Integer

        oCon.Open()

        Dim Adaptador As New System.Data.SqlClient.SqlDataAdapter("", oCon)
        Dim Resultado As Integer
        With Adaptador

            .UpdateCommand = New System.Data.SqlClient.SqlCommand( _
                    "UPDATE EMAEEDO SET " & _
                    "EMAEEDO.IDMAEEDO = @IDMAEEDO" & _
                    ", EMAEEDO.FEEMDO = @FEEMDO" & _
                    ", EMAEEDO.ENTREGADO = @ENTREGADO" & _
                    ", EMAEEDO.DESTINO = @DESTINO" & _
                    ", EMAEEDO.CLIENTE = @CLIENTE" & _
                    ", EMAEEDO.DIRECCION = @DIRECCION" & _
                    ", EMAEEDO.TELEFONO = @TELEFONO" & _
                     " WHERE EMAEEDO.IDMAEEDO = @IDMAEEDO" & _
                     "" _
                    , oCon)
            .UpdateCommand.Parameters.AddWithValue("@IDMAEEDO", lcl_IDMAEEDO)
            .UpdateCommand.Parameters.AddWithValue("@FEEMDO", lcl_FEEMDO.Date)
            .UpdateCommand.Parameters.AddWithValue("@ENTREGADO", lcl_ENTREGADO)
            .UpdateCommand.Parameters.AddWithValue("@DESTINO", lcl_DESTINO)
            .UpdateCommand.Parameters.AddWithValue("@CLIENTE", lcl_CLIENTE)
            .UpdateCommand.Parameters.AddWithValue("@DIRECCION", lcl_DIRECCION)
            .UpdateCommand.Parameters.AddWithValue("@TELEFONO", lcl_TELEFONO)
            Try
                Resultado = Adaptador.UpdateCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Resultado = 0
            End Try

        End With
        Adaptador.Dispose()
        oCon.Close()

        ' The cached row with the current IDMAEEDO changes only when the server saved it.
        Dim DR() As DataRow
        ' The id is compared as quoted text, for example "IDMAEEDO = '42'", which DataTable.Select
        ' converts to the column type.
        DR = Datos.Select("IDMAEEDO = '" & lcl_IDMAEEDO & "'")
        If Resultado = 0 Or DR.Length = 0 Then Return Resultado
        DR(0).BeginEdit()
        DR(0)("IDMAEEDO") = lcl_IDMAEEDO
        DR(0)("FEEMDO") = lcl_FEEMDO
        DR(0)("ENTREGADO") = lcl_ENTREGADO
        DR(0)("DESTINO") = lcl_DESTINO
        DR(0)("CLIENTE") = lcl_CLIENTE
        DR(0)("DIRECCION") = lcl_DIRECCION
        DR(0)("TELEFONO") = lcl_TELEFONO

        DR(0).EndEdit()
        ' Marks the edited row as unchanged, so Datos does not list it as a pending modification.
        DR(0).AcceptChanges()
        Return Resultado

    End Function
    ''' <summary>
    ''' The id is written into the statement text as a plain integer, so no parameters are needed.
    ''' </summary>
    Public Function Eliminar() As Integer
        oCon.Open()

        Dim Adaptador As New System.Data.SqlClient.SqlDataAdapter("", oCon)
        Dim Resultado As Integer
        With Adaptador
            ' AHORA EL COMANDO
            .DeleteCommand = New System.Data.SqlClient.SqlCommand( _
                    "DELETE FROM EMAEEDO WHERE IDMAEEDO = " & lcl_IDMAEEDO.ToString & "" _
                    , oCon)
            Try
                Resultado = Adaptador.DeleteCommand.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.Message)
                Resultado = 0
            End Try
        End With

        Dim DR() As DataRow
        ' lcl_Indice is left as it was, so it may now point at the next row or past the end.
        ' Reload the fields with a Move method. The cached row goes only when the server deleted
        ' it.
        DR = Datos.Select("IDMAEEDO = '" & lcl_IDMAEEDO & "'")
        If Resultado > 0 And DR.Length > 0 Then Datos.Rows.Remove(DR(0))

        Adaptador.Dispose()
        oCon.Close()
        Return Resultado

    End Function

    ''' <summary>
    ''' The kind of statement comes from its first six characters, lower-cased. Text that does not
    ''' start with select, insert, update or delete, for example one with a leading space, runs
    ''' nothing and returns 0. Errors are shown in a message box and leave the result at 0.
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer

        Dim Resultado As Integer = 0


        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If

        ' Open sits outside any Try, so a connection failure raises to the caller.
        oCon.Open()

        Dim adapter As New System.Data.SqlClient.SqlDataAdapter("", oCon)
        Dim Parametro As System.Data.SqlClient.SqlParameter

        ' Every kind of statement runs through SelectCommand, which holds the parameters.
        For Each Parametro In lcl_Parametros
            adapter.SelectCommand.Parameters.Add(Parametro)
        Next

        Dim QryTipo As String = LCase(Microsoft.VisualBasic.Left(StringQry, 6))

        Select Case QryTipo
            Case "select"

                adapter.SelectCommand.CommandText = StringQry
                ' Only the rows are cleared; existing columns stay and Fill adds any new ones.
                ' lcl_Indice, CantidadRegistros and the fields are not updated, so a Move call is
                ' needed before reading the properties.
                Datos.Rows.Clear()
                Try
                    Resultado = adapter.Fill(Datos)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "insert"
                adapter.SelectCommand.CommandText = StringQry
                ' The same command object is only given the insert role; ExecuteNonQuery returns
                ' the number of affected rows.
                adapter.InsertCommand = adapter.SelectCommand
                Try
                    Resultado = adapter.InsertCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "update"
                adapter.SelectCommand.CommandText = StringQry
                adapter.UpdateCommand = adapter.SelectCommand
                Try
                    Resultado = adapter.UpdateCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Case "delete"
                adapter.SelectCommand.CommandText = StringQry
                adapter.DeleteCommand = adapter.SelectCommand
                Try
                    Resultado = adapter.DeleteCommand.ExecuteNonQuery
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
        End Select

        ' The parameters are let go, so that the next call can add them again.
        adapter.SelectCommand.Parameters.Clear()
        adapter.Dispose()
        oCon.Close()

        Return Resultado

    End Function

    ''' <summary>
    ''' Field initializers run before this body, so lcl_ConnectionString already holds sConexion;
    ''' the OLE DB builder's string replaces it only when that value is empty.
    ''' </summary>
    Public Sub New()
        ' Cargar Datos Tabla
        Dim consObj As New Data.OleDb.OleDbConnectionStringBuilder()
        consObj.DataSource = lcl_DireccionDatos
        consObj.Provider = lcl_ProveedorDeDatos

        If lcl_ConnectionString = "" Then lcl_ConnectionString = consObj.ConnectionString
        oCon.ConnectionString = lcl_ConnectionString

    End Sub

    ''' <summary>
    ''' Fill opens the closed connection and closes it again by itself, so no explicit Open is
    ''' needed before it.
    ''' </summary>
    Public Sub RecargaDatosTabla()

        ' CARGAR AL DATADAPTER
        If lcl_ParametrosConexion <> "" Then
            lcl_ConnectionString = lcl_ConnectionString & lcl_ParametrosConexion
            lcl_ParametrosConexion = ""
            oCon.ConnectionString = lcl_ConnectionString
        End If

        Dim Adaptador As New System.Data.SqlClient.SqlDataAdapter("SELECT * FROM EMAEEDO", oCon)
        Datos.Clear()

        ' Fill returns the number of rows added, which becomes CantidadRegistros.
        lcl_CantidadRegistros = Adaptador.Fill(Datos)
        Adaptador.Dispose()
        oCon.Close()

        ' Only the index is reset; the fields are not loaded and BOF and EOF keep their old values
        ' until a Move method runs.
        If Datos.Rows.Count > 0 Then
            lcl_Indice = 0
        Else
            lcl_Indice = -1
        End If

    End Sub

    ''' <summary>
    ''' Brings CantidadRegistros back in line with Datos after Agregar, Eliminar or a select through
    ''' EjecutaQry.
    ''' </summary>
    Public Sub CuentaRegistros()
        lcl_CantidadRegistros = Datos.Rows.Count
    End Sub
    ''' <summary>
    ''' Replaces the culture's decimal separator with ".", for example "3,25" becomes "3.25" under a
    ''' comma culture.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As String) As String
        Dim Resultado As String = ""

        Dim SepOriginal As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator
        If SepOriginal <> "." Then
            Resultado = Replace(vOriginal, SepOriginal, ".")
        Else
            Resultado = vOriginal
        End If
        Return Resultado

    End Function
    ''' <summary>
    ''' Same conversion for Single: CStr formats with the current culture, and the separator is then
    ''' swapped for ".".
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As Single) As String
        Dim Resultado As String = ""

        Dim SepOriginal As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If SepOriginal <> "." Then
            Resultado = CStr(vOriginal)
            Resultado = Replace(Resultado, SepOriginal, ".")
        Else
            Resultado = CStr(vOriginal)
        End If
        Return Resultado

    End Function
    ''' <summary>
    ''' Same conversion for Double, used by the Double overload of Buscar to build its filter
    ''' expression.
    ''' </summary>
    Private Function CorrigeDecimal(ByVal vOriginal As Double) As String
        Dim Resultado As String = ""

        Dim SepOriginal As String = My.Application.Culture.NumberFormat.NumberDecimalSeparator

        If SepOriginal <> "." Then
            Resultado = CStr(vOriginal)
            Resultado = Replace(Resultado, SepOriginal, ".")
        Else
            Resultado = CStr(vOriginal)
        End If
        Return Resultado

    End Function

End Class
