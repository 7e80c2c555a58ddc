''' <summary>
''' Holds an entity's outside carrier login and client code, and its payment settings. Each payment
''' setting pairs a Short mode, the same underlying type as PagamentoPortesTipo, with an account
''' string.
''' </summary>
Public Class EntidadeContasExternas
    Public Property UPSUser As String
    Public Property UPSPass As String
    Public Property EnvialiaCodigoCliente As String
    Public Property UPSPagamentoPortes As Short
    Public Property UPSPagamentoPortesConta As String
    Public Property UPSPagamentoDespesasAlfandegarias As Short
    Public Property UPSPagamentoDespesasAlfandegariasConta As String
End Class
