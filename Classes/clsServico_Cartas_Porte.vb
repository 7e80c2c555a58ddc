''' <summary>
''' Carta porte listed under a Servico, with its date, status and recipient name.
''' </summary>
Public Class clsServico_Cartas_Porte
    Public Property Servico As String
    Public Property CartaPorte As String
    Public Property Data As Date
    Public Property Estado As String
    Public Property NomeDestinatario As String
End Class
