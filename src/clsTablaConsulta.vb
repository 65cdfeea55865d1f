Imports System.Data.SqlClient

''' <summary>
''' What the report's query classes share: the connection, and Datos loaded by EjecutaQry.
''' </summary>
Public Class clsTablaConsulta
    Private lcl_ConnectionString As String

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
End Class
