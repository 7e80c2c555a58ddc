''' <summary>
''' Incident kind: on delivery (1) or on pickup (2).
''' </summary>
Public Enum TiposIncidencia
    Entrega = 1
    Recolha = 2
End Enum
