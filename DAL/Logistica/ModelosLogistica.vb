Namespace Logistica

    Public Class ModelosLogistica
        Inherits DAL.dalBase

        Private Shared ReadOnly Instancia As New ModelosLogistica

        Public Shared Function GetInstance() As ModelosLogistica
            Return Instancia
        End Function

        ''' <summary>
        ''' Returns file models of one kind only: the enumeration value Tipo is compared with the
        ''' Tipo column, and results come in name order.
        ''' </summary>
        Public Function getModelosEntradaCaixas(Tipo As Classes.Logistica.TiposModelosLogistica) As List(Of Classes.Logistica.LogisticaModeloFicheiro)
            Return ListaDe(Of Classes.Logistica.LogisticaModeloFicheiro)("SELECT * FROM LogisticaModelos WHERE Tipo = @Tipo ORDER BY Nome", "Tipo", Tipo)
        End Function

    End Class

End Namespace
