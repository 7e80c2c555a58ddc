''' <summary>
''' Records a delivery attempt for a consignment note: courier, date, success flag and notes.
''' </summary>
Public Class RegistoEntrega
    Public Property CartaPorte As String
    Public Property Estafeta As String
    Public Property Data As Date
    Public Property Entregue As Boolean
    Public Property Observacoes As String
End Class
