''' <summary>
''' One file attached to a complaint, by Guid or number; Anexo is nullable, so it may be unset.
''' </summary>
Public Class ReclamacaoAnexo
    Public Property Anexo As Integer?
    Public Property Reclamacao As Guid?
    Public Property Numero As Long
    Public Property Nome As String
    Public Property Caminho As String
    Public Property Operador As String
End Class
