''' <summary>
''' Label text for one Pacote of a Guid carta porte, with the external number and a TipoEtiqueta.
''' </summary>
Public Class clsEtiqueta
    Public Property Carta_Porte As Guid
    Public Property Pacote As Short
    Public Property Etiqueta As String
    Public Property Carta_Porte_Ext As String
    Public Property Tipo As TipoEtiqueta
End Class
