''' <summary>
''' Label kind, stored as a Byte; Nenhuma and Vazia are both zero.
''' </summary>
Public Enum TipoEtiqueta As Byte
    Nenhuma = 0
    Vazia = 0
    Normal = 1
    A6 = 2
End Enum
