''' <summary>
''' Stand-in for the Ontime carrier service: documents a shipment (numbers it "OT…" and stores it
''' through Operacao).
''' </summary>
Namespace Fornecedores.Ontime
    Public Class DocumentarEnvios
        Public Shared Sub Inserir(umaCarta_Porte As clsCartas_Porte, Operacao As Action)
            Transportadora.Registar("Ontime", "OT", umaCarta_Porte, Operacao)
        End Sub
    End Class
End Namespace
