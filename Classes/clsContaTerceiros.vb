''' <summary>
''' Third-party Conta with its postal code and country, listed in clsUtilizadores.ContasTerceiros.
''' </summary>
Public Class clsContaTerceiros
    Public Property Conta As String
    Public Property CodigoPostal As String
    Public Property Pais As String
End Class
