''' <summary>
''' Stand-in for the Tipsa carrier service: registers a waybill (numbers it "06…", stores it through
''' Operacao, returns one row per package) and deletes a waybill it registered.
''' </summary>
Namespace Fornecedores.Tipsa
    Public Class Client
        Public Shared Function Inserir_Carta_Porte(umaCarta_Porte As clsCartas_Porte, Operacao As Action) As DataTable
            Return Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("Tipsa", "06", umaCarta_Porte, Operacao))
        End Function

        Public Shared Sub Eliminar(NumCartaPorteExt As String, Agencia As String, CodigoCliente As String)
            Transportadora.Anular("Tipsa", NumCartaPorteExt)
        End Sub
    End Class
End Namespace
