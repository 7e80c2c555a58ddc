''' <summary>
''' CTT Expresso accounts and centres, read from the data layer and kept for an hour (per account or centre), as the Envialia and
''' TalnoNix accounts are.
''' </summary>
Public Class CTTExpresso
    Inherits bllBase

    Private Shared ReadOnly Contas As New Dictionary(Of String, Tuple(Of DateTime, Classes.ContaCTTExpresso))(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Centros As New Dictionary(Of String, Tuple(Of DateTime, Classes.CentroCTTExpresso))(StringComparer.OrdinalIgnoreCase)

    Private Shared Function Cach(Of T)(cache As Dictionary(Of String, Tuple(Of DateTime, T)), chave As String, ler As Func(Of String, T)) As T
        SyncLock cache
            Dim registo As Tuple(Of DateTime, T) = Nothing
            If Not cache.TryGetValue(If(chave, ""), registo) OrElse Now > registo.Item1.AddHours(1) Then
                registo = Tuple.Create(Now, ler(chave))
                cache(If(chave, "")) = registo
            End If
            Return registo.Item2
        End SyncLock
    End Function

    ''' <summary>The account Conta, or Nothing when there is none.</summary>
    Public Shared Function FichaCach(Conta As String) As Classes.ContaCTTExpresso
        Return Cach(Contas, Conta, AddressOf DAL.dalCTTExpresso.GetInstance().Ficha)
    End Function

    ''' <summary>The centre Centro, or Nothing when there is none.</summary>
    Public Shared Function FichaCentroCach(Centro As String) As Classes.CentroCTTExpresso
        Return Cach(Centros, Centro, AddressOf DAL.dalCTTExpresso.GetInstance().FichaCentro)
    End Function

End Class
