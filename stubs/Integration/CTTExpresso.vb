''' <summary>
''' Stand-in for the CTT Expresso carrier service: registers a shipment (numbers it, stores it
''' through Operacao) and returns one row per package.
''' </summary>
Namespace Fornecedores.CTTExpresso
    Public Class CTTExpressoHelper
        Public Shared Function Inserir(umaCarta_Porte As clsCartas_Porte, Operacao As Action) As DataTable
            Return Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("CTT Expresso", "CT", umaCarta_Porte, Operacao))
        End Function
    End Class
End Namespace
