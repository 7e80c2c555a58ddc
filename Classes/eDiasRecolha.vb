''' <summary>
''' Collection weekdays, numbered 0 for Domingo through 6 for Sabado, which is the same numbering as
''' System.DayOfWeek.
''' </summary>
Public Enum eDiasRecolha
    Domingo = 0
    Segunda = 1
    Terca = 2
    Quarta = 3
    Quinta = 4
    Sexta = 5
    Sabado = 6
End Enum
