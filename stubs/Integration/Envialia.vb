''' <summary>
''' Stand-in for the Envialia carrier service: registers a waybill (numbers it "0…", stores it through
''' Operacao, returns one row per package) and deletes a waybill it registered.
''' </summary>
Namespace Fornecedores.Envialia
    Public Class Client
        Public Shared Function Inserir_Carta_Porte(umaCarta_Porte As clsCartas_Porte, Operacao As Action) As DataTable
            Return Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("Envialia", "0", umaCarta_Porte, Operacao))
        End Function

        Public Shared Sub Eliminar(NumCartaPorteExt As String, Agencia As String, CodigoCliente As String)
            Transportadora.Anular("Envialia", NumCartaPorteExt)
        End Sub
    End Class
End Namespace
