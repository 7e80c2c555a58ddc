''' <summary>
''' CTT Expresso accounts and centres, read from the data layer and kept for an hour, as the Envialia and TalnoNix accounts are.
''' </summary>
Public Class CTTExpresso
    Inherits bllBase

    Private Shared ContasUltimaAtualizacao As DateTime
    Private Shared Contas As List(Of Classes.ContaCTTExpresso) = Nothing
    Private Shared CentrosUltimaAtualizacao As DateTime
    Private Shared Centros As List(Of Classes.CentroCTTExpresso) = Nothing

    ''' <summary>The account Conta, or Nothing when there is none.</summary>
    Public Shared Function FichaCach(Conta As String) As Classes.ContaCTTExpresso
        If Contas Is Nothing OrElse Now > ContasUltimaAtualizacao.AddHours(1) Then
            Contas = DAL.dalCTTExpresso.GetInstance.Lista()
            ContasUltimaAtualizacao = Now
        End If
        Return Contas.FirstOrDefault(Function(x) String.Equals(x.Conta, Conta, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The centre Centro, or Nothing when there is none.</summary>
    Public Shared Function FichaCentroCach(Centro As String) As Classes.CentroCTTExpresso
        If Centros Is Nothing OrElse Now > CentrosUltimaAtualizacao.AddHours(1) Then
            Centros = DAL.dalCTTExpresso.GetInstance.ListaCentros()
            CentrosUltimaAtualizacao = Now
        End If
        Return Centros.FirstOrDefault(Function(x) String.Equals(x.Centro, Centro, StringComparison.OrdinalIgnoreCase))
    End Function

End Class
