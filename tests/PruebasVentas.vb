''' <summary>
''' Checks the sales-margin report behind BtnGenerar. Products (MAEPR), brands (TABMR), branches
''' (TABSU) and sales lines (MAEDDO) go in, and the printed workbook has a General sheet plus branch
''' sheets named in sentence case. B1 of each sheet holds the sales total, and the products with the
''' best margins follow from row 4.
''' </summary>
Public Class PruebasVentas
    Private Const Productos As String = "INSERT INTO MAEPR (KOPR, NOKOPR, TIPR, FMPR, PFPR, HFPR, MRPR) VALUES "
    Private Const Lineas As String = "INSERT INTO MAEDDO (TIDO, FEEMLI, SULIDO, BOSULIDO, KOPRCT, CAPRCO1, PPPRPMIFRS, VANELI) VALUES "

    <Fact>
    Sub VentasListaLosMejoresMargenesEnGeneralYPorSucursal()
        Servidor("INSERT INTO TABSU VALUES ('01', 'CASA MATRIZ'), ('VC', 'VENTAS CORPORATIVAS'), ('02', 'SUCURSAL CENTRO');" &
                 "INSERT INTO TABMR VALUES ('M1', 'CRISOL');" &
                 Productos & "('A', 'ACEITE', 'FPN', 'F1', 'F2', 'F3', 'M1'), ('B', 'ARROZ', 'FPN', 'G1', 'G2', 'G3', ''), ('C', 'DESPACHO', 'SSN', '', '', '', '');" &
                 Lineas & "('FCV', '2021-08-03', '01', '01', 'A', 10, 100, 3000), ('BLV', '2021-08-05', '02', '02', 'B', 5, 200, 1500)," &
                 "('FCV', '2021-08-06', '01', '01', 'C', 1, 0, 9000), ('FCV', '2021-08-07', 'VC', 'VC', 'B', 1, 200, 700), ('FCV', '2021-07-31', '01', '01', 'A', 99, 1, 99000);")

        Dim x = Informe("BtnGenerar", #8/1/2021#, #8/31/2021#)

        Assert.Equal({"General", "Casa matriz", "Sucursal centro"}, x.Hojas)
        ' 3,000 + 1,500 + 700 = 5,200, because product C's 9,000 and the July line are not
        ' counted.
        Assert.Equal("TOTAL VENTA:  " & Format(5200, "#,##0"), x("General!B1"))
        ' For A, cost is 10 × 100 = 1,000 and margin is 3,000 − 1,000 = 2,000; then come margin
        ' over sales, FMPR, PFPR, HFPR and the TABMR brand.
        Assert.Equal({"A", "ACEITE", "10", "3000", "1000", "2000", (2000 / 3000).ToString(Globalization.CultureInfo.InvariantCulture), "F1", "F2", "F3", "CRISOL"},
                     "ABCDEFGHIJK".Select(Function(c) x("General!" & c & "4")))
        ' B's margin is 500 + 500 = 1,000, and two products give Int(2 × 0.2) + 1 = 1 row.
        Assert.Null(x("General!A5"))
        Assert.Equal({"A", "3000", "2000", "1"}, {"A4", "D4", "F4", "G4"}.Select(Function(c) x("Casa matriz!" & c)))
        ' VENTAS CORPORATIVAS gets no sheet, though its sale counts in the general total.
        Assert.Equal({"B", "1500", "500", "1"}, {"A4", "D4", "F4", "G4"}.Select(Function(c) x("Sucursal centro!" & c)))
    End Sub

    <Fact>
    Sub VentasMuestraElVeintePorCientoMasUnoYRestaLasNotasDeCredito()
        ' Ten products with margins 100 to 900, and J with 1,000 less an NCV of 250.
        Servidor(Productos & String.Join(",", Enumerable.Range(1, 10).Select(Function(i) "('" & ChrW(64 + i) & "', 'P', 'FPN', '', '', '', '')")) & ";" &
                 Lineas & String.Join(",", Enumerable.Range(1, 9).Select(Function(i) "('FCV', '2021-08-02', '01', '01', '" & ChrW(64 + i) & "', 1, 0, " & i * 100 & ")")) &
                 ", ('FCV', '2021-08-02', '01', '01', 'J', 10, 100, 2000), ('NCV', '2021-08-09', '01', '01', 'J', 2, 100, 450);")

        Dim x = Informe("BtnGenerar", #8/1/2021#, #8/31/2021#)

        ' Int(10 * 0.2) = 2, and the loop writes one row more.
        Assert.Equal({"I", "H", "J"}, {"A4", "A5", "A6"}.Select(Function(c) x("General!" & c)))
        Assert.Null(x("General!A7"))
        ' J nets its NCV: 10 − 2 = 8 units, 2,000 − 450 = 1,550 sales, cost 800 and margin 750,
        ' which falls below H's 800.
        Assert.Equal({"8", "1550", "800", "750"}, {"C6", "D6", "E6", "F6"}.Select(Function(c) x("General!" & c)))
    End Sub

    <Fact>
    Sub VentasSinVentasDejaLasHojasSinFilas()
        Servidor("INSERT INTO TABSU VALUES ('01', 'CASA MATRIZ'), ('02', 'SUCURSAL CENTRO');" &
                 Productos & "('A', 'ACEITE', 'FPN', '', '', '', '');" &
                 Lineas & "('FCV', '2021-08-03', '01', '01', 'A', 10, 100, 3000);")

        ' Branch 02 sells nothing in August, and no one sells in July.
        Dim x = Informe("BtnGenerar", #8/1/2021#, #8/31/2021#)
        Assert.Equal({"TOTAL VENTA:  0", Nothing}, {"B1", "A4"}.Select(Function(c) x("Sucursal centro!" & c)))
        x = Informe("BtnGenerar", #7/1/2021#, #7/31/2021#)
        ' Even with no July sales, both branch sheets are made.
        Assert.Equal({"General", "Casa matriz", "Sucursal centro"}, x.Hojas)
        Assert.Equal({"TOTAL VENTA:  0", Nothing}, {"B1", "A4"}.Select(Function(c) x("General!" & c)))
    End Sub
End Class
