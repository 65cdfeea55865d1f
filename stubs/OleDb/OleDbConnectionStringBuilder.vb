' Stand-in for System.Data.OleDb.OleDbConnectionStringBuilder, whose constructors throw
' NotImplementedException under Mono. Compiled into the program, it is taken before System.Data's.
' Only the members the data classes call.
Namespace Global.System.Data.OleDb
    Public Class OleDbConnectionStringBuilder
        Inherits Common.DbConnectionStringBuilder

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property Provider() As String
            Get
                Return Lee("Provider")
            End Get
            Set(ByVal value As String)
                Me("Provider") = value
            End Set
        End Property

        Public Property DataSource() As String
            Get
                Return Lee("Data Source")
            End Get
            Set(ByVal value As String)
                Me("Data Source") = value
            End Set
        End Property

        Private Function Lee(ByVal sClave As String) As String
            Dim oValor As Object = Nothing
            If TryGetValue(sClave, oValor) Then Return CStr(oValor)
            Return ""
        End Function
    End Class
End Namespace
