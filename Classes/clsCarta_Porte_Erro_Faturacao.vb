''' <summary>
''' Billing-error note on a carta porte identified by Guid and Numero, with its client, operator and
''' an optional Data.
''' </summary>
Public Class clsCarta_Porte_Erro_Faturacao
    Public Property CartaPorte As Guid
    Public Property Numero As String
    Public Property Cliente As String
    Public Property Observacoes As String
    Public Property Operador As String
    Public Property Data As Date?
End Class
