''' <summary>
''' Branches (TABSU) for the Ventas report: one sheet per branch.
''' </summary>
Public Class clsTablaTABSU
    Inherits clsTablaConsulta

    'Campos de la tabla
    Private lcl_KOSU As String
    Private lcl_NOKOSU As String

    ''' <summary>
    ''' Clears KOSU and NOKOSU before reading, so an index outside Datos, such as MoveFirst on an
    ''' empty result, a missing column or a NULL, each give "".
    ''' </summary>
    Public Overrides Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()
        If vIndice < 0 Or vIndice >= Datos.Rows.Count Then
            Exit Sub
        End If
        If Datos.Columns.Contains("KOSU") Then lcl_KOSU = IIf(IsDBNull(Datos.Rows(vIndice).Item("KOSU")), "", Datos.Rows(vIndice).Item("KOSU"))
        If Datos.Columns.Contains("NOKOSU") Then lcl_NOKOSU = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOKOSU")), "", Datos.Rows(vIndice).Item("NOKOSU"))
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
