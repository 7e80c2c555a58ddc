''' <summary>
''' Links a CartaPorte code to a Cliente and to an outside company's own number and service.
''' </summary>
Public Class clsCarta_Porte_Cliente
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Empresa_Externa As String
    Public Property Num_Carta_Porte_Ext As String
    Public Property Servico_Ext As String
End Class
