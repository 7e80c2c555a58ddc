''' <summary>
''' Records a pickup's new status, the reason and the operator, by Guid.
''' </summary>
Public Class RegistoRecolha
    Public Property Recolha As Guid
    Public Property Estado As RecolhaEstados
    Public Property Motivo As String
    Public Property Operador As String
End Class
