''' <summary>
''' Entity kind: prospect is 1 and client 2, so an unset value of 0 matches neither.
''' </summary>
Public Enum TiposEntidade
    Prospecto = 1
    Cliente = 2
End Enum
