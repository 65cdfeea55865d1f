''' <summary>
''' Purchases per supplier and product for the Compras report; Form1 reads Datos alone.
''' </summary>
Public Class clsTablaQUERYCOMPRASPRODUCTO
    Inherits clsTablaConsulta
End Class
