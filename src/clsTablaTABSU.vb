''' <summary>
''' Branches (TABSU) for the Ventas report: one sheet per branch.
''' </summary>
Public Class clsTablaTABSU
    Inherits clsTablaConsulta

    Private lcl_Indice As Integer = -1
    Private lcl_EOF As Boolean

    'Campos de la tabla
    Private lcl_KOSU As String
    Private lcl_NOKOSU As String

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = lcl_EOF
        End Get
    End Property

    Public Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()
        If vIndice < 0 Or vIndice >= Datos.Rows.Count Then
            Exit Sub
        End If
        If Datos.Columns.Contains("KOSU") Then lcl_KOSU = IIf(IsDBNull(Datos.Rows(vIndice).Item("KOSU")), "", Datos.Rows(vIndice).Item("KOSU"))
        If Datos.Columns.Contains("NOKOSU") Then lcl_NOKOSU = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOKOSU")), "", Datos.Rows(vIndice).Item("NOKOSU"))
    End Sub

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

    Private Sub LimpiaDatos()
        lcl_KOSU = ""
        lcl_NOKOSU = ""
    End Sub

    Public ReadOnly Property KOSU() As String
        Get
            KOSU = lcl_KOSU
        End Get
    End Property
    Public ReadOnly Property NOKOSU() As String
        Get
            NOKOSU = lcl_NOKOSU
        End Get
    End Property
End Class
