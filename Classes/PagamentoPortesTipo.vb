''' <summary>
''' Who pays shipping, stored as a Short. Names are aliases sharing the values 1, 2 and 3, so
''' ToString may return any alias of a value.
''' </summary>
Public Enum PagamentoPortesTipo As Short
    Pago = 1
    Remetente = 1
    Conta_Alnetro = 1
    Destinatario = 2
    Destinatário = 2
    Terceiros = 3
    Conta_Terceiros = 3
End Enum
