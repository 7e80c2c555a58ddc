''' <summary>
''' Route kind: pickup is 1 and delivery 2, so an unset value of 0 matches neither.
''' </summary>
Public Enum RotaTipos
    Recolha = 1
    Entrega = 2
End Enum
