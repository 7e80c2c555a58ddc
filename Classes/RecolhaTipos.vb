''' <summary>
''' Pickup origin kind: from a client (1) or from a warehouse (2).
''' </summary>
Public Enum RecolhaTipos
    Cliente = 1
    Armazem = 2
End Enum
