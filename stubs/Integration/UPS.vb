''' <summary>
''' Stand-in for the UPS carrier service: ships a waybill (numbers it from the UPS account and
''' service, stores it through Operacao, returns the package labels) and voids a shipment it issued.
''' </summary>
Namespace Fornecedores.UPS
    Public Class ServiceUPS
        ''' <summary>Synchronous despite the name, as the callers use it.</summary>
        Public Shared Function InsertAsync(umaCarta_Porte As clsCartas_Porte, Conta As String, ServicoExt As String, Operacao As Action, ContaFaturacao As clsContaTerceiros, Etiqueta As TipoEtiqueta, ContaDespesasAlfandegarias As clsContaTerceiros) As DataTable
            Return Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("UPS", "1Z" & Conta & ServicoExt, umaCarta_Porte, Operacao), Etiqueta)
        End Function

        Public Shared Sub Eliminar(NumCartaPorteExt As String)
            Transportadora.Anular("UPS", NumCartaPorteExt)
        End Sub
    End Class
End Namespace
