Namespace Logistica

    ''' <summary>
    ''' A locator with its box count and, as Picadas, how many have been scanned.
    ''' </summary>
    Public Class clsLocalizadorNCaixas
        Public Property Localizador As String
        Public Property NCaixas As Integer
        Public Property Picadas As Short
    End Class

End Namespace
