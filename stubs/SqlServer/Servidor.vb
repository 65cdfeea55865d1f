' Stand-in for Microsoft SQL Server (it can't run here): listens on 127.0.0.1, speaks enough TDS
' for Mono's SqlClient and runs each batch on an in-memory SQLite database (see Lote.vb).
' Start: mono SqlServer.exe [port] [file.sql]; port 1433 by default, the file in plain SQLite.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class Servidor
    Private Const TamanoPaquete As Integer = 4096
    Private ReadOnly oCon As SqliteConnection
    Private ReadOnly oEscucha As TcpListener

    Public Shared Sub Main(ByVal args As String())
        Dim oServidor As New Servidor(If(args.Length > 0, CInt(args(0)), 1433), If(args.Length > 1, File.ReadAllText(args(1)), ""))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & oServidor.Puerto)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Loads the SQL and listens on the port (0: a free one, see Puerto).</summary>
    Public Sub New(ByVal iPuerto As Integer, ByVal sDatos As String)
        oCon = New SqliteConnection("Data Source=:memory:")
        oCon.Open()
        If sDatos <> "" Then
            Using oCmd As New SqliteCommand(sDatos, oCon)
                oCmd.ExecuteNonQuery()
            End Using
        End If
        oEscucha = New TcpListener(IPAddress.Loopback, iPuerto)
        oEscucha.Start()
        Dim oHilo As New Thread(AddressOf Acepta) With {.IsBackground = True}
        oHilo.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(oEscucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Acepta()
        Do
            Dim oCliente = oEscucha.AcceptTcpClient()
            Dim oHilo As New Thread(Sub() Atiende(oCliente)) With {.IsBackground = True}
            oHilo.Start()
        Loop
    End Sub

    Private Sub Atiende(ByVal oCliente As TcpClient)
        Using oCliente
            Dim oRed = oCliente.GetStream()
            Try
                Do
                    Dim iTipo As Integer
                    Dim oMensaje = LeeMensaje(oRed, iTipo)
                    ' Other message types get no reply here, whereas SQL Server answers an
                    ' attention with a DONE that acknowledges it.
                    Select Case iTipo
                        Case &H12
                            Envia(oRed, RespuestaPrelogin())
                        Case &H10
                            ' Any login name and password are accepted without a check, unlike SQL
                            ' Server.
                            Envia(oRed, RespuestaLogin())
                        Case &H1
                            Dim iInicio = BitConverter.ToInt32(oMensaje, 0)
                            Envia(oRed, Ejecuta(Encoding.Unicode.GetString(oMensaje, iInicio, oMensaje.Length - iInicio), Nothing))
                        Case &H3
                            Envia(oRed, EjecutaRpc(oMensaje))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' One message: the packets joined up to the one whose status marks the end.
    Private Shared Function LeeMensaje(ByVal oRed As Stream, ByRef iTipo As Integer) As Byte()
        Dim oMensaje As New MemoryStream
        Dim oCabecera(7) As Byte
        Do
            LeeExacto(oRed, oCabecera)
            iTipo = oCabecera(0)
            Dim oDatos(oCabecera(2) * 256 + oCabecera(3) - 9) As Byte
            LeeExacto(oRed, oDatos)
            oMensaje.Write(oDatos, 0, oDatos.Length)
        Loop Until (oCabecera(1) And 1) = 1
        Return oMensaje.ToArray()
    End Function

    Private Shared Sub LeeExacto(ByVal oRed As Stream, ByVal oBuffer As Byte())
        Dim iLeidos = 0
        Do While iLeidos < oBuffer.Length
            Dim n = oRed.Read(oBuffer, iLeidos, oBuffer.Length - iLeidos)
            If n = 0 Then Throw New EndOfStreamException()
            iLeidos += n
        Loop
    End Sub

    ' The reply, cut into packets of the size announced at login.
    Private Shared Sub Envia(ByVal oRed As Stream, ByVal oRespuesta As Byte())
        Dim iPos = 0
        Do
            Dim n = Math.Min(TamanoPaquete - 8, oRespuesta.Length - iPos)
            Dim bUltimo = iPos + n >= oRespuesta.Length
            Dim oCabecera As Byte() = {4, If(bUltimo, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 0, 0}
            oRed.Write(oCabecera, 0, 8)
            oRed.Write(oRespuesta, iPos, n)
            iPos += n
        Loop Until iPos >= oRespuesta.Length
    End Sub

    Private Shared Function RespuestaPrelogin() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS; then their data.
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                15, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
    End Function

    Private Shared Function RespuestaLogin() As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        EnvChange(w, 1, BVarchar("rd083bd02"), BVarchar("master"))
        EnvChange(w, 7, {5, 9, 4, &HD0, 0, &H34}, {0})
        EnvChange(w, 4, BVarchar(TamanoPaquete.ToString()), BVarchar(TamanoPaquete.ToString()))
        Dim oAck As New List(Of Byte) From {1, &H74, 0, 0, 4}
        oAck.AddRange(BVarchar("SqlServer"))
        oAck.AddRange({15, 0, 0, 0})
        Token(w, &HAD, oAck)
        Done(w, 0, 0)
        Return m.ToArray()
    End Function

    Private Shared Sub EnvChange(ByVal w As BinaryWriter, ByVal iTipo As Byte, ByVal oNuevo As Byte(), ByVal oViejo As Byte())
        Token(w, &HE3, {iTipo}.Concat(oNuevo).Concat(oViejo))
    End Sub

    ' A token with a 2-byte length: ENVCHANGE, LOGINACK, ERROR.
    Private Shared Sub Token(ByVal w As BinaryWriter, ByVal iTipo As Byte, ByVal oDatos As IEnumerable(Of Byte))
        Dim b = oDatos.ToArray()
        w.Write(iTipo)
        w.Write(CUShort(b.Length))
        w.Write(b)
    End Sub

    Private Shared Function BVarchar(ByVal s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal iEstado As Integer, ByVal lCantidad As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(iEstado))
        w.Write(CUShort(0))
        w.Write(lCantidad)
    End Sub

    ' sp_executesql: the statement, its declarations, then the parameters by name.
    Private Function EjecutaRpc(ByVal oMensaje As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(oMensaje))
        r.ReadBytes(r.ReadInt32() - 4)
        ' The procedure by number (&HFFFF, then its id) or by name; then the option flags.
        Dim iNombre = r.ReadUInt16()
        r.ReadBytes(If(iNombre = &HFFFF, 2, iNombre * 2) + 2)
        Dim oValores As New List(Of KeyValuePair(Of String, Object))
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim sNombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            oValores.Add(New KeyValuePair(Of String, Object)(sNombre.ToUpperInvariant(), LeeValor(r)))
        Loop
        Return Ejecuta(CStr(oValores(0).Value), oValores.Skip(2).ToDictionary(Function(p) p.Key, Function(p) p.Value))
    End Function

    Private Shared Function LeeValor(ByVal r As BinaryReader) As Object
        Dim iTipo = r.ReadByte()
        If iTipo = &HE7 Then
            Dim iMaximo = r.ReadUInt16()
            r.ReadBytes(5)
            If iMaximo = &HFFFF Then
                ' NVARCHAR(MAX): a PLP value, in chunks ended by an empty one.
                If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim oTexto As New MemoryStream
                Do
                    Dim n = r.ReadInt32()
                    If n = 0 Then Exit Do
                    oTexto.Write(r.ReadBytes(n), 0, n)
                Loop
                Return Encoding.Unicode.GetString(oTexto.ToArray())
            End If
            Dim iLargo = r.ReadUInt16()
            If iLargo = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(iLargo))
        End If
        r.ReadByte()
        Dim oDatos = r.ReadBytes(r.ReadByte())
        If oDatos.Length = 0 Then Return DBNull.Value
        Select Case iTipo
            Case &H26
                Return BitConverter.ToInt32(oDatos, 0)
            Case &H68
                Return oDatos(0) <> 0
            Case &H6D
                Return BitConverter.ToDouble(oDatos, 0)
            Case &H6F
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(oDatos, 0)).AddMilliseconds(BitConverter.ToUInt32(oDatos, 4) * 10 / 3)
        End Select
        ' Parameter types other than these throw here, whereas SQL Server accepts them.
        Throw New NotSupportedException("Parameter type " & iTipo)
    End Function

    ' Runs one batch at a time; the reply holds each result in order, or the error.
    Private Function Ejecuta(ByVal sTexto As String, ByVal oParametros As Dictionary(Of String, Object)) As Byte()
        Dim m As New MemoryStream
        Dim w As New BinaryWriter(m)
        Dim oLote As New Lote(oCon, oParametros)
        Try
            ' All clients share one SQLite connection, and their batches run one at a time. SQL
            ' Server runs sessions side by side, each with its own temporary objects.
            SyncLock oCon
                oLote.Ejecuta(sTexto)
            End SyncLock
        Catch ex As Exception
            ' Every failure is reported with the same error number, state and class whatever the
            ' exception, whereas SQL Server gives each error its own number.
            Dim oError As New List(Of Byte)
            oError.AddRange(BitConverter.GetBytes(50000))
            oError.AddRange({1, 16})
            oError.AddRange(BitConverter.GetBytes(CUShort(ex.Message.Length)))
            oError.AddRange(Encoding.Unicode.GetBytes(ex.Message))
            oError.AddRange({0, 0, 1, 0, 0, 0})
            Token(w, &HAA, oError)
            Done(w, 2, 0)
            Return m.ToArray()
        End Try
        For k = 0 To oLote.Resultados.Count - 1
            Dim r = oLote.Resultados(k)
            If r.Columnas IsNot Nothing Then EscribeFilas(w, r)
            Done(w, If(k < oLote.Resultados.Count - 1, &H11, &H10), r.Cantidad)
        Next
        If oLote.Resultados.Count = 0 Then Done(w, 0, 0)
        Return m.ToArray()
    End Function

    Private Shared Sub EscribeFilas(ByVal w As BinaryWriter, ByVal r As Resultado)
        w.Write(CByte(&H81))
        w.Write(CUShort(r.Columnas.Length))
        For k = 0 To r.Columnas.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case r.Tipos(k)
                Case "int" : w.Write({CByte(&H26), CByte(4)})
                Case "float" : w.Write({CByte(&H6D), CByte(8)})
                Case "bit" : w.Write({CByte(&H68), CByte(1)})
                Case "datetime" : w.Write({CByte(&H6F), CByte(8)})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            w.Write(BVarchar(r.Columnas(k)))
        Next
        For Each oFila In r.Filas
            w.Write(CByte(&HD1))
            For k = 0 To r.Columnas.Length - 1
                Dim v = oFila(k)
                If IsDBNull(v) Or v Is Nothing Then
                    If r.Tipos(k) = "nvarchar" Then w.Write(CUShort(&HFFFF)) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case r.Tipos(k)
                    Case "int" : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                    Case "float" : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v))
                    Case "bit" : w.Write(CByte(1)) : w.Write(CByte(If(Convert.ToBoolean(v), 1, 0)))
                    Case "datetime"
                        Dim d = If(TypeOf v Is Date, CDate(v), Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture))
                        w.Write(CByte(8))
                        w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                        w.Write(CUInt(d.TimeOfDay.TotalMilliseconds * 3 / 10))
                    Case Else
                        Dim b = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        w.Write(CUShort(b.Length))
                        w.Write(b)
                End Select
            Next
        Next
    End Sub
End Class
