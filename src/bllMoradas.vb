' Manages address records identified by Guid through dalMoradas. Valida runs before both Inserir
' and Alterar, so an invalid record never reaches the data layer from those paths. Valida also
' changes the record it checks, and callers see the changed object afterwards.
Imports DAL
Imports Classes
Public Class bllMoradas
    Inherits bllBase
    Private Shared adp_aux As DAL.dalMoradas
    ''' <summary>
    ''' Public so callers can check a record in advance; it throws instead of returning False. A
    ''' Nothing record produces only the "Morada inválida" message. In VB a Nothing string compares
    ''' equal to "", so the tests below also catch fields that were never set.
    ''' </summary>
    Public Shared Function Valida(ByVal umMorada As clsMorada) As Boolean
        Dim mensagemErro As String = ""
        If umMorada Is Nothing Then
            mensagemErro &= "Morada inválida." & Environment.NewLine
        Else
            If umMorada.Nome = "" Then mensagemErro &= "Tem de preencher o nome da entidade." & Environment.NewLine
            If umMorada.Morada1 = "" Then mensagemErro &= "Tem de preencher a morada." & Environment.NewLine
            If umMorada.CodigoPostal = "" Then mensagemErro &= "Tem de preencher o código postal." & Environment.NewLine
            If umMorada.Cidade = "" Then mensagemErro &= "Tem de preencher a cidade." & Environment.NewLine
            If umMorada.Pais = "" Then mensagemErro &= "Tem de preencher o país." & Environment.NewLine
            ' The comparison is case-sensitive, unlike in bllEnderecos: for Pais "us" or an empty
            ' Pais, Estado is cleared to "", while only "US" and "CA" require it. The clearing
            ' changes the caller's object even when the Throw below then fires.
            If umMorada.Pais <> "US" AndAlso umMorada.Pais <> "CA" Then
                umMorada.Estado = ""
            Else
                If String.IsNullOrEmpty(umMorada.Estado) Then
                    mensagemErro &= "Tem de escolher o estado." & Environment.NewLine
                End If
            End If
        End If

        If mensagemErro <> "" Then Throw New Exception(mensagemErro)

        Return True
    End Function

    Public Shared Sub Inserir(ByVal umMorada As clsMorada)
        If Valida(umMorada) Then
            adp_aux = dalMoradas.GetInstance
            adp_aux.Inserir(umMorada)
        End If

    End Sub

    Public Shared Sub Eliminar(ByVal Morada As Guid)
        adp_aux = dalMoradas.GetInstance
        adp_aux.Eliminar(Morada)
    End Sub

    Public Shared Sub Alterar(ByVal umMorada As clsMorada)
        If Valida(umMorada) Then
            adp_aux = dalMoradas.GetInstance
            adp_aux.Alterar(umMorada)
        End If
    End Sub

    Public Shared Function Lista() As List(Of clsMorada)
        adp_aux = dalMoradas.GetInstance
        Return adp_aux.Lista()
    End Function

    Public Shared Function Ficha(ByVal Morada As [Guid]) As clsMorada
        adp_aux = dalMoradas.GetInstance
        Return adp_aux.Ficha(Morada)
    End Function

    Public Shared Function TiposMorada() As List(Of TipoMorada)
        Return dalMoradas.GetInstance.TiposMorada
    End Function

End Class
