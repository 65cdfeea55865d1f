' Stand-in for Excel (no COM here), with only the members Form1 calls. It keeps each cell's value
' or formula; formatting does nothing. When the application is made visible it writes its
' workbooks to standard output: each sheet in order, its name, then each cell that holds a value
' or formula, row by row, numbers in the invariant culture.
Imports System.Globalization

Public Enum Constants
    xlCenter
    xlBottom
    xlRight
End Enum

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks

    ' The sheets of the workbook last added.
    Public ReadOnly Property Worksheets(ByVal Index As Integer) As Worksheet
        Get
            Return Workbooks.Libros(Workbooks.Libros.Count - 1).Worksheets(Index)
        End Get
    End Property

    Public WriteOnly Property Visible As Boolean
        Set(ByVal value As Boolean)
            If value Then
                For Each oLibro In Workbooks.Libros
                    oLibro.Escribe(Console.Out)
                Next
            End If
        End Set
    End Property
End Class

Public Class Workbooks
    Public ReadOnly Libros As New List(Of Workbook)

    Public Function Add() As Workbook
        Add = New Workbook
        Libros.Add(Add)
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Worksheets As New Sheets

    Public Sub New()
        Worksheets.Hojas.Add(New Worksheet With {.Name = "Hoja1", .Hojas = Worksheets})
    End Sub

    Friend Sub Escribe(ByVal oSalida As IO.TextWriter)
        For Each oHoja In Worksheets.Hojas
            oSalida.WriteLine("[" & oHoja.Name & "]")
            For Each oCelda In oHoja.Celdas.OrderBy(Function(c) Orden(c.Key))
                oSalida.WriteLine(oCelda.Key & " " & Convert.ToString(oCelda.Value, CultureInfo.InvariantCulture))
            Next
        Next
    End Sub

    ' Row first, then column: "B12" gives 12 * 1000 + 2.
    Private Shared Function Orden(ByVal sDireccion As String) As Long
        Dim lColumna As Long = 0
        For Each c In sDireccion.TakeWhile(Function(x) Char.IsLetter(x))
            lColumna = lColumna * 26 + Asc(c) - 64
        Next
        Return CLng(sDireccion.Substring(sDireccion.TakeWhile(Function(x) Char.IsLetter(x)).Count())) * 1000 + lColumna
    End Function
End Class

Public Class Sheets
    Public ReadOnly Hojas As New List(Of Worksheet)

    ' 1-based, as in Excel.
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Worksheet
        Get
            Return Hojas(Index - 1)
        End Get
    End Property

    ' The new sheet goes right after After.
    Public Function Add(ByVal Before As Object, ByVal After As Object, ByVal Count As Object, ByVal Type As Object) As Worksheet
        Add = New Worksheet With {.Name = "Hoja" & (Hojas.Count + 1), .Hojas = Me}
        Hojas.Insert(Hojas.IndexOf(TryCast(After, Worksheet)) + 1, Add)
    End Function
End Class

Public Class Worksheet
    Friend Hojas As Sheets
    Private lcl_Name As String

    ' Excel refuses a name that is empty, longer than 31 characters, holds one of : \ / ? * [ ],
    ' or is another sheet's of the same workbook, whatever the case.
    Public Property Name As String
        Get
            Return lcl_Name
        End Get
        Set(ByVal value As String)
            If value = "" OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 OrElse
                (Hojas IsNot Nothing AndAlso Hojas.Hojas.Any(Function(h) h IsNot Me AndAlso String.Equals(h.Name, value, StringComparison.OrdinalIgnoreCase))) Then
                Throw New System.Runtime.InteropServices.COMException("The sheet name '" & value & "' is not valid or is taken.")
            End If
            lcl_Name = value
        End Set
    End Property
    ' Address ("D1") to value or formula.
    Public ReadOnly Celdas As New Dictionary(Of String, Object)

    Public ReadOnly Property Range(ByVal Address As String) As Range
        Get
            Return New Range(Me, Address)
        End Get
    End Property

    Public ReadOnly Property Columns(ByVal Address As String) As Range
        Get
            Return New Range(Me, Address)
        End Get
    End Property

    Public Sub [Select]()
    End Sub
End Class

Public Class Range
    Private ReadOnly lcl_Hoja As Worksheet
    Private ReadOnly lcl_Direccion As String

    Public Sub New(ByVal oHoja As Worksheet, ByVal sDireccion As String)
        lcl_Hoja = oHoja
        lcl_Direccion = sDireccion.ToUpperInvariant()
    End Sub

    Public WriteOnly Property Value As Object
        Set(ByVal value As Object)
            lcl_Hoja.Celdas(lcl_Direccion) = value
        End Set
    End Property

    Public WriteOnly Property FormulaR1C1 As Object
        Set(ByVal value As Object)
            lcl_Hoja.Celdas(lcl_Direccion) = value
        End Set
    End Property

    ' Formatting: kept, never shown.
    Public Property HorizontalAlignment As Object
    Public Property VerticalAlignment As Object
    Public Property Style As Object
    Public Property NumberFormat As Object
    Public Property ColumnWidth As Object
    Public ReadOnly Property Font As New Font

    Public ReadOnly Property EntireColumn As Range
        Get
            Return Me
        End Get
    End Property

    Public Sub AutoFit()
    End Sub

    Public Sub [Select]()
    End Sub
End Class

Public Class Font
    Public Property Bold As Boolean
End Class
