''' <summary>
''' Pickup status codes from 1 to 5: new, assigned, collected, not collected, cancelled.
''' </summary>
Public Enum RecolhaEstados
    Nova = 1
    Atribuida = 2
    Recolhida = 3
    NaoRecolhida = 4
    Anulada = 5
End Enum
