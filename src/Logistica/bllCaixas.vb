' Business layer for warehouse boxes and packing lists. It validates boxes before they are
' written, passes queries and barcode operations through to the dalCaixas data layer, and builds
' label PDFs through Gerar. ValidaPackingList and Enviar_Email work as a pair: the first fills in
' Picadas on each submitted packing list from stored counts, and the second turns that result into
' an HTML e-mail. The e-mail lists every localizador whose documented and scanned counts differ.
' Every data-layer call fetches the instance again first, so the methods can be called in any
' order.
Imports DAL.Logistica
Imports Classes
Imports Classes.Logistica
Imports TransReports
Namespace Logistica
''' <summary>
''' Business rules for boxes and packing lists. Most methods get the data-layer instance, store it
''' in adp_aux and delegate to it, adding validation or e-mail formatting where needed.
''' </summary>
Public Class bllCaixas
    Inherits BLL.bllBase

    ''' <summary>
    ''' Holds the last data-layer instance fetched. Each method assigns it just before use, so no
    ''' method relies on a value left by an earlier call.
    ''' </summary>
    Private Shared adp_aux As DAL.Logistica.dalCaixas

    ''' <summary>
    ''' Collects one message for each missing field (cliente, localizador, packing list, posição
    ''' logística), so the caller sees all problems at once. It then throws them joined by CRLF. It
    ''' never returns False, so a caller's If check either goes ahead or is stopped by the
    ''' exception.
    ''' </summary>
    Public Shared Function Valida(umCaixa As clsCaixa) As Boolean
        Dim Erro As String = ""

        If String.IsNullOrEmpty(umCaixa.Cliente) Then
            Erro = Erro & "Tem de preencher o código do cliente." + vbCrLf
        End If

        If String.IsNullOrEmpty(umCaixa.Localizador) Then
            Erro = Erro & "Tem de preencher o localizador." + vbCrLf
        End If

        If String.IsNullOrEmpty(umCaixa.PackingList) Then
            Erro = Erro & "Tem de preencher o packinglist." + vbCrLf
        End If

        ' A missing Posicao_Logistica object and an empty code inside it give the same message.
        ' OrElse keeps the second test from reading a Nothing object.
        If umCaixa.Posicao_Logistica Is Nothing OrElse String.IsNullOrEmpty(umCaixa.Posicao_Logistica.Posicao_Logistica) Then
            Erro = Erro & "Tem de preencher a posição logistica." + vbCrLf
        End If

        If Erro <> "" Then Throw New System.Exception(Erro)

        Return True
    End Function

    Public Shared Sub Inserir(ByRef Lista As List(Of clsCaixa))
        ' Every box is validated before the data layer is reached, so one invalid box throws and
        ' no box in the list is inserted.
        Lista.ForEach(Sub(x) Valida(x))
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.Inserir(Lista)
    End Sub

    Public Shared Sub Inserir(umCaixa As clsCaixa)
        If Valida(umCaixa) Then
            adp_aux = DAL.Logistica.dalCaixas.GetInstance()
            adp_aux.Inserir(umCaixa)
        End If
    End Sub

    Public Shared Sub Eliminar(Caixa As System.Guid)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.Eliminar(Caixa)

    End Sub

    Public Shared Sub Eliminar(Lista As List(Of System.Guid))
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.Eliminar(Lista)
    End Sub

    Public Shared Sub Alterar(umCaixa As clsCaixa)

        If bllCaixas.Valida(umCaixa) Then
            adp_aux = DAL.Logistica.dalCaixas.GetInstance()
            adp_aux.Alterar(umCaixa)
        End If

    End Sub

    ''' <summary>
    ''' Both filters default to empty strings, and dalCaixas.Lista decides what an empty filter
    ''' means.
    ''' </summary>
    Public Shared Function Lista(Optional Cliente As String = "", Optional Localizacao As String = "") As List(Of Classes.Logistica.clsCaixa)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.Lista(Cliente, Localizacao)

    End Function

    ''' <summary>
    ''' Reconciles submitted packing lists against stored box counts, matching packing lists
    ''' case-insensitively. Each submitted localizador gets Picadas set to the sum of the stored
    ''' NCaixas for that localizador. Stored localizadores that were not submitted are appended,
    ''' with Picadas taken from storage and NCaixas left at its default. Example: submitted L1 with
    ''' NCaixas 5, against stored L1 entries of 3 and 1 plus L2 with 2, gives L1 Picadas 4 and an
    ''' added L2 with Picadas 2. Packing lists with no stored match are left unchanged, and the
    ''' input list itself is modified and returned.
    ''' </summary>
    Public Shared Function ValidaPackingList(ByVal Cliente As String, ByVal PackingLists As List(Of PackingListCaixas)) As List(Of PackingListCaixas)
        Dim lista As List(Of PackingListCaixas)
        Dim allPackingLists As List(Of String)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        ' Distinct compares case-sensitively, so "PL1" and "pl1" are both sent to the query even
        ' though the matching below ignores case.
        allPackingLists = (From p In PackingLists Select New String(p.PackingList)).Distinct.ToList
        lista = adp_aux.Lista(Cliente, allPackingLists)

        For Each packingListCaixa In PackingLists
            Dim found As PackingListCaixas = (From x As PackingListCaixas In lista Where x.PackingList.ToLower = packingListCaixa.PackingList.ToLower).FirstOrDefault

            If Not found Is Nothing Then
                For Each locMerc In packingListCaixa.Localizadores
                    Dim toRemove = (From x As clsLocalizadorNCaixas In found.Localizadores Where x.Localizador.ToLower() = locMerc.Localizador.ToLower)

                    ' The summed count is parsed into Picadas. No match gives a sum of 0, and a
                    ' sum that does not fit in a Short also leaves Picadas at 0.
                    Short.TryParse(toRemove.Select(Function(x) x.NCaixas).Sum(Function(X) X), locMerc.Picadas)

                    ' Removing the matched entries leaves only the localizadores the caller did
                    ' not submit, which the next loop appends. This changes the list returned by
                    ' the data layer.
                    found.Localizadores.RemoveAll(Function(x) x.Localizador.ToLower() = locMerc.Localizador.ToLower())
                Next

                For Each localizador In found.Localizadores
                    packingListCaixa.Localizadores.Add(New clsLocalizadorNCaixas() With {.Localizador = localizador.Localizador, .Picadas = localizador.NCaixas})
                Next
            End If
        Next

        Return PackingLists

    End Function

    Public Shared Function getClienteLocalizadores(Optional ByVal Cliente As String = "", Optional ByVal Saidas As Boolean = False) As List(Of String)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.getClienteLocalizadores(Cliente, Saidas)

    End Function

    Public Shared Function getClientePedidos(Optional Cliente As String = "", Optional Saidas As Boolean = False) As List(Of String)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.getClientePedidos(Cliente, Saidas)

    End Function

    Public Shared Function getClientePackingLists(Optional Cliente As String = "", Optional Saidas As Boolean = False) As List(Of String)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.getClientePackingLists(Cliente, Saidas)

    End Function

    Public Shared Function getClientePackingListEntradaCaixas(ByVal Cliente As String) As List(Of String)
        Return DAL.Logistica.dalCaixas.GetInstance().getClientePackingListEntradaCaixas(Cliente)

    End Function

    Public Shared Function getClientesLocalizadorCaixas(Optional Cliente As String = "", Optional Localizacao As String = "", Optional PedidoCliente As String = "", Optional PackingList As String = "", Optional Saidas As Boolean = False, Optional DataInicio As Date? = Nothing, Optional DataFim As DateTime? = Nothing, Optional Pesquisa As String = Nothing) As List(Of clsClienteLocalizadores)

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.getClientesLocalizadorCaixas(Cliente, Localizacao, PedidoCliente, PackingList, Saidas, DataInicio, DataFim, Pesquisa)

    End Function

    Public Shared Function Ficha(Caixa As System.Guid) As clsCaixa

        adp_aux = DAL.Logistica.dalCaixas.GetInstance()

        Return adp_aux.Ficha(Caixa)

    End Function

    Public Shared Function Etiquetas(ByVal Dados As List(Of clsCaixa)) As EtiquetaPDFReturn

        Return Gerar.GerarEtiquetaLogisticaPDF(Dados)

    End Function

    Public Shared Function EtiquetasLogisticaPackingListPDF(ByVal PackingList As String) As EtiquetaPDFReturn

        ' Loads the packing list's box entries from the data layer and passes them to Gerar.
        ' EtiquetasEntradaCaixas, by contrast, gives Gerar only the packing list code.
        Return Gerar.GerarEtiquetaLogisticaPackingListPDF(DAL.Logistica.dalCaixas.GetInstance.getPackingListaEntradaCaixas(PackingList))

    End Function

    Public Shared Function EtiquetasEntradaCaixas(ByVal Packinglist As String) As Classes.EtiquetaPDFReturn
        Return Gerar.GerarEtiquetaEntradaCaixaPDF(Packinglist)
    End Function

    Public Shared Sub RegistarPosicaoLogistica(ByVal Barcode As String, ByVal PosicaoLogistica As String)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.RegistarPosicaoLogistica(Barcode, PosicaoLogistica)
    End Sub

    Public Shared Sub PicarCaixa(ByVal Barcode As String)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.PicarCaixa(Barcode)
    End Sub

    Public Shared Sub InserirCaixaBarcode(ByVal PackingList As String, ByVal PosicaoLogistica As String, ByVal Barcode As String)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.InserirCaixaBarcode(PackingList, PosicaoLogistica, Barcode)
    End Sub

    Public Shared Function PedidoClienteCaixas(ByVal Cliente As String, ByVal PedidoCliente As String) As List(Of clsLocalizadorNCaixas)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        Return adp_aux.PedidoClienteCaixas(Cliente, PedidoCliente)
    End Function

    Public Shared Sub FinalizarPackingList(ByVal PackingList As String, ByVal Barcode As String)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.FinalizarPackingList(PackingList, Barcode)
    End Sub

    Public Shared Function getPackingListNotSend(ByVal Cliente As String) As List(Of PackingListBarcodes)
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        Return adp_aux.getPackingListNotSend(Cliente)
    End Function

    Public Shared Sub setPackingListsSendData(ByVal Cliente As String, ByVal PackingLists As List(Of String))
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.setPackingListsSendData(Cliente, PackingLists)
    End Sub

    Public Shared Sub saveBarcodePedidoCliente(ByVal Cliente As String, ByVal BarCodesPedidosCliente As List(Of BarCodePedidoCliente))
        adp_aux = DAL.Logistica.dalCaixas.GetInstance()
        adp_aux.saveBarcodePedidoCliente(Cliente, BarCodesPedidosCliente)
    End Sub

    ''' <summary>
    ''' Sends one e-mail summarising a reconciliation such as the output of ValidaPackingList. Each
    ''' packing list gets a table that lists only localizadores whose NCaixas (Documentadas) differ
    ''' from Picadas, with the difference NCaixas minus Picadas. A packing list with no differences
    ''' gets a single row saying so. Recipients come from the client's EmailsValidacaoPackingList,
    ''' split on semicolons.
    ''' </summary>
    Public Shared Sub Enviar_Email(Cliente As String, PackingList As List(Of PackingListCaixas), emailUtilizador As String, Operador As String)
        Dim sCorpo As String
        Dim UmEmail As Classes.Email
        Dim UmCliente As Classes.clsUtilizadores
        Dim contador As Integer = 1
        Dim temDivergencias As Boolean = False

        UmCliente = BLL.bllUtilizadores.Ficha(Cliente)

        ' An unknown client stops the method before any e-mail body is built.
        If UmCliente Is Nothing Then Throw New Exception("O cliente não foi encontrado")

        sCorpo = ""

        For Each umPackingList In PackingList
            ' Reset for each packing list, so the "no divergences" row reflects only this table.
            temDivergencias = False
            sCorpo = sCorpo & "<br />"

            ' The style block and header row are repeated for each packing list, each in its own
            ' table.
            sCorpo = sCorpo & "<style>table, td, th{border:1px solid black; border-spacing:0;border-collapse:collapse;}th{background-color:blue;color:white;}</style>"
            sCorpo = sCorpo & "<table><tr>"
            sCorpo = sCorpo & "<th style=" & Chr(34) & "width:100px" & Chr(34) & ">" & "Packinglist" & "</th>"
            sCorpo = sCorpo & "<th style=" & Chr(34) & "width:100px" & Chr(34) & ">" & "Localizador" & "</th>"
            sCorpo = sCorpo & "<th style=" & Chr(34) & "width:80px" & Chr(34) & ">" & "Documentadas" & "</th>"
            sCorpo = sCorpo & "<th style=" & Chr(34) & "width:80px" & Chr(34) & ">" & "Picadas" & "</th>"
            sCorpo = sCorpo & "<th style=" & Chr(34) & "width:50px" & Chr(34) & ">" & "<>" & "</th>"
            sCorpo = sCorpo & "</tr>"

            For Each locMerc In umPackingList.Localizadores
                If locMerc.NCaixas <> locMerc.Picadas Then
                    ' contador runs across all tables, so row shading alternates over the whole
                    ' e-mail. It starts at 1, so the first row is grey (#EAEAEA) and every
                    ' even-numbered row is plain.
                    sCorpo = sCorpo & "<tr " & IIf(contador Mod 2 = 0, "", " style=" & Chr(34) & "background-color: #EAEAEA" & Chr(34) & " ") & ">"
                    sCorpo = sCorpo & "<td>" & umPackingList.PackingList & "</td>"
                    sCorpo = sCorpo & "<td>" & locMerc.Localizador & "</td>"
                    sCorpo = sCorpo & "<td>" & locMerc.NCaixas & "</td>"
                    sCorpo = sCorpo & "<td>" & locMerc.Picadas & "</td>"
                    ' A positive value means fewer boxes were scanned than documented; for
                    ' example, 5 documented and 4 scanned shows 1.
                    sCorpo = sCorpo & "<td>" & locMerc.NCaixas - locMerc.Picadas & "</td>"
                    sCorpo = sCorpo & "</tr>"
                    temDivergencias = True
                    contador = contador + 1
                End If
            Next

            If Not temDivergencias Then
                sCorpo = sCorpo & "<tr " & IIf(contador Mod 2 = 0, "", " style=" & Chr(34) & "background-color: #EAEAEA" & Chr(34) & " ") & ">"
                sCorpo = sCorpo & "<td>" & umPackingList.PackingList & "</td>"
                sCorpo = sCorpo & "<td colspan=" & Chr(34) & "4" & Chr(34) & ">" & "Não foram encontradas divergências." & "</td>"
                sCorpo = sCorpo & "</tr>"
                contador = contador + 1
            End If

            sCorpo = sCorpo & "</table>"
        Next

        UmEmail = New Classes.Email()
        UmEmail.Assunto = "Validação de entrada de mercadoria"
        UmEmail.Texto = sCorpo
        UmEmail.Operador = Operador

        UmEmail.ToList = UmCliente.EmailsValidacaoPackingList.Split(";").ToList()

        ' When a user address is given, it is added to ToList next to the client's addresses.
        If Not String.IsNullOrEmpty(emailUtilizador) Then
            UmEmail.CCList = New List(Of String)
            UmEmail.ToList.Add(emailUtilizador)
        End If

        Emails.Enviar(UmEmail)

    End Sub

    Public Shared Function LocalizadorPosicoes(ByVal Cliente As String, ByVal Localizador As String) As List(Of clsPosicao_Logistica)
        Return DAL.Logistica.dalCaixas.GetInstance().LocalizadorPosicoes(Cliente, Localizador)

    End Function

    Public Shared Function CaixaLocalizadorPosicoes(ByVal Barcode As String) As List(Of clsPosicao_Logistica)
        Return DAL.Logistica.dalCaixas.GetInstance().CaixaLocalizadorPosicoes(Barcode)
    End Function

    Public Shared Function InserirEntradaCaixas(ByVal Entrada As EntradaCaixas) As List(Of EntradaCaixaErro)
        Return DAL.Logistica.dalCaixas.GetInstance().InserirEntradaCaixas(Entrada)
    End Function

    Public Shared Function CriarPackingListCaixas(ByVal Cliente As String) As String
        Return DAL.Logistica.dalCaixas.GetInstance().CriarPackingListCaixas(Cliente)
    End Function

    ''' <summary>
    ''' Returns the data layer's DataTable as it is, with no further shaping here.
    ''' </summary>
    Public Shared Function getEntradaStocksReport(ByVal PickingList As String) As System.Data.DataTable

        Return DAL.Logistica.dalCaixas.GetInstance().getEntradaStockReportDados(PickingList)

    End Function
End Class
End Namespace
