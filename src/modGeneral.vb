Public Module modGeneral
    ' Connection string of the ERP database, from the "Informe8020" setting in App.config.
    Public sConexion As String = Configuration.ConfigurationManager.ConnectionStrings("Informe8020")?.ConnectionString

    ''' <summary>
    ''' First character upper case and the rest lower case: "CASA MATRIZ" gives "Casa matriz".
    ''' </summary>
    Public Function PrimeraMayuscula(ByVal sTexto As String) As String
        Return UCase(Left(sTexto, 1)) & LCase(Mid(sTexto, 2))
    End Function
End Module
