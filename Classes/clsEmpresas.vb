''' <summary>
''' Company code and name with a Seguimento flag; Ativo starts True on every new instance.
''' </summary>
Public Class clsEmpresas
    Public Property Empresa As String
    Public Property Nome As String
    Public Property Ativo As Boolean = True
    Public Property Seguimento As Boolean
End Class
