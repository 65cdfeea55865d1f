Imports System.Data.SqlClient

''' <summary>
''' What the report's query classes share: the connection, Datos loaded by EjecutaQry, and the
''' walk over its rows with MoveFirst, MoveNext and EOF.
''' </summary>
Public Class clsTablaConsulta
    Private lcl_ConnectionString As String
    Private lcl_Indice As Integer = -1
    Private lcl_EOF As Boolean

    Public Datos As New DataTable
    Public oCon As New SqlConnection

    Public Property ConnectionString() As String
        Get
            ConnectionString = lcl_ConnectionString
        End Get
        Set(ByVal Valor As String)
            lcl_ConnectionString = Valor
            oCon.ConnectionString = Valor
        End Set
    End Property

    ''' <summary>
    ''' Loads Datos with what the query returns, a SELECT or a batch that starts with DECLARE, and
    ''' gives the number of rows; on an error the message is shown and 0 is returned.
    ''' </summary>
    Public Function EjecutaQry(ByVal StringQry As String) As Integer
        Dim i As Integer = 0
        Dim daTemp As New SqlDataAdapter(StringQry, oCon)
        Datos.Rows.Clear()
        Try
            i = daTemp.Fill(Datos)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        daTemp.Dispose()
        Return i
    End Function

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = lcl_EOF
        End Get
    End Property

    Public Sub MoveNext()
        If lcl_Indice >= (Datos.Rows.Count - 1) Then
            lcl_EOF = True
            Exit Sub
        End If
        lcl_EOF = False
        lcl_Indice += 1
        CargaDatos(lcl_Indice)
    End Sub

    Public Sub MoveFirst()
        lcl_EOF = (Datos.Rows.Count = 0)
        lcl_Indice = 0
        CargaDatos(lcl_Indice)
    End Sub

    ''' <summary>Loads the fields of row vIndice; a class that reads Datos alone has none.</summary>
    Public Overridable Sub CargaDatos(ByVal vIndice As Integer)
    End Sub
End Class
