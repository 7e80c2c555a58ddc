' Passes scan-session operations to the data layer and builds the session printout. Sessions,
' single scans, scan batches, boxes and errors are inserted through it, sessions are listed,
' fetched and closed, and waybills are removed from a session. Imprimir chooses the kind of
' printout by company code.
Imports DAL
Imports TransReports
Public Class SessoesPicagem
    Inherits bllBase

    Shared adp_aux As DAL.SessoesPicagem

    Public Shared Sub Inserir(ByVal umaSesso As Classes.SessaoPicagem)
        adp_aux = DAL.SessoesPicagem.GetInstance
        adp_aux.Inserir(umaSesso)
    End Sub

    Public Shared Sub InserirLeitura(ByVal umaLeitura As Classes.Picagem)
        adp_aux = DAL.SessoesPicagem.GetInstance
        adp_aux.InserirLeitura(umaLeitura)
    End Sub

    ''' <summary>
    ''' Returns the data layer's list of errors for the batch of scans, unlike InserirLeitura, which
    ''' returns nothing.
    ''' </summary>
    Public Shared Function InserirLeituras(leituras As List(Of Classes.Picagem)) As List(Of Classes.ErroPicagem)
        Return DAL.SessoesPicagem.GetInstance.InserirLeituras(leituras)
    End Function

    ''' <summary>
    ''' InserirCaixa and InserirErro are instance methods, so callers need a SessoesPicagem object,
    ''' though both still write the shared adp_aux field.
    ''' </summary>
    Public Sub InserirCaixa(ByVal umaCaixa As Classes.SessaoPicagemCaixa)
        adp_aux = DAL.SessoesPicagem.GetInstance
        adp_aux.InserirCaixa(umaCaixa)
    End Sub

    Public Sub InserirErro(ByVal umErro As Classes.SessaoPicagemErro)
        adp_aux = DAL.SessoesPicagem.GetInstance
        adp_aux.InserirErro(umErro)
    End Sub

    Public Shared Function Ficha(ByVal Sessao As String) As Classes.SessaoPicagem
        Return DAL.SessoesPicagem.GetInstance.Ficha(Sessao)
    End Function

    Public Shared Function Lista(Empresa As String, Filial As String) As List(Of Classes.SessaoPicagem)
        Return DAL.SessoesPicagem.GetInstance.Lista(Empresa, Filial)
    End Function

    Public Shared Function Lista(Empresa As String, Dia As Date?, Filial As String) As List(Of Classes.SessaoPicagem)
        Return DAL.SessoesPicagem.GetInstance.Lista(Empresa, Dia, Filial)
    End Function

    Public Shared Sub Fechar(Sessao As String)
        DAL.SessoesPicagem.GetInstance.Fechar(Sessao)
    End Sub

    ''' <summary>
    ''' Needs a non-Nothing Empresa, since ToUpper is called on it. CTTEX in any letter case, such
    ''' as cttex, gets the CTT closing printout, which can hold several documents. Any other company
    ''' gets one session printout wrapped in a one-element list.
    ''' </summary>
    Public Shared Function Imprimir(ByVal umaSessao As Classes.SessaoPicagem, ByVal umaFilial As Classes.Filial) As List(Of Classes.EtiquetaPDFReturn)
        If umaSessao.Empresa.ToUpper = "CTTEX" Then
            ' Copies only the name, first address line, postal code, city, phone and email of the
            ' branch and of its centre into new addresses; all other fields stay at their
            ' defaults.
            Dim FilialAux As New Classes.clsMorada
            FilialAux.Nome = umaFilial.Morada.Nome
            FilialAux.Morada1 = umaFilial.Morada.Morada1
            FilialAux.CodigoPostal = umaFilial.Morada.CodigoPostal
            FilialAux.Cidade = umaFilial.Morada.Cidade
            FilialAux.Telefone = umaFilial.Morada.Telefone
            FilialAux.Email = umaFilial.Morada.Email

            Dim FilialMudancaLinhaAux As New Classes.clsMorada
            FilialMudancaLinhaAux.Nome = umaFilial.Centro.Nome
            FilialMudancaLinhaAux.Morada1 = umaFilial.Centro.Morada1
            FilialMudancaLinhaAux.CodigoPostal = umaFilial.Centro.CodigoPostal
            FilialMudancaLinhaAux.Cidade = umaFilial.Centro.Cidade
            FilialMudancaLinhaAux.Telefone = umaFilial.Centro.Telefone
            FilialMudancaLinhaAux.Email = umaFilial.Centro.Email

            Return Gerar.GerarCTTFecho(umaSessao, FilialAux, FilialMudancaLinhaAux)
        Else
            Dim Lista As New List(Of Classes.EtiquetaPDFReturn)
            Lista.Add(Gerar.ImprimirSessao(umaSessao))
            Return Lista
        End If
    End Function

    Public Shared Sub EliminarCartaPorte(ByVal SessaoPicagem As String, ByVal CartaPorte As String, ByVal Operador As String)
        DAL.SessoesPicagem.GetInstance.EliminarCartaPorte(SessaoPicagem, CartaPorte, Operador)
    End Sub

End Class
