''' <summary>
''' Choice of perimeter formula; each formula has two names, sharing the values 1 and 2.
''' </summary>
Public Enum PerimetroFormulasCalculo
    SomaArestas = 1
    HLW = 1
    BicosAmplitudeComprimentos = 2
    HDLW = 2
End Enum
