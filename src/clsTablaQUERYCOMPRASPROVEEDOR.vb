''' <summary>
''' Purchase totals per supplier for the Compras report: ENTIDAD, NOMBRE, NETO, IVA and BRUTO.
''' </summary>
Public Class clsTablaQUERYCOMPRASPROVEEDOR
    Inherits clsTablaConsulta

    'Campos de la tabla
    Private lcl_ENTIDAD As String
    Private lcl_NOMBRE As String
    Private lcl_NETO As Double
    Private lcl_IVA As Double
    Private lcl_BRUTO As Double

    ''' <summary>
    ''' MoveFirst and MoveNext of clsTablaConsulta call this with the new row index. The fields are
    ''' cleared first, so an index outside Datos leaves ENTIDAD and NOMBRE empty and the amounts at
    ''' 0. For example, MoveFirst on an empty result passes 0 with Rows.Count 0.
    ''' </summary>
    Public Overrides Sub CargaDatos(ByVal vIndice As Integer)
        LimpiaDatos()
        If vIndice < 0 Or vIndice >= Datos.Rows.Count Then
            Exit Sub
        End If
        ' A column the query did not return keeps its cleared value, and a NULL becomes "" or 0.
        ' The Object that IIf returns is converted to the field's type when it is assigned.
        If Datos.Columns.Contains("ENTIDAD") Then lcl_ENTIDAD = IIf(IsDBNull(Datos.Rows(vIndice).Item("ENTIDAD")), "", Datos.Rows(vIndice).Item("ENTIDAD"))
        If Datos.Columns.Contains("NOMBRE") Then lcl_NOMBRE = IIf(IsDBNull(Datos.Rows(vIndice).Item("NOMBRE")), "", Datos.Rows(vIndice).Item("NOMBRE"))
        If Datos.Columns.Contains("NETO") Then lcl_NETO = IIf(IsDBNull(Datos.Rows(vIndice).Item("NETO")), 0, Datos.Rows(vIndice).Item("NETO"))
        If Datos.Columns.Contains("IVA") Then lcl_IVA = IIf(IsDBNull(Datos.Rows(vIndice).Item("IVA")), 0, Datos.Rows(vIndice).Item("IVA"))
        If Datos.Columns.Contains("BRUTO") Then lcl_BRUTO = IIf(IsDBNull(Datos.Rows(vIndice).Item("BRUTO")), 0, Datos.Rows(vIndice).Item("BRUTO"))
    End Sub

    Private Sub LimpiaDatos()
        lcl_ENTIDAD = ""
        lcl_NOMBRE = ""
        lcl_NETO = 0
        lcl_IVA = 0
        lcl_BRUTO = 0
    End Sub

    Public ReadOnly Property ENTIDAD() As String
        Get
            ENTIDAD = lcl_ENTIDAD
        End Get
    End Property
    Public ReadOnly Property NOMBRE() As String
        Get
            NOMBRE = lcl_NOMBRE
        End Get
    End Property
    Public ReadOnly Property NETO() As Double
        Get
            NETO = lcl_NETO
        End Get
    End Property
    Public ReadOnly Property IVA() As Double
        Get
            IVA = lcl_IVA
        End Get
    End Property
    Public ReadOnly Property BRUTO() As Double
        Get
            BRUTO = lcl_BRUTO
        End Get
    End Property
End Class
