''' <summary>
''' Stand-in for the Correos carrier service: registers a shipment (numbers it, stores it through
''' Operacao), fills each package's BarCode with its number and returns one row per package.
''' </summary>
Namespace Fornecedores.Correos
    Public Class CorreosHelper
        Public Shared Function Inserir(umaCarta_Porte As clsCartas_Porte, Operacao As Action) As DataTable
            Dim Tabela = Transportadora.Etiquetas(umaCarta_Porte, Transportadora.Registar("Correos", "PQ", umaCarta_Porte, Operacao))
            For i = 0 To Tabela.Rows.Count - 1
                umaCarta_Porte.Pacotes(i).BarCode = CStr(Tabela.Rows(i)("CartaPorte"))
            Next
            Return Tabela
        End Function
    End Class
End Namespace
