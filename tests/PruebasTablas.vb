Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Exercises the table classes against the test server: clsTablaEMAEEDO over EMAEEDO, the two
''' margin classes over QUERY, and clsTablaTABSU. Each class keeps cached rows with a current index
''' that the Move methods and Buscar change. Agregar, Guardar, Eliminar and EjecutaQry return a row
''' count, and a server error shows one message box and yields 0. Parametros feeds every query, and
''' the connection comes from ConnectionString or, when that is unset, from sConexion.
''' </summary>
Public Class PruebasTablas
    ''' <summary>
    ''' The assertions read these columns as IDMAEEDO, FEEMDO, ENTREGADO, DESTINO, CLIENTE,
    ''' DIRECCION and TELEFONO.
    ''' </summary>
    Private Const Pedidos As String = "INSERT INTO EMAEEDO VALUES (1, '2021-08-03', 1, 'SANTIAGO', 'UNO', 'CALLE 1', '111'), (2, '2021-08-05', 0, 'TALCA', 'DOS', 'CALLE 2', '222'), (3, '2021-08-09', 0, 'RANCAGUA', 'TRES', 'CALLE 3', '333');"
    Private Const Margenes As String = "INSERT INTO QUERY (KOPRCT, NOKOPR, MARGEN) VALUES ('P1', 'ACEITE', 10), ('P2', 'ARROZ', 20), ('P3', 'AZUCAR', 30);"

    <Fact>
    Sub LosRegistrosSeCarganRecorrenYBuscan()
        Dim t As New clsTablaEMAEEDO With {.ConnectionString = Servidor(Pedidos)}
        t.RecargaDatosTabla()
        Assert.Equal(3, t.CantidadRegistros)
        t.MoveFirst()
        Assert.Equal({"1", "03/08/2021", "True", "UNO"}, {t.IDMAEEDO, t.FEEMDO.ToString("dd/MM/yyyy"), t.ENTREGADO, t.CLIENTE}.Select(Function(v) CStr(v)))
        t.MoveNext()
        Assert.Equal("TALCA", t.DESTINO)
        t.MoveLast()
        Assert.Equal("CALLE 3", t.DIRECCION)
        t.MovePrevious()
        Assert.Equal("222", t.TELEFONO)
        t.Indice = 0
        Assert.Equal(1, t.IDMAEEDO)
        ' Buscar with one argument matches IDMAEEDO, returns 1 and makes the match the current
        ' row.
        Assert.Equal(1, t.Buscar("3"))
        Assert.Equal("TRES", t.CLIENTE)
        Assert.Equal(1, t.Buscar("TALCA", "DESTINO"))
        ' An Integer and a Long value both match the numeric column.
        Assert.Equal(1, t.Buscar(1, "IDMAEEDO"))
        Assert.Equal("UNO", t.CLIENTE)
        Assert.Equal(1, t.Buscar(3L, "IDMAEEDO"))
        Assert.Equal("TRES", t.CLIENTE)
        t.NuevoRegistro()
        Assert.Equal("", t.CLIENTE)
        t.Parametros.Add(New SqlParameter("@ID", 2))
        Assert.Equal(1, t.EjecutaQry("SELECT * FROM EMAEEDO WHERE IDMAEEDO = @ID"))
        ' After that SELECT the recount gives 1, not 3.
        t.CuentaRegistros()
        Assert.Equal(1, t.CantidadRegistros)
    End Sub

    <Fact>
    Sub LasEscriturasQuedanEnLaBase()
        Dim t As New clsTablaEMAEEDO With {.ConnectionString = Servidor(Pedidos & Margenes)}
        t.RecargaDatosTabla()
        t.NuevoRegistro()
        t.IDMAEEDO = 9
        t.FEEMDO = #8/20/2021#
        t.CLIENTE = "NUEVO"
        ' Agregar inserts the fields set since NuevoRegistro, and the reload then finds row 9 on
        ' the server.
        Assert.Equal(1, t.Agregar())
        t.RecargaDatosTabla()
        Assert.Equal(1, t.Buscar("9"))
        Assert.Equal("NUEVO", t.CLIENTE)
        t.CLIENTE = "CAMBIADO"
        Assert.Equal(1, t.Guardar())
        t.RecargaDatosTabla()
        t.Buscar("9")
        Assert.Equal({"CAMBIADO", "20/08/2021"}, {t.CLIENTE, t.FEEMDO.ToString("dd/MM/yyyy")})
        Assert.Equal(1, t.Eliminar())
        t.RecargaDatosTabla()
        Assert.Equal(0, t.Buscar("9"))
        ' Non-SELECT statements return the rows affected: 3 updated, 1 inserted, then IDs 3 and 7
        ' deleted.
        Assert.Equal(3, t.EjecutaQry("UPDATE EMAEEDO SET ENTREGADO = 1"))
        Assert.Equal(1, t.EjecutaQry("INSERT INTO EMAEEDO (IDMAEEDO, CLIENTE) VALUES (7, 'SIETE')"))
        Assert.Equal(2, t.EjecutaQry("DELETE FROM EMAEEDO WHERE IDMAEEDO > 2"))
        t.RecargaDatosTabla()
        Assert.Equal({1, 2}, t.Datos.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("IDMAEEDO"))))

        ' Both margin classes write their current row to QUERY by KOPRCT.
        For Each m In New Object() {New clsTablaQUERYMARGENESGENERAL, New clsTablaQUERYMARGENESSUCURSAL}
            m.ConnectionString = sConexion
            m.EjecutaQry("SELECT * FROM QUERY ORDER BY KOPRCT")
            ' Ordered by KOPRCT, the first pass raises P3 to 35 and deletes P1; the second raises
            ' P3 to 40 and deletes P2.
            m.MoveLast()
            m.MARGEN = m.MARGEN + 5
            Assert.Equal(1, m.Guardar())
            m.MoveFirst()
            Assert.Equal(1, m.Eliminar())
        Next
        Dim g As New clsTablaQUERYMARGENESGENERAL With {.ConnectionString = sConexion}
        Assert.Equal(1, g.EjecutaQry("SELECT * FROM QUERY"))
        g.MoveFirst()
        Assert.Equal({"P3", "40"}, {g.KOPRCT, CStr(g.MARGEN)})
    End Sub

    <Fact>
    Sub LosBordesDelRecorridoYLasBusquedas()
        Dim t As New clsTablaEMAEEDO With {.ConnectionString = Servidor(Pedidos)}
        t.RecargaDatosTabla()
        t.MoveFirst()
        ' Moving before the first row sets BOF and keeps row 1 current.
        t.MovePrevious()
        Assert.Equal({True, False, True}, {t.BOF, t.EOF, t.IDMAEEDO = 1})
        t.MoveLast()
        t.MoveNext()
        Assert.Equal({False, True, True}, {t.BOF, t.EOF, t.IDMAEEDO = 3})
        ' A failed search returns 0 and leaves the current row, ID 3, in place.
        Assert.Equal(0, t.Buscar("8"))
        Assert.Equal(0, t.Buscar("NADIE", "CLIENTE"))
        Assert.Equal(3, t.IDMAEEDO)
        t.EjecutaQry("DELETE FROM EMAEEDO")
        t.RecargaDatosTabla()
        ' With no rows, each move sets both BOF and EOF.
        t.MoveFirst()
        Assert.Equal({True, True}, {t.BOF, t.EOF})
        t.MoveLast()
        Assert.Equal({True, True}, {t.BOF, t.EOF})
    End Sub

    <Fact>
    Sub LaBusquedaDecimalSirveConComaDecimal()
        Dim m As New clsTablaQUERYMARGENESSUCURSAL With {.ConnectionString = Servidor(
            "INSERT INTO MAEPR (KOPR, NOKOPR) VALUES ('P1', 'ACEITE'), ('P2', 'ARROZ');" &
            "INSERT INTO MAEDDO (TIDO, FEEMLI, BOSULIDO, KOPRCT, NOKOPR, CAPRCO1, PPPRPMIFRS, VANELI) VALUES ('FCV', '2021-08-10', '01', 'P1', 'ACEITE', 1, 7.5, 20), ('FCV', '2021-08-11', '01', 'P2', 'ARROZ', 1, 7, 20);")}
        m.RecargaDatosTabla()
        Dim oCultura = Thread.CurrentThread.CurrentCulture
        ' es-CL writes 12.5 as "12,5", yet the search must still match a MARGEN of 12.5; the
        ' culture is restored before any other assertion runs.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-CL")
        Try
            Assert.Equal(1, m.Buscar(12.5, "MARGEN"))
        Finally
            Thread.CurrentThread.CurrentCulture = oCultura
        End Try
        Assert.Equal("ACEITE", m.NOKOPR)
    End Sub

    <Fact>
    Sub CancelarVuelveAlRegistroActualYConservaLasFilas()
        Dim t As New clsTablaEMAEEDO With {.ConnectionString = Servidor(Pedidos & Margenes)}
        t.RecargaDatosTabla()
        t.MoveLast()
        ' Cancelar after NuevoRegistro returns to the last row and adds nothing to the cache.
        t.NuevoRegistro()
        t.Cancelar()
        Assert.Equal({3, 3}, {t.IDMAEEDO, t.Count})
        ' Before any move the index is -1, so no row is loaded.
        For Each m In New Object() {New clsTablaQUERYMARGENESGENERAL, New clsTablaQUERYMARGENESSUCURSAL}
            m.ConnectionString = sConexion
            m.EjecutaQry("SELECT * FROM QUERY")
            m.Cancelar()
            ' Count still reports the 3 rows that the query loaded.
            Assert.Equal({"", "0", "3"}, {m.KOPRCT, CStr(m.MARGEN), CStr(m.Count)})
        Next
    End Sub

    <Fact>
    Sub LosParametrosSirvenEnCadaConsultaYEscritura()
        Servidor(Pedidos)
        ' Each class takes the connection string of the setting by itself.
        For Each c In New Object() {New clsTablaEMAEEDO, New clsTablaQUERYMARGENESGENERAL, New clsTablaQUERYMARGENESSUCURSAL}
            c.Parametros.Add(New SqlParameter("@ID", 2))
            ' A result of 0 means none of the four statements shows a message box.
            Assert.Equal(0, Responde(DialogResult.OK,
                Sub()
                    Assert.Equal(1, c.EjecutaQry("INSERT INTO EMAEEDO (IDMAEEDO, CLIENTE) VALUES (@ID, 'OTRO')"))
                    ' ID 2 now has both the Pedidos row and the inserted one, so the SELECT and
                    ' the UPDATE each count 2.
                    Assert.Equal(2, c.EjecutaQry("SELECT * FROM EMAEEDO WHERE IDMAEEDO = @ID"))
                    Assert.Equal(2, c.EjecutaQry("UPDATE EMAEEDO SET ENTREGADO = 1 WHERE IDMAEEDO = @ID"))
                    ' Deleting only the OTRO row leaves the table as it started for the next
                    ' class.
                    Assert.Equal(1, c.EjecutaQry("DELETE FROM EMAEEDO WHERE IDMAEEDO = @ID AND CLIENTE = 'OTRO'"))
                End Sub))
        Next
    End Sub

    <Fact>
    Sub OtroServidorOProveedorConservanElRestoDeLaCadena()
        ' sOtro is the address of a first server that holds a single row; the second server
        ' becomes sConexion.
        Dim sOtro = New SqlConnectionStringBuilder(Servidor("INSERT INTO EMAEEDO (IDMAEEDO) VALUES (5);")).DataSource
        Servidor(Pedidos)
        For Each c In New Object() {New clsTablaEMAEEDO, New clsTablaQUERYMARGENESGENERAL, New clsTablaQUERYMARGENESSUCURSAL}
            c.ConnectionString = sConexion
            ' A different provider name still reaches the same server and its 3 rows.
            c.ProveedorDeDatos = "SQLOLEDB"
            Assert.Equal(3, c.EjecutaQry("SELECT * FROM EMAEEDO"))
            ' Changing only DireccionDatos moves the class to the other server, while the user ID
            ' stays in the string.
            c.DireccionDatos = sOtro
            Assert.Equal(1, c.EjecutaQry("SELECT * FROM EMAEEDO"))
            Assert.Equal("prueba", New SqlConnectionStringBuilder(c.ConnectionString).UserID)
        Next
    End Sub

    <Fact>
    Sub UnaEscrituraQueElServidorRechazaNoCambiaLaCache()
        Dim t As New clsTablaEMAEEDO With {.ConnectionString = Servidor(Pedidos &
            "CREATE UNIQUE INDEX UNICO ON EMAEEDO (IDMAEEDO);" &
            "CREATE TRIGGER NO_CAMBIA BEFORE UPDATE ON EMAEEDO BEGIN SELECT RAISE(ABORT, 'CHECK constraint'); END;" &
            "CREATE TRIGGER NO_BORRA BEFORE DELETE ON EMAEEDO BEGIN SELECT RAISE(ABORT, 'REFERENCE constraint'); END;")}
        t.RecargaDatosTabla()
        ' The unique index rejects the insert and the triggers abort the update and the delete:
        ' three failures, three message boxes, each returning 0.
        Assert.Equal(3, Responde(DialogResult.OK,
            Sub()
                t.NuevoRegistro()
                t.IDMAEEDO = 1
                t.FEEMDO = #8/20/2021#
                t.CLIENTE = "OTRO"
                Assert.Equal(0, t.Agregar())
                Assert.Equal(0, t.Guardar())
                Assert.Equal(0, t.Eliminar())
            End Sub))
        ' The cache keeps 3 rows, and row 1's CLIENTE stays UNO.
        Assert.Equal(3, t.Count)
        t.Buscar("1")
        Assert.Equal("UNO", t.CLIENTE)
    End Sub

    <Fact>
    Sub LasClasesDeMargenInsertanLoNuevoYSoloTocanLaCacheQueTienen()
        For Each m In New Object() {New clsTablaQUERYMARGENESGENERAL, New clsTablaQUERYMARGENESSUCURSAL}
            m.ConnectionString = Servidor(Margenes)
            ' The cache starts with P1 and P3 only.
            m.EjecutaQry("SELECT * FROM QUERY WHERE KOPRCT <> 'P2'")
            m.NuevoRegistro()
            ' The quotes in P'4 and D'ONOFRIO must survive the insert and both searches.
            m.KOPRCT = "P'4"
            m.NOKOPR = "D'ONOFRIO"
            Assert.Equal(1, m.Guardar())
            ' Guardar on a row made by NuevoRegistro inserts it and adds it to the cache, giving
            ' 3.
            Assert.Equal(3, m.Count)
            Assert.Equal(1, m.Buscar("P'4"))
            Assert.Equal(1, m.Buscar("D'ONOFRIO", "NOKOPR"))
            Assert.Equal(1, m.Eliminar())
            ' P2 is on the server but not in the cache.
            m.KOPRCT = "P2"
            Assert.Equal(1, m.Guardar())
            Assert.Equal(1, m.Eliminar())
            ' P1 and P3 remain, because P'4 and P2 were both deleted on the server.
            Assert.Equal(2, m.EjecutaQry("SELECT * FROM QUERY"))
        Next
    End Sub

    <Fact>
    Sub UnErrorDeLaBaseSeMuestraYDevuelveCero()
        Dim t As New clsTablaTABSU With {.ConnectionString = Servidor("")}
        ' i starts at -1, so the assertion shows that EjecutaQry really returned 0.
        Dim i = -1
        Assert.Equal(1, Responde(DialogResult.OK, Sub() i = t.EjecutaQry("SELECT * FROM NOEXISTE")))
        Assert.Equal(0, i)
    End Sub
End Class
