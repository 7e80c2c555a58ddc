''' <summary>
''' COD amount recorded for an Estafeta and a CartaPorte on a Data, with the client, sender and
''' recipient names.
''' </summary>
Public Class clsEstafetasEntregasCOD
    Public Property Estafeta As String
    Public Property Data As Date
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property NomeRemetente As String
    Public Property NomeDestinatario As String
    Public Property MontanteCOD As Decimal
End Class
