''' <summary>
''' Shared instance that returns every row of the Comerciais table as Comercial objects, sorted by
''' Nome.
''' </summary>
Public Class Comerciais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Comerciais

    Public Shared Function GetInstance() As Comerciais
        Return Instancia
    End Function

    Public Function Lista() As List(Of Comercial)
        Return ListaDe(Of Comercial)("SELECT * FROM Comerciais ORDER BY Nome")
    End Function

End Class
