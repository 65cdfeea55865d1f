''' <summary>
''' Checks what the window shows on loading: the year list holds each distinct FEEMDO year in
''' MAEEDO, skipping NULL. The latest year and its latest month are chosen, and DTDesde starts on
''' the first day of DTHasta's month.
''' </summary>
Public Class PruebasInicio
    <Fact>
    Sub LaCargaEligeElUltimoAnoYSuUltimoMes()
        Servidor("INSERT INTO MAEEDO (IDMAEEDO, FEEMDO) VALUES (1, '2020-03-02'), (2, NULL), (3, '2021-05-20'), (4, '2021-09-01'), (5, '2021-02-11');")
        Using f As New Form1
            f.Show()
            Dim oAnos = Busca(Of ComboBox)(f, "CmbYear")
            Assert.Equal({"2020", "2021"}, oAnos.Items.Cast(Of Object).Select(Function(x) x.ToString()))
            Assert.Equal("2021", oAnos.Text)
            Assert.Equal("Septiembre", Busca(Of ComboBox)(f, "CmbMonth").Text)
            Dim dHasta = Busca(Of DateTimePicker)(f, "DTHasta").Value
            Assert.Equal(New Date(dHasta.Year, dHasta.Month, 1), Busca(Of DateTimePicker)(f, "DTDesde").Value)
        End Using
    End Sub
End Class
