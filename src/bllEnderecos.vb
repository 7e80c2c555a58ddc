' Handles client addresses through dalEnderecos and checks input before some operations reach the
' data layer. Inserir runs Validar first, which collects every missing field into one message and
' throws once. The delete methods check their key arguments themselves. Alterar and Inserir_Lista
' skip Validar, so the records they receive go to the data layer unchecked here. The Ficha
' overloads look an address up by ID string, by client and code, or by client and Guid.
Imports DAL
Imports Classes
Public Class bllEnderecos

    Inherits bllBase

    Shared adp_aux As dalEnderecos

    ''' <summary>
    ''' Never returns False: it either throws an Exception whose message lists each missing field on
    ''' its own line, or returns True. For example, an address with empty Cidade and Telefone gives
    ''' a two-line message. A Nothing address raises a NullReferenceException at the first property
    ''' read.
    ''' </summary>
    Private Shared Function Validar(ByVal umEndereco As clsEnderecos) As Boolean
        Dim mensagemErro = ""
        If String.IsNullOrEmpty(umEndereco.Cliente) Then mensagemErro &= "Tem de especificar o nome do utilizador" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.Nome) Then mensagemErro &= "Tem de especificar o nome" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.Morada1) Then mensagemErro &= "Tem de especificar a primeira linha da morada" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.CodigoPostal) Then mensagemErro &= "Tem de especificar o código postal" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.Cidade) Then mensagemErro &= "Tem de especificar a localidade" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.Pais) Then mensagemErro &= "Tem de especificar o país" & Environment.NewLine
        If String.IsNullOrEmpty(umEndereco.Telefone) Then mensagemErro &= "Tem de especificar o telefone" & Environment.NewLine
        ' The state is required only when the country is the United States or Canada. Pais is
        ' lowercased first, so "US", "us" and "Us" all match, and the IsNullOrEmpty test keeps
        ' ToLower from running on Nothing.
        If Not String.IsNullOrEmpty(umEndereco.Pais) AndAlso {"us", "ca"}.Contains(umEndereco.Pais.ToLower) AndAlso String.IsNullOrEmpty(umEndereco.USA_Estado) Then
            mensagemErro &= "Tem de especificar o estado" & Environment.NewLine
        End If

        If Not String.IsNullOrEmpty(mensagemErro) Then Throw New Exception(mensagemErro)
        Return True
    End Function

    Public Shared Sub Inserir(ByVal umEndereco As clsEnderecos)
        If Validar(umEndereco) Then
            adp_aux = dalEnderecos.GetInstance
            ' The second argument is always passed as Nothing.
            adp_aux.Inserir(umEndereco, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' ByRef lets dalEnderecos.Inserir_Lista replace the caller's list reference; the entries are
    ''' not validated here.
    ''' </summary>
    Public Shared Sub Inserir_Lista(ByRef lista As List(Of clsEnderecos), ByVal Username As String)

        adp_aux = dalEnderecos.GetInstance
        adp_aux.Inserir_Lista(lista, Username)

    End Sub

    Public Shared Sub Eliminar(ByVal ID_Endereco As String)

        ' Rejects a Nothing or empty ID before any data call, so this path never sends one to the
        ' data layer.
        If String.IsNullOrEmpty(ID_Endereco) Then Throw New Exception("Tem de especificar o ID do endereço.")
        adp_aux = dalEnderecos.GetInstance
        adp_aux.Eliminar(ID_Endereco)

    End Sub

    ''' <summary>
    ''' Also requires Cliente, then calls the data layer directly without touching adp_aux.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal ID_Endereco As String, ByVal Cliente As String)
        If String.IsNullOrEmpty(ID_Endereco) Then Throw New Exception("Tem de especificar o ID do endereço.")
        If String.IsNullOrEmpty(Cliente) Then Throw New Exception("Tem de especificar o cliente.")
        dalEnderecos.GetInstance.Eliminar(ID_Endereco, Cliente)
    End Sub

    Public Shared Sub Eliminar_Todos(ByVal Username As String)
        If String.IsNullOrEmpty(Username) Then Throw New Exception("Tem de especificar o utilizador.")
        adp_aux = dalEnderecos.GetInstance
        ' Passes Username with Nothing as the second argument; an empty Username has already been
        ' rejected above.
        adp_aux.Eliminar_Todos(Username, Nothing)
    End Sub

    Public Shared Sub Alterar(ByVal umEndereco As clsEnderecos)

        adp_aux = dalEnderecos.GetInstance
        adp_aux.Alterar(umEndereco)

    End Sub

    Public Shared Function Lista(ByVal Cliente As String) As List(Of clsEnderecos)

        adp_aux = dalEnderecos.GetInstance

        Return adp_aux.Lista(Cliente)

    End Function

    Public Shared Function Ficha(ByVal ID_Endereco As String) As clsEnderecos

        adp_aux = dalEnderecos.GetInstance
        Return adp_aux.Ficha(ID_Endereco)
    End Function


    Public Shared Function Ficha(Cliente As String, Codigo As String) As clsEnderecos
        adp_aux = dalEnderecos.GetInstance
        Return adp_aux.Ficha(Cliente, Codigo)
    End Function

    Public Shared Function Ficha(Cliente As String, IDEndereco As System.Guid) As clsEnderecos
        Return dalEnderecos.GetInstance.Ficha(Cliente, IDEndereco)
    End Function

    Public Shared Function VerEnderecoID(ByVal Codigo As String, ByVal Utilizador As String) As String
        Return dalEnderecos.GetInstance.VerEnderecoID(Codigo, Utilizador)
    End Function

End Class
