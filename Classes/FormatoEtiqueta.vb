''' <summary>
''' Label page size: A4 is zero, so an unset value reads as A4.
''' </summary>
Public Enum FormatoEtiqueta
    A4 = 0
    A6 = 1
End Enum
