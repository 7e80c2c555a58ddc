''' <summary>
''' Stand-in for the Alnetro (NAUTI) carrier service: registers a shipment (numbers it, sets the
''' external company and service, stores it through Operacao, returns one row per package) and voids one it issued.
''' </summary>
Namespace Fornecedores.Alnetro
    Public Class Shipment
        Public Shared Function Inserir(umaCarta_Porte As clsCartas_Porte, Operacao As Action, Etiqueta As TipoEtiqueta) As DataTable
            umaCarta_Porte.Empresa_Externa = "NAUTI"
            If String.IsNullOrEmpty(umaCarta_Porte.Servico_Ext) Then umaCarta_Porte.Servico_Ext = umaCarta_Porte.Servico
            Return Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("Alnetro", "NT", umaCarta_Porte, Operacao), Etiqueta)
        End Function

        Public Shared Sub Void(NumCartaPorteExt As String)
            Transportadora.Anular("Alnetro", NumCartaPorteExt)
        End Sub
    End Class
End Namespace
