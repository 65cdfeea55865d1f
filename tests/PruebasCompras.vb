''' <summary>
''' Checks the supplier-purchases report behind BtnCompras. Each test loads suppliers (MAEEN),
''' products (MAEPR), purchase documents (MAEEDO) and their lines (MAEDDO), runs the report for a
''' date range and reads the printed workbook. The "Compra Proveedores" sheet holds the total in C2
''' and one row per supplier from row 5, largest net first. Answering Yes to the message box adds
''' one detail sheet per supplier, in that same order.
''' </summary>
Public Class PruebasCompras
    Private Const Documentos As String = "INSERT INTO MAEEDO (IDMAEEDO, EMPRESA, TIDO, ENDO, ENDOFI, FEEMDO, TIMODO, TAMODO, VANEDO, ESDO) VALUES "
    ''' <summary>
    ''' Lines join their document by IDMAEEDO, and the detail sheets show CAPRCO1, VANELI, VAIVLI
    ''' and VABRLI in columns C to F.
    ''' </summary>
    Private Const Lineas As String = "INSERT INTO MAEDDO (IDMAEEDO, TIDO, KOPRCT, ENDO, ENDOFI, CAPRCO1, VANELI, VAIVLI, VABRLI) VALUES "

    ''' <summary>
    ''' In August 76001 buys 1,000 and 76002 buys 3,000, 4,000 in all; document 3 is dated
    ''' September.
    ''' </summary>
    Private Sub DosProveedores()
        Servidor("INSERT INTO MAEEN (KOEN, SUEN, NOKOEN) VALUES ('76001', '', 'NORTE LTDA'), ('76002', '', 'SUR S.A.');" &
                 "INSERT INTO MAEPR (KOPR, NOKOPR) VALUES ('P1', 'ACEITE'), ('P2', 'ARROZ');" &
                 Documentos & "(1, '01', 'FCC', '76001', '76001', '2021-08-04', 'N', 1, 1000, 'C'), (2, '01', 'FCC', '76002', '76002', '2021-08-09', 'N', 1, 3000, 'C')," &
                 "(3, '01', 'FCC', '76001', '76001', '2021-09-01', 'N', 1, 5000, 'C');" &
                 Lineas & "(1, 'FCC', 'P1', '76001', '76001', 4, 1000, 190, 1190), (2, 'FCC', 'P2', '76002', '76002', 10, 1200, 228, 1428), (2, 'FCC', 'P1', '76002', '76002', 3, 1800, 342, 2142);")
    End Sub

    <Fact>
    Sub ComprasConDetalleAgregaUnaHojaPorProveedor()
        DosProveedores()

        Dim x = Informe("BtnCompras", #8/1/2021#, #8/31/2021#, DialogResult.Yes)

        Assert.Equal({"Compra Proveedores", "SUR S.A.", "NORTE LTDA"}, x.Hojas)
        ' Tax 228 + 342 = 570 and gross 1,428 + 2,142 = 3,570 add both lines of document 2, and
        ' the share is 3,000 / 4,000 = 0.75.
        Assert.Equal({"76002", "SUR S.A.", "3000", "570", "3570", "0.75"}, "ABCDEF".Select(Function(c) x("Compra Proveedores!" & c & "5")))
        Assert.Equal({"76001", "1000", "0.25"}, {"A6", "C6", "F6"}.Select(Function(c) x("Compra Proveedores!" & c)))
        Assert.Equal("4000", x("Compra Proveedores!C2"))
        ' P1 (net 1,800) comes before P2 (net 1,200), though P2 has more units.
        Assert.Equal({"P1", "ACEITE", "3", "1800", "342", "2142", "P2"}, {"A5", "B5", "C5", "D5", "E5", "F5", "A6"}.Select(Function(c) x("SUR S.A.!" & c)))
        Assert.Equal("P1", x("NORTE LTDA!A5"))

        ' July has no purchases: the summary alone, with a total of 0 and no supplier rows.
        Dim vacio = Informe("BtnCompras", #7/1/2021#, #7/31/2021#, DialogResult.Yes)
        Assert.Equal({"Compra Proveedores"}, vacio.Hojas)
        Assert.Equal({"0", Nothing}, {"C2", "A5"}.Select(Function(c) vacio("Compra Proveedores!" & c)))
    End Sub

    <Fact>
    Sub ComprasSinDetalleDejaSoloElResumen()
        DosProveedores()

        Dim x = Informe("BtnCompras", #8/1/2021#, #8/31/2021#, DialogResult.No)

        ' Answering No drops only the detail sheets; the summary still lists both suppliers.
        Assert.Equal({"Compra Proveedores"}, x.Hojas)
        Assert.Equal("76001", x("Compra Proveedores!A6"))
    End Sub

    <Fact>
    Sub ComprasRestaLasNccConvierteLaMonedaYOmiteLoQueNoSeInforma()
        Servidor("INSERT INTO MAEEN (KOEN, SUEN, NOKOEN) VALUES ('76001', '', 'NORTE LTDA'), ('76002', '', 'ANDES/SUR\NORTE*ESTE?[OESTE] Y ASOCIADOS LIMITADA');" &
                 "INSERT INTO MAEPR (KOPR, NOKOPR) VALUES ('P1', 'ACEITE'), ('P2', 'ARROZ');" &
                 Documentos & "(1, '01', 'FCC', '76001', '76001', '2021-08-04', 'N', 1, 1000, 'C'), (2, '01', 'NCC', '76001', '76001', '2021-08-05', 'N', 1, 400, 'C')," &
                 "(3, '01', 'FCC', '76002', '76002', '2021-08-06', 'E', 800, 5, 'C'), (4, '01', 'FCC', '76009', '76009', '2021-08-07', 'N', 1, 9000, 'C');" &
                 Lineas & "(1, 'FCC', 'P1', '76001', '76001', 4, 1000, 190, 1190), (2, 'NCC', 'P1', '76001', '76001', 2, 400, 76, 476)," &
                 "(3, 'FCC', 'P2', '76002', '76002', 1, 4000, 760, 4760), (3, 'FCC', 'ZCOM', '76002', '76002', 1, 50, 0, 50), (3, 'FCC', 'ASEOLIB02', '76002', '76002', 1, 70, 0, 70);")

        ' The second supplier's sheet name has each of / \ * ? [ ] turned into a space and is cut
        ' to 31 characters.
        Dim x = Informe("BtnCompras", #8/1/2021#, #8/31/2021#, DialogResult.Yes)

        ' 76009 has no name and is left out; 5 at 800 is 4,000; the NCC takes 400 off 76001.
        Assert.Equal({"Compra Proveedores", "ANDES SUR NORTE ESTE  OESTE  Y ", "NORTE LTDA"}, x.Hojas)
        Assert.Equal({"4000", "600", Nothing}, {"C5", "C6", "A7"}.Select(Function(c) x("Compra Proveedores!" & c)))
        ' The NCC line nets into P1's row: 4 − 2 = 6 units, 1,000 − 400 = 600 net, 190 − 76 = 114
        ' tax and 1,190 − 476 = 714 gross.
        Assert.Equal({"P1", "6", "600", "114", "714"}, "ACDEF".Select(Function(c) x("NORTE LTDA!" & c & "5")))
        ' Document 3's ZCOM and ASEOLIB02 lines get no row.
        Assert.Equal({"P2", Nothing}, {"A5", "A6"}.Select(Function(c) x("ANDES SUR NORTE ESTE  OESTE  Y !" & c)))
    End Sub

    <Fact>
    Sub ComprasUsaElCodigoDeRespaldoYNombraCadaHojaUnaVez()
        Servidor("INSERT INTO MAEEN (KOEN, SUEN, NOKOEN) VALUES ('76001', '', 'COMERCIALIZADORA DE ALIMENTOS DEL NORTE'), ('76002', '', 'COMERCIALIZADORA DE ALIMENTOS DEL SUR'), ('76003', '', 'FERRETERIA: EL CLAVO');" &
                 "INSERT INTO MAEPR (KOPR, NOKOPR) VALUES ('P1', 'ACEITE');" &
                 Documentos & "(1, '01', 'FCC', '76001', '', '2021-08-04', 'N', 1, 3000, 'C'), (2, '01', 'FCC', '76002', '76002', '2021-08-05', 'N', 1, 2000, 'C'), (3, '01', 'FCC', '76003', '76003', '2021-08-06', 'N', 1, 1000, 'C');" &
                 Lineas & "(1, 'FCC', 'P1', '76001', '', 3, 3000, 570, 3570), (2, 'FCC', 'P9', '76002', '76002', 2, 2000, 380, 2380), (3, 'FCC', 'P1', '76003', '76003', 1, 1000, 190, 1190);")

        ' The first two names match in their first 31 characters, so the second is cut to 27 and
        ' given " (2)"; the colon in the third name becomes a space.
        Dim x = Informe("BtnCompras", #8/1/2021#, #8/31/2021#, DialogResult.Yes)

        ' 76001's document and line have no ENDOFI, and P9 has no row in MAEPR.
        Assert.Equal({"Compra Proveedores", "COMERCIALIZADORA DE ALIMENTOS D", "COMERCIALIZADORA DE ALIMENT (2)", "FERRETERIA  EL CLAVO"}, x.Hojas)
        Assert.Equal({"76001", "3000"}, {"A5", "C5"}.Select(Function(c) x("Compra Proveedores!" & c)))
        Assert.Equal({"P1", "3000"}, {"A5", "D5"}.Select(Function(c) x("COMERCIALIZADORA DE ALIMENTOS D!" & c)))
        ' P9's name cell is written empty rather than left out.
        Assert.Equal({"P9", ""}, {"A5", "B5"}.Select(Function(c) x("COMERCIALIZADORA DE ALIMENT (2)!" & c)))
    End Sub
End Class
