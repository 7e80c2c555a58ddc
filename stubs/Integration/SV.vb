''' <summary>
''' Stand-in for the SV carrier service: documents a shipment (numbers it "SV…" and stores it
''' through Operacao).
''' </summary>
Namespace Fornecedores.SV
    Public Class DocumentarEnvios
        Public Shared Sub Inserir(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
            Transportadora.Registar("SV", "SV", umaCarta_Porte, Operacao)
        End Sub
    End Class
End Namespace
