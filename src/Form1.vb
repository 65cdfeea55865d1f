' Builds two Excel reports from SQL Server tables over the date range picked in DTDesde and
' DTHasta, and fills a month and a year combo on load. BtnGenerar runs a margin query for all
' branches and writes the top fifth of products to a "General" sheet, then repeats it per TABSU
' branch on one sheet each. BtnCompras asks first whether product detail is wanted, writes
' supplier purchase totals to one sheet, and, on Yes, adds one sheet per supplier filled from a
' second product-level query filtered in memory by supplier code. Every query goes through helper
' table classes that share the sConexion connection string and expose a Datos table and a
' MoveFirst/MoveNext/EOF cursor. Each report starts its own Excel instance and only makes it
' visible at the end, leaving the workbook unsaved.
Imports System.Data
Imports System.Data.SqlClient
Public Class Form1

    ''' <summary>
    ''' Fills CmbMonth with twelve month names in calendar order, so item index i always stands for
    ''' month number i + 1; SeleccionaUltimoMes relies on this when it subtracts 1 from a month
    ''' number.
    ''' </summary>
    Private Sub LlenaComboMeses()

        Dim meses(11) As String
        meses(0) = "Enero"
        meses(1) = "Febrero"
        meses(2) = "Marzo"
        meses(3) = "Abril"
        meses(4) = "Mayo"
        meses(5) = "Junio"
        meses(6) = "Julio"
        meses(7) = "Agosto"
        meses(8) = "Septiembre"
        meses(9) = "Octubre"
        meses(10) = "Noviembre"
        meses(11) = "Diciembre"
        ' Clearing first keeps the list at exactly twelve items if this runs again, so the
        ' index-to-month mapping holds.
        CmbMonth.Items.Clear()
        For i = 0 To 11
            CmbMonth.Items.Add(meses(i))
        Next
        ' Starts on the first month so CmbMonth always has a selection once filled.
        CmbMonth.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Sets the default start date, then fills the combos in a fixed order.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Moves DTDesde to day 1 of the month and year that DTHasta shows, so the default range
        ' runs from the start of that month to DTHasta's date; for example, the 17th of a month
        ' gives a start on the 1st of that same month.
        DTDesde.Value = New DateTime(DTHasta.Value.Year, DTHasta.Value.Month, 1)
        ' Months must be loaded before years: filling CmbYear sets its SelectedIndex, which fires
        ' CmbYear_SelectedIndexChanged and then SeleccionaUltimoMes, and that sets
        ' CmbMonth.SelectedIndex, which needs the twelve items to exist already.
        LlenaComboMeses()
        LlenaComboAnos()
    End Sub

    ''' <summary>
    ''' Lists every distinct year that occurs in MAEEDO.FEEMDO and selects the last item added,
    ''' which in turn triggers the month selection through CmbYear_SelectedIndexChanged.
    ''' </summary>
    Private Sub LlenaComboAnos()

        Dim mtMAEEDO = New clsTablaEMAEEDO
        mtMAEEDO.ConnectionString = sConexion

        With mtMAEEDO
            CmbYear.Items.Clear()
            ' EjecutaQry loads the result into .Datos; the single unnamed column is read by
            ' position below.
            .EjecutaQry("SELECT DISTINCT YEAR(FEEMDO) FROM MAEEDO")
            Dim dr As DataRow

            ' Rows whose year is null (documents without FEEMDO) are skipped, so only real years
            ' appear as items.
            For Each dr In .Datos.Rows
                If Not IsDBNull(dr.Item(0)) Then
                    CmbYear.Items.Add(dr.Item(0))
                End If
            Next
            ' Count - 1 is the last item; when no year was found this is -1, which leaves the
            ' combo with no selection.
            CmbYear.SelectedIndex = (CmbYear.Items.Count - 1)
        End With


    End Sub

    ''' <summary>
    ''' Each time the year changes, the month combo jumps to the latest month that has documents in
    ''' that year.
    ''' </summary>
    Private Sub CmbYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmbYear.SelectedIndexChanged
        SeleccionaUltimoMes()
    End Sub

    ''' <summary>
    ''' Finds the highest month number present in MAEEDO for the year shown in CmbYear and selects
    ''' the matching CmbMonth item.
    ''' </summary>
    Private Sub SeleccionaUltimoMes()


        Dim mtMAEEDO = New clsTablaEMAEEDO
        mtMAEEDO.ConnectionString = sConexion


        With mtMAEEDO

            ' Val followed by CInt turns the combo text into an integer, so only a number is
            ' concatenated into the WHERE clause; text that does not start with digits gives 0.
            ' Sorting months descending puts the highest month first.
            .EjecutaQry("SELECT DISTINCT MONTH(FEEMDO) AS MES FROM MAEEDO WHERE YEAR(FEEMDO)=" + CInt(Val(CmbYear.Text)).ToString() + " ORDER BY MES DESC")

            ' Walks past leading rows whose MES is null, so i ends on the first row that holds a
            ' real month number.
            Dim i = 0
            Do While IsDBNull(.Datos.Rows(i)("MES"))
                i += 1
            Loop

            ' Month numbers run 1 to 12 and the combo indexes run 0 to 11; month 9 becomes index
            ' 8, which is "Septiembre".
            Dim iMes As Integer = .Datos.Rows(i)("MES") - 1
            CmbMonth.SelectedIndex = iMes
        End With

    End Sub

    ''' <summary>
    ''' Builds the margin workbook: a "General" sheet over all sales in the range, then one sheet
    ''' per branch from TABSU, each listing products ordered by margin, with totals in row 1 and
    ''' headers in row 3.
    ''' </summary>
    Private Sub BtnGenerar_Click(sender As System.Object, e As System.EventArgs) Handles BtnGenerar.Click

        ' The wait cursor stays on until the workbook is shown at the end of this handler.
        Me.Cursor = Cursors.WaitCursor

        Dim oApp As Microsoft.Office.Interop.Excel.Application
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook
        ' Data rows start at 4 because row 1 holds the totals, row 2 stays empty and row 3 holds
        ' the headers.
        Dim iFila As Integer = 4

        oApp = New Microsoft.Office.Interop.Excel.Application
        oSheet = New Microsoft.Office.Interop.Excel.Worksheet
        ' mtQUERYMARGEN serves the General sheet, mtMARGENSUCURSAL is reloaded once per branch,
        ' and mtTABSU supplies the branch list that drives the sheet loop.
        Dim mtQUERYMARGEN = New clsTablaQUERYMARGENESGENERAL
        mtQUERYMARGEN.ConnectionString = sConexion

        Dim mtMARGENSUCURSAL = New clsTablaQUERYMARGENESSUCURSAL
        mtMARGENSUCURSAL.ConnectionString = sConexion

        Dim mtTABSU = New clsTablaTABSU
        mtTABSU.ConnectionString = sConexion

        Dim dFechaDesde As Date
        Dim dFechaHasta As Date

        ' Both dates are read once, so the General sheet and every branch sheet use the same
        ' range.
        dFechaDesde = Me.DTDesde.Value
        dFechaHasta = Me.DTHasta.Value

        Dim iMaxFila As Integer, iCantidadPareto As Integer
        Dim iMaxFilaSucursal As Integer, TotalMargen As Double, TotalVentas As Double, i As Integer, j As Integer

        ' The dates go into the SQL as ODBC date literals {d 'yyyy-MM-dd'}, with month and day
        ' padded to two digits, and FEEMLI BETWEEN includes both ends. The outer query yields one
        ' row per product code (KOPRCT) that has lines of TIDO BLV, FCV or NCV in the range,
        ' BOSULIDO other than 'VC' and a MAEPR product of TIPR 'FPN'. Each figure is a correlated
        ' subquery over MAEDDO for that product, date range and TIDO set, with NCV lines negated.
        ' MARGEN is VANELI - PPPRPMIFRS*CAPRCO1: 1000 - 60*10 = 400 for a line, and -400 for the
        ' same line on an NCV. Ordering by MARGEN descending, then KOPRCT, puts the highest
        ' margins first in a repeatable order.
        Dim sSQL As String = "DECLARE @FINI AS DATE={d '" & dFechaDesde.Year.ToString() & "-" & Format(dFechaDesde.Month, "00") & "-" _
            & Format(dFechaDesde.Day, "00") & "'}" _
            & "DECLARE @FFIN AS DATE={d '" & dFechaHasta.Year.ToString() & "-" & Format(dFechaHasta.Month, "00") & "-" _
            & Format(dFechaHasta.Day, "00") & "'}" _
            & "SELECT * FROM (SELECT DISTINCT M.KOPRCT, " _
            & "(SELECT TOP 1 NOKOPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT) AS NOKOPR, " _
            & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN CAPRCO1*-1 ELSE CAPRCO1 END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND " _
            & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND " _
            & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS CANTIDAD," _
            & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN VANELI*-1 ELSE VANELI END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND " _
            & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND " _
            & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MONTO," _
            & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN (PPPRPMIFRS*CAPRCO1)*-1 ELSE (PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND " _
            & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND " _
            & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS COSTO," _
            & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN (VANELI-(PPPRPMIFRS*CAPRCO1))*-1 ELSE VANELI-(PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND " _
            & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND " _
            & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MARGEN," _
            & "	0 AS PORCEN," _
            & "	MAEPR.FMPR, MAEPR.PFPR, MAEPR.HFPR," _
            & "	MARCA = COALESCE((SELECT TABMR.NOKOMR FROM TABMR WHERE TABMR.KOMR=(SELECT MRPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT)),' ')" _
            & "FROM MAEDDO AS M, MAEPR WHERE " _
            & "	(M.TIDO IN('BLV','FCV','NCV')) AND " _
            & "M.BOSULIDO!='VC' AND" _
            & "	(M.FEEMLI BETWEEN @FINI AND @FFIN) AND " _
            & "(M.KOPRCT=MAEPR.KOPR) AND (MAEPR.TIPR='FPN')) AS RESULTADO " _
            & "ORDER BY RESULTADO.MARGEN DESC,RESULTADO.KOPRCT"


        ' The new workbook's first sheet becomes "General"; every branch sheet is later added
        ' after it, so it stays at index 1.
        oBook = oApp.Workbooks.Add
        oSheet = oBook.Worksheets(1)
        oSheet.Name = "General"
        ' The value returned by EjecutaQry is used as the row count for the totals, the 20% cut
        ' and the loop bound.
        iMaxFila = mtQUERYMARGEN.EjecutaQry(sSQL)
        ' Puts the cursor on the first row, so the field properties read in the loop refer to the
        ' product with the highest margin.
        mtQUERYMARGEN.MoveFirst()
        ' On an empty result Compute returns DBNull, so both totals are 0 when there are no sales.
        TotalMargen = If(iMaxFila = 0, 0, mtQUERYMARGEN.Datos.Compute("SUM(MARGEN)", ""))
        TotalVentas = If(iMaxFila = 0, 0, mtQUERYMARGEN.Datos.Compute("SUM(MONTO)", ""))

        ' Int truncates, so the cut is 20% rounded down: 4 products give 0 and 5 give 1.
        iCantidadPareto = Int(iMaxFila * 0.2)


        ' The same layout is repeated on each branch sheet below: headers in A3:K3, data from row
        ' 4, totals in row 1.
        With oSheet

            .Range("A3").Value = "CODIGO"
            .Range("B3").Value = "DESCRIPCION"
            .Range("C3").Value = "CANTIDAD"
            .Range("D3").Value = "MONTO"
            .Range("E3").Value = "COSTO"
            .Range("F3").Value = "MARGEN"
            .Range("G3").Value = "PORC. %"
            .Range("H3").Value = "SUPERFAMILIA"
            .Range("I3").Value = "FAMILIA"
            .Range("J3").Value = "SUBFAMILIA"
            .Range("K3").Value = "MARC/PROV"

            .Range("A3:K3").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
            .Range("A3:K3").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom
            .Range("A3:K3").Font.Bold = True

            ' The loop runs from 0 to iCantidadPareto inclusive, so it writes one row more than
            ' the 20% count, but never past the last product. With 47 products, Int(47 * 0.2) = 9,
            ' and rows 4 to 13 receive 10 products; iFila ends at 14.
            For i = 0 To Math.Min(iCantidadPareto, iMaxFila - 1)

                .Range("A" & iFila.ToString).Value = mtQUERYMARGEN.KOPRCT.Trim()
                .Range("B" & iFila.ToString).Value = mtQUERYMARGEN.NOKOPR.Trim()
                .Range("C" & iFila.ToString).Value = mtQUERYMARGEN.CANTIDAD
                .Range("D" & iFila.ToString).Value = mtQUERYMARGEN.MONTO
                .Range("E" & iFila.ToString).Value = mtQUERYMARGEN.COSTO
                .Range("F" & iFila.ToString).Value = mtQUERYMARGEN.MARGEN
                ' Each product's share of the total margin of all products in the range, not only
                ' of the rows written; a margin of 400 out of 2000 gives 0.2, shown as 20.00% by
                ' the format set below.
                .Range("G" & iFila.ToString).Value = mtQUERYMARGEN.MARGEN / TotalMargen
                .Range("H" & iFila.ToString).Value = mtQUERYMARGEN.FMPR
                .Range("I" & iFila.ToString).Value = mtQUERYMARGEN.PFPR
                .Range("J" & iFila.ToString).Value = mtQUERYMARGEN.HFPR
                .Range("K" & iFila.ToString).Value = mtQUERYMARGEN.MARCA.Trim()

                iFila += 1
                mtQUERYMARGEN.MoveNext()

            Next

            ' iFila is now one past the last written row, so these ranges cover rows 2 through one
            ' row below the data.
            .Range("C2:F" & iFila.ToString).Style = "Comma"
            .Range("G2:G" & iFila.ToString).NumberFormat = "0.00%"


            ' B1 shows the sales total of every product in the range, while D1 below only adds up
            ' the rows written to the sheet.
            .Range("B1").Value = "TOTAL VENTA:  " & Format(TotalVentas, "#,##0")
            .Range("B1").Font.Bold = True
            .Range("B1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
            .Range("B1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

            ' In R1C1 notation, relative to D1, R[3] is row 4 and R[iFila] is row 1 + iFila. With
            ' iFila = 14 the formula sums D4:D15, which covers data rows 4 to 13 plus the blank
            ' rows after them.
            .Range("D1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
            .Range("D1").Font.Bold = True
            .Range("D1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
            .Range("D1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

            .Range("F1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
            ' G1 adds the percentages of the listed rows, giving the share of total margin that
            ' the listed products account for.
            .Range("G1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"

            .Range("F1:G1").Font.Bold = True
            .Range("F1:G1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
            .Range("F1:G1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom


            'AUTOAJUSTADOR DE CELDAS
            .Columns("A:A").EntireColumn.AutoFit()
            .Columns("B:B").EntireColumn.AutoFit()
            .Columns("D:D").EntireColumn.AutoFit()
            .Columns("F:F").EntireColumn.AutoFit()
            .Columns("H:H").EntireColumn.AutoFit()
            .Columns("K:K").EntireColumn.AutoFit()
            ' Leaves A1 as this sheet's selection.
            .Range("A1").Select()

        End With


        'PARA LAS SUCURSALES
        mtTABSU.EjecutaQry("SELECT * FROM TABSU WHERE KOSU NOT LIKE 'VC'")

        ' One sheet per branch row; TABSU rows with KOSU 'VC' are excluded by the query, matching
        ' the BOSULIDO <> 'VC' filter on the sales lines.
        mtTABSU.MoveFirst()
        While mtTABSU.EOF = False


            ' Each branch sheet restarts at row 4 under its own header row.
            iFila = 4

            ' Adding after the current oSheet places the branch sheets in TABSU order, directly
            ' after "General".
            oSheet = oBook.Worksheets.Add(System.Reflection.Missing.Value, oSheet, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            oSheet.Name = PrimeraMayuscula(mtTABSU.NOKOSU.Trim())


            ' Same query as the General sheet, with one more condition: @BOD holds the branch
            ' code, with single quotes doubled, and both the outer rows and every subquery are
            ' restricted to MAEDDO.SULIDO = @BOD. CHAR(2) keeps at most two characters of the
            ' code. Here ordering is by MARGEN descending only.
            sSQL = "DECLARE @FINI AS DATE={d '" & dFechaDesde.Year.ToString() & "-" & Format(dFechaDesde.Month, "00") & "-" _
                & Format(dFechaDesde.Day, "00") & "'}" _
                & "DECLARE @FFIN AS DATE={d '" & dFechaHasta.Year.ToString() & "-" & Format(dFechaHasta.Month, "00") & "-" _
                & Format(dFechaHasta.Day, "00") & "'}" _
                & "DECLARE @BOD AS CHAR(2)='" & mtTABSU.KOSU.Trim().Replace("'", "''") & "'" _
                & "SELECT * FROM ( SELECT DISTINCT M.KOPRCT, " _
                & "(SELECT TOP 1 NOKOPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT) AS NOKOPR, M.SULIDO, " _
                & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN CAPRCO1*-1 ELSE CAPRCO1 END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND " _
                & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.SULIDO =@BOD) AND " _
                & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS CANTIDAD," _
                & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN VANELI*-1 ELSE VANELI END) FROM MAEDDO WHERE MAEDDO.KOPRCT=M.KOPRCT AND " _
                & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.SULIDO =@BOD) AND " _
                & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MONTO," _
                & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN (PPPRPMIFRS*CAPRCO1)*-1 ELSE (PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND " _
                & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.SULIDO = @BOD) AND " _
                & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS COSTO," _
                & "	(SELECT SUM(CASE WHEN TIDO='NCV' THEN (VANELI-(PPPRPMIFRS*CAPRCO1))*-1 ELSE VANELI-(PPPRPMIFRS*CAPRCO1) END ) FROM MAEDDO WHERE (MAEDDO.KOPRCT=M.KOPRCT) AND " _
                & "(MAEDDO.FEEMLI BETWEEN @FINI AND @FFIN) AND (MAEDDO.SULIDO = @BOD) AND " _
                & "(MAEDDO.TIDO IN('BLV','FCV','NCV'))) AS MARGEN," _
                & "	0 AS PORCEN," _
                & "	MAEPR.FMPR, MAEPR.PFPR, MAEPR.HFPR," _
                & "	MARCA = COALESCE((SELECT TABMR.NOKOMR FROM TABMR WHERE TABMR.KOMR=(SELECT MRPR FROM MAEPR WHERE MAEPR.KOPR=M.KOPRCT)),' ')" _
                & "FROM MAEDDO AS M, MAEPR WHERE " _
                & "	(M.TIDO IN('BLV','FCV','NCV')) AND M.BOSULIDO!='VC' AND " _
                & "	(M.FEEMLI BETWEEN @FINI AND @FFIN) AND (M.KOPRCT=MAEPR.KOPR) AND " _
                & "	(M.SULIDO=@BOD) AND (MAEPR.TIPR='FPN')) AS RESULTADO " _
                & "ORDER BY MARGEN DESC"


            ' Reloads mtMARGENSUCURSAL with this branch's rows, replacing the previous branch's
            ' data.
            iMaxFilaSucursal = mtMARGENSUCURSAL.EjecutaQry(sSQL)
            ' The totals are recomputed per branch, so column G is each product's share of that
            ' branch's margin, not of the company total.
            TotalMargen = If(iMaxFilaSucursal = 0, 0, mtMARGENSUCURSAL.Datos.Compute("SUM(MARGEN)", ""))
            TotalVentas = If(iMaxFilaSucursal = 0, 0, mtMARGENSUCURSAL.Datos.Compute("SUM(MONTO)", ""))
            ' The same 20% rule as the General sheet applies, and the loop again writes
            ' iCantidadPareto + 1 rows, none for a branch without sales.
            iCantidadPareto = Int(iMaxFilaSucursal * 0.2)


            ' Same layout and formulas as the General sheet, built from the branch query instead.
            With oSheet

                .Range("A3").Value = "CODIGO"
                .Range("B3").Value = "DESCRIPCION"
                .Range("C3").Value = "CANTIDAD"
                .Range("D3").Value = "MONTO"
                .Range("E3").Value = "COSTO"
                .Range("F3").Value = "MARGEN"
                .Range("G3").Value = "PORC. %"
                .Range("H3").Value = "SUPERFAMILIA"
                .Range("I3").Value = "FAMILIA"
                .Range("J3").Value = "SUBFAMILIA"
                .Range("K3").Value = "MARC/PROV"

                .Range("A3:K3").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
                .Range("A3:K3").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom
                .Range("A3:K3").Font.Bold = True
                ' The cursor must be rewound after each reload, before the first field is read.
                mtMARGENSUCURSAL.MoveFirst()
                ' Math.Min caps the loop at the last row, so a branch with fewer products never
                ' reads past its data; with 0 rows the upper bound is -1 and nothing is written.
                For j = 0 To Math.Min(iCantidadPareto, iMaxFilaSucursal - 1)
                    .Range("A" & iFila.ToString).Value = mtMARGENSUCURSAL.KOPRCT.Trim()
                    .Range("B" & iFila.ToString).Value = mtMARGENSUCURSAL.NOKOPR.Trim()
                    .Range("C" & iFila.ToString).Value = mtMARGENSUCURSAL.CANTIDAD
                    .Range("D" & iFila.ToString).Value = mtMARGENSUCURSAL.MONTO
                    .Range("E" & iFila.ToString).Value = mtMARGENSUCURSAL.COSTO
                    .Range("F" & iFila.ToString).Value = mtMARGENSUCURSAL.MARGEN
                    ' Share of this branch's total margin; for example, 150 out of a branch total
                    ' of 600 gives 25.00%.
                    .Range("G" & iFila.ToString).Value = mtMARGENSUCURSAL.MARGEN / TotalMargen
                    .Range("H" & iFila.ToString).Value = mtMARGENSUCURSAL.FMPR
                    .Range("I" & iFila.ToString).Value = mtMARGENSUCURSAL.PFPR
                    .Range("J" & iFila.ToString).Value = mtMARGENSUCURSAL.HFPR
                    .Range("K" & iFila.ToString).Value = mtMARGENSUCURSAL.MARCA
                    mtMARGENSUCURSAL.MoveNext()
                    iFila += 1
                Next

                ' As on the General sheet, iFila is one past the last data row here.
                .Range("C2:F" & iFila.ToString).Style = "Comma"
                .Range("G2:G" & iFila.ToString).NumberFormat = "0.00%"


                .Range("B1").Value = "TOTAL VENTA:  " & Format(TotalVentas, "#,##0")
                .Range("B1").Font.Bold = True
                .Range("B1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("B1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

                ' Same relative R1C1 sums as on the General sheet: rows 4 to 1 + iFila of the same
                ' column.
                .Range("D1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
                .Range("D1").Font.Bold = True
                .Range("D1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("D1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

                .Range("F1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
                .Range("G1").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"

                .Range("F1:G1").Font.Bold = True
                .Range("F1:G1").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("F1:G1").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom


                'AUTOAJUSTADOR DE CELDAS
                .Columns("A:A").EntireColumn.AutoFit()
                .Columns("B:B").EntireColumn.AutoFit()
                .Columns("D:D").EntireColumn.AutoFit()
                .Columns("F:F").EntireColumn.AutoFit()
                .Columns("H:H").EntireColumn.AutoFit()
                .Columns("K:K").EntireColumn.AutoFit()
                .Range("A1").Select()

            End With

            ' Advances to the next branch; the loop ends when mtTABSU reports EOF.
            mtTABSU.MoveNext()
        End While

        ' Index 1 is still the General sheet, since every branch sheet was inserted after it.
        oSheet = oBook.Worksheets(1)
        oSheet.Select()

        ' Excel is shown only after all sheets are filled; the workbook is left open and unsaved
        ' for the user.
        oApp.Visible = True
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Wraps InformeCompras in a wait cursor, which the user sees during both queries and the sheet
    ''' building.
    ''' </summary>
    Private Sub BtnCompras_Click(sender As System.Object, e As System.EventArgs) Handles BtnCompras.Click
        Me.Cursor = Cursors.WaitCursor
        Call InformeCompras()
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Builds the purchases workbook. A supplier query totals purchase documents per supplier code
    ''' (ENDOFI) into a "Compra Proveedores" sheet. A product query gathers the lines of the same
    ''' documents, and on Yes each supplier gets its own sheet of products, taken from that result
    ''' by ENDOFI.
    ''' </summary>
    Private Sub InformeCompras()

        Dim mtCOMPRAS = New clsTablaQUERYCOMPRASPROVEEDOR
        mtCOMPRAS.ConnectionString = sConexion

        Dim mtDETALLE = New clsTablaQUERYCOMPRASPRODUCTO
        mtDETALLE.ConnectionString = sConexion

        Dim msgres As DialogResult

        Dim oApp As Microsoft.Office.Interop.Excel.Application
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oBook As Microsoft.Office.Interop.Excel.Workbook
        Dim iFila As Integer

        ' The question is asked before any query runs; the answer only decides later whether
        ' per-supplier sheets are built, while the product query always runs.
        msgres = MsgBox("Desea ver el detalle de productos?", MsgBoxStyle.YesNo)

        'RESULTADO: te entrega los total por proveedor
        With mtCOMPRAS

            ' Collects the documents in the range into @TABLA: TIDO in the listed purchase types,
            ' EMPRESA '01', ESDO other than 'N', with the extra GRC rules on CAPRCO/CAPRAD/CAPREX
            ' and on the first character of NOKOCARAC. ENDOFI falls back to ENDO when empty. VALOR
            ' is VANEDO, multiplied by TAMODO when TIMODO is 'E', and negated for TIDO NCV, NCX,
            ' NEV or NCC. For example, VANEDO 100 with TAMODO 900 gives 90000, or -90000 for an
            ' NCC. A cursor over the distinct (ENDOFI, PROVEEDOR) pairs sums VALOR into NETO, with
            ' IVA = NETO*0.19 and BRUTO = NETO*1.19 (1000 gives 190 and 1190). Rows without a name
            ' are dropped, and the result is sorted by NETO descending.
            .EjecutaQry("DECLARE @FINI AS DATE={d '" & Me.DTDesde.Value.Year.ToString & "-" & Format(Me.DTDesde.Value.Month, "00") & "-" & Format(Me.DTDesde.Value.Day, "00") & "'} " _
                        & "DECLARE @FFIN AS DATE={d '" & Me.DTHasta.Value.Year.ToString & "-" & Format(Me.DTHasta.Value.Month, "00") & "-" & Format(Me.DTHasta.Value.Day, "00") & "'} " _
                        & "DECLARE @TABLA AS TABLE (IDMAEEDO INT,TIDO NVARCHAR(3),NUDO NVARCHAR(10),ENDO NVARCHAR(13),ENDOFI NVARCHAR(13),PROVEEDOR NVARCHAR(50),VANEDO FLOAT,VAIVDO FLOAT,VABRDO FLOAT,VALOR FLOAT) " _
                        & "DECLARE @CODIGO NVARCHAR(13),@NOMBRE NVARCHAR(50) " _
                        & "DECLARE @TPRODUCTOS AS TABLE (TIDO NVARCHAR(3),NUDO NVARCHAR(10),KOPR NVARCHAR(15),ENDO NVARCHAR(13), ENDOFI NVARCHAR(13),NOMBRE NVARCHAR(50),CAPR01 FLOAT,VANELI FLOAT,VAIVLI FLOAT, VABRLI FLOAT) " _
                        & "DECLARE @RESULTADO AS TABLE (ENTIDAD NVARCHAR(13),NOMBRE NVARCHAR(50),NETO FLOAT,IVA FLOAT,BRUTO FLOAT) " _
                        & "DECLARE @TIDO NVARCHAR(3),@NUDO NVARCHAR(10),@ENTIDAD NVARCHAR(13),@IDMAEEDO INT " _
                        & "INSERT INTO @TABLA " _
                        & "SELECT EDO.IDMAEEDO, EDO.TIDO, EDO.NUDO, EDO.ENDO,(CASE WHEN EDO.ENDOFI='' THEN EDO.ENDO ELSE EDO.ENDOFI END) AS ENDOFI,(SELECT TOP 1 NOKOEN FROM MAEEN WHERE KOEN=(CASE WHEN EDO.ENDOFI='' THEN EDO.ENDO ELSE EDO.ENDOFI END)) AS PROVEEDOR, EDO.VANEDO, " _
                        & "EDO.VAIVDO, EDO.VABRDO," _
                        & "(CASE  WHEN EDO.TIMODO='E' THEN EDO.VANEDO*EDO.TAMODO* ( CASE WHEN EDO.TIDO IN ('NCV','NCX','NEV') OR EDO.TIDO='NCC' THEN -1 ELSE 1 END )  " _
                        & "ELSE EDO.VANEDO* ( CASE WHEN EDO.TIDO IN ('NCV','NCX','NEV') OR EDO.TIDO='NCC' THEN -1 ELSE 1 END )  END) AS VALOR " _
                        & "FROM MAEEDO EDO WITH ( NOLOCK )  " _
                        & "LEFT JOIN MEVENTO EDOIND WITH (NOLOCK) ON EDO.IDMAEEDO = EDOIND.IDRVE    AND EDOIND.ARCHIRVE='MAEEDO' AND EDOIND.KOTABLA = 'ESPECIAL'    AND EDOIND.KOCARAC = 'INDTRASLAD'  " _
                        & "LEFT JOIN MAEEN WITH ( NOLOCK ) ON MAEEN.KOEN=EDO.ENDO AND MAEEN.SUEN=EDO.SUENDO  " _
                        & "LEFT JOIN TABZO WITH ( NOLOCK ) ON TABZO.KOZO=MAEEN.ZOEN  " _
                        & "LEFT JOIN TABRU WITH ( NOLOCK ) ON TABRU.KORU=MAEEN.RUEN  " _
                        & "LEFT JOIN TABSU WITH ( NOLOCK ) ON TABSU.KOSU=EDO.SUDO  " _
                        & "LEFT JOIN TABFU WITH ( NOLOCK ) ON TABFU.KOFU=EDO.KOFUDO " _
                        & "WHERE " _
                        & "(( EDO.TIDO IN ('BLC','FCC','FCL','FCT','FCZ','FDC','GRC','NCB','NCC','SRF') AND NOT ( EDO.TIDO IN ('GDV','GRC') AND EDO.CAPRAD+EDO.CAPREX <> 0 ) AND NOT ( EDO.TIDO IN ('GDV','GRC') AND SUBSTRING(COALESCE(NOKOCARAC,''),1,1) in ('6','8') )  AND EDO.FEEMDO BETWEEN @FINI AND @FFIN AND EDO.EMPRESA='01'  AND EDO.ESDO<>'N' )  " _
                        & "OR " _
                        & "( EDO.TIDO='GRC' AND EDO.FEEMDO BETWEEN @FINI AND @FFIN AND EDO.CAPRCO-EDO.CAPRAD-EDO.CAPREX<>0  AND EDO.EMPRESA='01'  AND EDO.ESDO<>'N'  AND SUBSTRING(COALESCE(NOKOCARAC,''),1,1) not in ('6','8') ) ) " _
                        & "DECLARE MICURSOR CURSOR FOR " _
                        & "SELECT DISTINCT ENDOFI,PROVEEDOR FROM @TABLA " _
                        & "OPEN MICURSOR " _
                        & "FETCH MICURSOR INTO @CODIGO,@NOMBRE " _
                        & "WHILE @@FETCH_STATUS=0 " _
                        & "BEGIN " _
                               & "INSERT INTO @RESULTADO " _
                               & "SELECT @CODIGO,@NOMBRE,(SELECT SUM(VALOR) FROM @TABLA WHERE ENDOFI=@CODIGO) AS NETO,(SELECT SUM(VALOR)*.19 FROM @TABLA WHERE ENDOFI=@CODIGO) AS IVA,(SELECT SUM(VALOR)*1.19 FROM @TABLA WHERE ENDOFI=@CODIGO) AS BRUTO " _
                               & "FETCH MICURSOR INTO @CODIGO,@NOMBRE " _
                        & "END " _
                        & "CLOSE MICURSOR " _
                        & "DEALLOCATE MICURSOR " _
                        & "DELETE FROM @TABLA " _
                        & "DELETE FROM @RESULTADO WHERE COALESCE(NOMBRE,'NULO')='NULO' " _
                        & "SELECT * FROM @RESULTADO ORDER BY NETO DESC")

            ' Rewinds to the supplier with the highest NETO before the sheet loop.
            .MoveFirst()


            ' Supplier rows start at 5: row 1 holds the title, row 2 the totals and row 4 the
            ' headers.
            iFila = 5

            Dim TotalCompras As Double

            '   PLANILLA PROVEEDORES
            oApp = New Microsoft.Office.Interop.Excel.Application
            oSheet = New Microsoft.Office.Interop.Excel.Worksheet
            ' TotalCompras sums NETO over the rows that remain, so the PORC. % column adds up to
            ' 100%. With no rows it is 0.
            TotalCompras = If(.Datos.Rows.Count = 0, 0, .Datos.Compute("SUM(NETO)", ""))

            ' The summary sheet is the workbook's first sheet; supplier sheets are added after it
            ' later.
            oBook = oApp.Workbooks.Add
            oSheet = oBook.Worksheets(1)
            oSheet.Name = "Compra Proveedores"


            With oSheet
                ' ToShortDateString follows the machine's regional date format.
                .Range("A1").Value = "COMPRAS ENTRE EL " & Me.DTDesde.Value.ToShortDateString() & " Y EL " & Me.DTHasta.Value.ToShortDateString()
                .Range("A1").Font.Bold = True

                .Range("A4").Value = "PROVEEDOR"
                .Range("B4").Value = "NOMBRE"
                .Range("C4").Value = "NETO"
                .Range("D4").Value = "IVA"
                .Range("E4").Value = "BRUTO"
                .Range("F4").Value = "PORC. %"

                .Range("A4:F4").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
                .Range("A4:F4").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom
                .Range("A4:F4").Font.Bold = True

                ' Writes one row per supplier until the cursor reaches EOF, keeping the
                ' NETO-descending order.
                Do While mtCOMPRAS.EOF = False

                    .Range("A" & iFila.ToString).Value = mtCOMPRAS.ENTIDAD.Trim()
                    .Range("B" & iFila.ToString).Value = mtCOMPRAS.NOMBRE.Trim()
                    .Range("C" & iFila.ToString).Value = mtCOMPRAS.NETO
                    .Range("D" & iFila.ToString).Value = mtCOMPRAS.IVA
                    .Range("E" & iFila.ToString).Value = mtCOMPRAS.BRUTO
                    ' Each supplier's share of total purchases; NETO 250 out of 1000 gives 0.25,
                    ' shown as 25.00%.
                    .Range("F" & iFila.ToString).Value = mtCOMPRAS.NETO / TotalCompras

                    iFila += 1
                    mtCOMPRAS.MoveNext()
                Loop

                ' iFila is one past the last supplier row, so the ranges reach one row below the
                ' data.
                .Range("C2:E" & iFila.ToString).Style = "Comma"
                .Range("F2:F" & iFila.ToString).NumberFormat = "0.00%"


                ' C2 receives the computed total as a value, while D2 and E2 get sheet formulas.
                .Range("B2").Value = "TOTAL COMPRA:  "
                .Range("C2").Value = TotalCompras
                .Range("C2:E2").Style = "Comma"
                .Range("B2").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("B2").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

                ' In R1C1 notation, relative to row 2, R[3] is row 5 and R[iFila] is row 2 +
                ' iFila. With iFila = 8, after rows 5 to 7, the formula sums rows 5 to 10 of the
                ' same column.
                .Range("D2").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
                .Range("B2:F2").Font.Bold = True
                .Range("D2").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("D2").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom

                .Range("D2").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"
                ' E2 sums the BRUTO column the same way D2 sums IVA.
                .Range("E2").FormulaR1C1 = "=SUM(R[3]C:R[" & iFila.ToString & "]C)"

                .Range("F2:G2").Font.Bold = True
                .Range("F2:G2").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                .Range("F2:G2").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom
                'AUTOAJUSTADOR DE CELDAS

                .Columns("B:B").EntireColumn.AutoFit()
                .Columns("D:D").EntireColumn.AutoFit()
                .Columns("F:F").EntireColumn.AutoFit()
            End With
        End With


        ' The product query repeats the document filter of the supplier query, then expands each
        ' document into its MAEDDO lines.
        With mtDETALLE

            ' A cursor over @TABLA copies every MAEDDO line of each document into @TPRODUCTOS,
            ' tagged with the document's ENDOFI. Line amounts VANELI, VAIVLI and VABRLI are
            ' negated when the line's TIDO is 'NCC', while the CAPRCO1 quantity keeps its sign.
            ' The listed KOPR codes and any code starting with 'ASEOLIB' are removed. The final
            ' SELECT returns one row per product, name and supplier, with summed quantity and
            ' amounts; lines of 300 and 200 give NETO 500, and an NCC line of 200 against a 300
            ' line gives 100.
            .EjecutaQry("DECLARE @TABLA AS TABLE (IDMAEEDO INT,TIDO NVARCHAR(3),NUDO NVARCHAR(10),ENDO NVARCHAR(13),ENDOFI NVARCHAR(13),PROVEEDOR NVARCHAR(50),VANEDO FLOAT,VAIVDO FLOAT,VABRDO FLOAT,VALOR FLOAT) " _
                        & "DECLARE @CODIGO NVARCHAR(13),@NOMBRE NVARCHAR(50) " _
                        & "DECLARE @TPRODUCTOS AS TABLE (TIDO NVARCHAR(3),NUDO NVARCHAR(10),KOPR NVARCHAR(15),ENDO NVARCHAR(13), ENDOFI NVARCHAR(13),NOMBRE NVARCHAR(50),CAPR01 FLOAT,VANELI FLOAT,VAIVLI FLOAT, VABRLI FLOAT) " _
                        & "DECLARE @RESULTADO AS TABLE (ENTIDAD NVARCHAR(13),PROVEEDOR NVARCHAR(50),NETO FLOAT,IVA FLOAT,BRUTO FLOAT) " _
                        & "DECLARE @TIDO NVARCHAR(3),@NUDO NVARCHAR(10),@ENTIDAD NVARCHAR(13),@IDMAEEDO INT " _
                        & "DECLARE @FINI AS DATE={d '" & Me.DTDesde.Value.Year.ToString & "-" & Format(Me.DTDesde.Value.Month, "00") & "-" & Format(Me.DTDesde.Value.Day, "00") & "'} " _
                        & "DECLARE @FFIN AS DATE={d '" & Me.DTHasta.Value.Year.ToString & "-" & Format(Me.DTHasta.Value.Month, "00") & "-" & Format(Me.DTHasta.Value.Day, "00") & "'} " _
                        & "INSERT INTO @TABLA " _
                        & "SELECT EDO.IDMAEEDO, EDO.TIDO, EDO.NUDO, EDO.ENDO,(CASE WHEN EDO.ENDOFI='' THEN EDO.ENDO ELSE EDO.ENDOFI END) AS ENDOFI,(SELECT TOP 1 NOKOEN FROM MAEEN WHERE KOEN=EDO.ENDOFI) AS PROVEEDOR, EDO.VANEDO, " _
                        & "EDO.VAIVDO, EDO.VABRDO," _
                        & "(CASE  WHEN EDO.TIMODO='E' THEN EDO.VANEDO*EDO.TAMODO* ( CASE WHEN EDO.TIDO IN ('NCV','NCX','NEV') OR EDO.TIDO='NCC' THEN -1 ELSE 1 END )  " _
                        & "ELSE EDO.VANEDO* ( CASE WHEN EDO.TIDO IN ('NCV','NCX','NEV') OR EDO.TIDO='NCC' THEN -1 ELSE 1 END )  END) AS VALOR " _
                        & "FROM MAEEDO EDO WITH ( NOLOCK )  " _
                        & "LEFT JOIN MEVENTO EDOIND WITH (NOLOCK) ON EDO.IDMAEEDO = EDOIND.IDRVE    AND EDOIND.ARCHIRVE='MAEEDO' AND EDOIND.KOTABLA = 'ESPECIAL'    AND EDOIND.KOCARAC = 'INDTRASLAD'  " _
                        & "LEFT JOIN MAEEN WITH ( NOLOCK ) ON MAEEN.KOEN=EDO.ENDO AND MAEEN.SUEN=EDO.SUENDO  " _
                        & "LEFT JOIN TABZO WITH ( NOLOCK ) ON TABZO.KOZO=MAEEN.ZOEN  " _
                        & "LEFT JOIN TABRU WITH ( NOLOCK ) ON TABRU.KORU=MAEEN.RUEN  " _
                        & "LEFT JOIN TABSU WITH ( NOLOCK ) ON TABSU.KOSU=EDO.SUDO  " _
                        & "LEFT JOIN TABFU WITH ( NOLOCK ) ON TABFU.KOFU=EDO.KOFUDO " _
                        & "WHERE " _
                        & "(( EDO.TIDO IN ('BLC','FCC','FCL','FCT','FCZ','FDC','GRC','NCB','NCC','SRF') AND NOT ( EDO.TIDO IN ('GDV','GRC') AND EDO.CAPRAD+EDO.CAPREX <> 0 ) AND NOT ( EDO.TIDO IN ('GDV','GRC') AND SUBSTRING(COALESCE(NOKOCARAC,''),1,1) in ('6','8') )  AND EDO.FEEMDO BETWEEN @FINI AND @FFIN AND EDO.EMPRESA='01'  AND EDO.ESDO<>'N' )  " _
                        & "OR " _
                        & "( EDO.TIDO='GRC' AND EDO.FEEMDO BETWEEN @FINI AND @FFIN AND EDO.CAPRCO-EDO.CAPRAD-EDO.CAPREX<>0  AND EDO.EMPRESA='01'  AND EDO.ESDO<>'N'  AND SUBSTRING(COALESCE(NOKOCARAC,''),1,1) not in ('6','8') ) ) " _
                        & "DECLARE SCURSOR CURSOR FOR " _
                        & "SELECT IDMAEEDO,TIDO,NUDO,ENDOFI FROM @TABLA " _
                        & "OPEN SCURSOR " _
                        & "FETCH SCURSOR INTO @IDMAEEDO,@TIDO,@NUDO,@ENTIDAD " _
                        & "WHILE @@FETCH_STATUS=0 " _
                        & "BEGIN " _
                        & "INSERT INTO @TPRODUCTOS " _
                        & "SELECT TIDO ,NUDO,KOPRCT ,ENDO, @ENTIDAD,(SELECT TOP 1 NOKOPR FROM MAEPR WHERE KOPRCT=MAEPR.KOPR),CAPRCO1,(CASE WHEN TIDO='NCC' THEN VANELI*-1 ELSE VANELI END) AS VANELI ,(CASE WHEN TIDO='NCC' THEN VAIVLI*-1 ELSE VAIVLI END) AS VAIVLI," _
                        & "(CASE WHEN TIDO='NCC' THEN VABRLI*-1 ELSE VABRLI END) AS VABRLI " _
                        & "FROM MAEDDO WHERE IDMAEEDO=@IDMAEEDO " _
                        & "FETCH SCURSOR INTO @IDMAEEDO,@TIDO,@NUDO,@ENTIDAD " _
                        & "END " _
                        & "CLOSE SCURSOR " _
                        & "DEALLOCATE SCURSOR " _
                        & "DELETE FROM @TABLA " _
                        & "DELETE FROM @TPRODUCTOS WHERE KOPR IN('ZCOM','ZZNC','ZCARGA','ZCHILEADMIN','ZOGASTOS') OR KOPR LIKE 'ASEOLIB%' " _
                        & "SELECT DISTINCT KOPR,NOMBRE,ENDOFI,(SELECT SUM(CAPR01) FROM @TPRODUCTOS WHERE ENDOFI=P.ENDOFI AND KOPR=P.KOPR) AS CANTIDAD,(SELECT SUM(VANELI) FROM @TPRODUCTOS WHERE ENDOFI=P.ENDOFI AND KOPR=P.KOPR) AS NETO,(SELECT SUM(VAIVLI) FROM @TPRODUCTOS WHERE ENDOFI=P.ENDOFI AND KOPR=P.KOPR) AS IVA,(SELECT SUM(VABRLI) FROM @TPRODUCTOS WHERE ENDOFI=P.ENDOFI AND KOPR=P.KOPR) AS BRUTO FROM @TPRODUCTOS AS P")


            ' Only on Yes is a sheet built for each supplier; otherwise the workbook holds just
            ' the summary sheet.
            If msgres = DialogResult.Yes Then

                ' The summary loop left the supplier cursor at EOF, so it is rewound to walk the
                ' suppliers again in the same order.
                mtCOMPRAS.MoveFirst()

                Dim sNombre As String
                ' Seeding the set with the summary sheet's name keeps any supplier sheet from
                ' taking it; the comparison ignores case, as Excel does for sheet names.
                Dim oNombres As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {oSheet.Name}
                Dim drProductos() As DataRow
                Dim i As Integer

                Do While mtCOMPRAS.EOF = False

                    sNombre = mtCOMPRAS.NOMBRE.Trim()
                    ' Excel sheet names are limited to 31 characters and may not contain / \ * ? [
                    ' ] :, so names are cut and those characters become spaces. Names must also be
                    ' unique within the workbook: a name already taken gets " (2)", " (3)" and so on.
                    If sNombre.Length > 31 Then
                        sNombre = sNombre.Substring(0, 31)
                    End If

                    sNombre = sNombre.Replace("/", " ")
                    sNombre = sNombre.Replace("\", " ")
                    sNombre = sNombre.Replace("*", " ")
                    sNombre = sNombre.Replace("?", " ")
                    sNombre = sNombre.Replace("[", " ")
                    sNombre = sNombre.Replace("]", " ")
                    sNombre = sNombre.Replace(":", " ")
                    ' HashSet.Add returns False for a name already in the set, so the loop keeps
                    ' numbering until a free name is found.
                    Dim sBase As String = sNombre, iCopia As Integer = 1
                    Do While Not oNombres.Add(sNombre)
                        iCopia += 1
                        ' The suffix is counted before cutting, so the result never exceeds 31
                        ' characters. A 31-character base with copy 2 keeps 27 characters and adds
                        ' " (2)", 4 characters, for 31 in total.
                        sNombre = Microsoft.VisualBasic.Left(sBase, 31 - Len(" (" & iCopia & ")")) & " (" & iCopia & ")"
                    Loop

                    ' Picks this supplier's product rows from the product result, doubling any
                    ' single quote so the DataTable filter expression stays valid, and sorts them
                    ' by NETO descending. A supplier with no matching rows still gets a sheet with
                    ' headers only.
                    drProductos = mtDETALLE.Datos.Select("ENDOFI='" & mtCOMPRAS.ENTIDAD.Trim().Replace("'", "''") & "'", "NETO DESC")
                    ' Adding after the previous oSheet keeps the supplier sheets in the same
                    ' NETO-descending order as the summary.
                    oSheet = oBook.Worksheets.Add(System.Reflection.Missing.Value, oSheet, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                    oSheet.Name = sNombre
                    ' Product rows start at 5 under the title (row 1), the supplier name (row 2)
                    ' and the headers (row 4).
                    iFila = 5
                    With oSheet
                        .Range("A1").Value = "COMPRAS ENTRE EL " & Me.DTDesde.Value.ToShortDateString() & " Y EL " & Me.DTHasta.Value.ToShortDateString()
                        .Range("A1").Font.Bold = True

                        .Range("A4").Value = "CODIGO"
                        .Range("B4").Value = "DESCRIPCION"
                        .Range("C4").Value = "CANTIDAD"
                        .Range("D4").Value = "NETO"
                        .Range("E4").Value = "IVA"
                        .Range("F4").Value = "BRUTO"

                        .Range("A4:F4").HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlCenter
                        .Range("A4:F4").VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlBottom
                        .Range("A4:F4").Font.Bold = True
                        ' drProductos is an array, so Count - 1 is -1 when it is empty and the
                        ' loop writes nothing.
                        For i = 0 To drProductos.Count - 1

                            .Range("A" & iFila.ToString).Value = drProductos(i)("KOPR")
                            ' ToString turns a null NOMBRE into an empty string before trimming.
                            .Range("B" & iFila.ToString).Value = Trim(drProductos(i)("NOMBRE").ToString())
                            .Range("C" & iFila.ToString).Value = drProductos(i)("CANTIDAD")
                            .Range("D" & iFila.ToString).Value = drProductos(i)("NETO")
                            .Range("E" & iFila.ToString).Value = drProductos(i)("IVA")
                            .Range("F" & iFila.ToString).Value = drProductos(i)("BRUTO")

                            iFila += 1
                        Next

                        ' The full, uncut supplier name goes in A2, since the sheet name may be
                        ' shortened, cleaned or numbered.
                        .Range("A2").Value = mtCOMPRAS.NOMBRE.Trim()

                        .Range("A2").Font.Bold = True
                        .Columns("A:A").ColumnWidth = 15

                        ' Formatting starts at row 5, so the headers in row 4 keep their style.
                        .Range("C5:F" & iFila.ToString).Style = "Comma"

                        .Columns("B:B").EntireColumn.AutoFit()
                        .Columns("C:C").EntireColumn.AutoFit()
                        .Columns("D:D").EntireColumn.AutoFit()
                        .Columns("E:E").EntireColumn.AutoFit()
                        .Columns("F:F").EntireColumn.AutoFit()
                    End With

                    ' Moves to the next supplier; the loop ends at EOF, after one sheet per
                    ' supplier row.
                    mtCOMPRAS.MoveNext()
                Loop
                ' Selects the first sheet, the supplier summary, so it is the one in view when
                ' Excel appears.
                oApp.Worksheets(1).select
            End If
            ' Excel is shown in both cases, with or without supplier sheets; the workbook is left
            ' open and unsaved.
            oApp.Visible = True

        End With
    End Sub
End Class
