''' <summary>An entity's price table for one service; Cliente holds the entity's code.</summary>
Public Class EntidadeServicoPrecos
    Inherits ClienteServicoPrecos
End Class
