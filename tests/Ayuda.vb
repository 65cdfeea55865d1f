Imports System.IO
Imports SqlServer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers: the SQL Server stand-in on the test's own rows, and the window run as a user would.
''' </summary>
Module Ayuda
    ' The tables of the sample data, without its rows.
    Private ReadOnly Esquema As String = String.Join(vbLf, File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.sql")).Where(Function(l) l.StartsWith("CREATE TABLE")))

    ''' <summary>Starts a stand-in with the tables and these rows, and points sConexion at it.</summary>
    Function Servidor(ByVal sFilas As String) As String
        Dim oServidor As New Servidor(0, Esquema & vbLf & sFilas)
        sConexion = "Data Source=127.0.0.1," & oServidor.Puerto & ";User ID=prueba;Password=prueba"
        Return sConexion
    End Function

    Function Busca(Of T As Control)(ByVal f As Form, ByVal sNombre As String) As T
        Return DirectCast(f.Controls(sNombre), T)
    End Function

    ''' <summary>A workbook as the Excel stand-in printed it.</summary>
    Class Libro
        Public Hojas As New List(Of String)
        ' "Sheet!A1" to the cell's text.
        Public Celdas As New Dictionary(Of String, String)

        Default Public ReadOnly Property Item(ByVal sHojaCelda As String) As String
            Get
                Dim s As String = Nothing
                Celdas.TryGetValue(sHojaCelda, s)
                Return s
            End Get
        End Property
    End Class

    ''' <summary>Runs accion, answering each message box it shows with respuesta; gives their number.</summary>
    Function Responde(ByVal respuesta As DialogResult, ByVal accion As Action) As Integer
        Dim iRespuestas = 0
        Dim oReloj As New Timer With {.Interval = 200}
        AddHandler oReloj.Tick, Sub()
                                    For Each oVentana In Application.OpenForms.Cast(Of Form).Where(Function(v) v.Modal).ToList()
                                        oVentana.DialogResult = respuesta
                                        iRespuestas += 1
                                    Next
                                End Sub
        oReloj.Start()
        Try
            accion()
        Finally
            oReloj.Stop()
        End Try
        Return iRespuestas
    End Function

    ''' <summary>
    ''' Opens the window, sets Desde and Hasta, clicks the button and reads the workbook that the
    ''' Excel stand-in printed; a message box on the way is answered with respuesta.
    ''' </summary>
    Function Informe(ByVal sBoton As String, ByVal dDesde As Date, ByVal dHasta As Date, Optional ByVal respuesta As DialogResult = DialogResult.None) As Libro
        Dim oSalida As New StringWriter
        Dim oConsola = Console.Out
        Using f As New Form1
            f.Show()
            Busca(Of DateTimePicker)(f, "DTDesde").Value = dDesde
            Busca(Of DateTimePicker)(f, "DTHasta").Value = dHasta
            Console.SetOut(oSalida)
            Try
                Responde(respuesta, AddressOf Busca(Of Button)(f, sBoton).PerformClick)
            Finally
                Console.SetOut(oConsola)
            End Try
        End Using
        Dim oLibro As New Libro
        For Each sLinea In oSalida.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If sLinea.StartsWith("[") Then
                oLibro.Hojas.Add(sLinea.Trim("["c, "]"c))
            Else
                oLibro.Celdas(oLibro.Hojas.Last() & "!" & sLinea.Split(" "c)(0)) = sLinea.Substring(sLinea.IndexOf(" "c) + 1)
            End If
        Next
        Return oLibro
    End Function
End Module
