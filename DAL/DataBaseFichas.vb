''' <summary>
''' Shared instance reading the DataBaseFichas table: Ficha fetches the row for one numeric Filial,
''' and Lista returns every row ordered by Filial.
''' </summary>
Public Class DataBaseFichas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New DataBaseFichas

    Public Shared Function GetInstance() As DataBaseFichas
        Return Instancia
    End Function

    Public Function Ficha(Filial As Integer) As DataBaseFicha
        Return FichaDe(Of DataBaseFicha)("SELECT * FROM DataBaseFichas WHERE Filial = @Filial", "Filial", Filial)
    End Function

    Public Function Lista() As List(Of DataBaseFicha)
        Return ListaDe(Of DataBaseFicha)("SELECT * FROM DataBaseFichas ORDER BY Filial")
    End Function

End Class
