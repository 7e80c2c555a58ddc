' Wraps data-layer calls for scan records and for waybill requests, and turns a waybill request
' into a waybill object with one package per box. Picagens hands lists to the data layer unchanged
' and returns what it reports. PedidosCartaPorte checks that a request has both a sender and a
' recipient address before a single insert. ConverterPedidoCartaPorte reads from those same two
' addresses without checking them, so callers should validate before converting.
Imports DAL
Imports Classes

Public Class Picagens
    Inherits bllBase

    Shared adp_aux As DAL.Picagens

    ''' <summary>
    ''' Sends the whole list to the data layer in one call and returns its list of scan errors as
    ''' is.
    ''' </summary>
    Public Shared Function Inserir(Lista As List(Of Classes.Picagem)) As List(Of Classes.ErroPicagem)
        Return DAL.Picagens.GetInstance.Inserir(Lista)
    End Function

    ''' <summary>
    ''' Passes the barcodes and the date range to the data layer and returns the string list it
    ''' produces; nothing is filtered here.
    ''' </summary>
    Public Shared Function VerificarBarCodePicagem(ByVal Lista As Generic.List(Of String), ByVal DataInicio As Date, ByVal DataFim As Date) As List(Of String)
        Return DAL.Picagens.GetInstance.VerificarBarCodePicagem(Lista, DataInicio, DataFim)
    End Function


End Class


Public Class PedidosCartaPorte

    ''' <summary>
    ''' Either returns True or throws. The sender address is checked first, so a request missing
    ''' both addresses reports only the sender.
    ''' </summary>
    Public Shared Function Valida(Pedido As PedidoCartaPorte) As Boolean
        Dim sErros As String = ""

        If Pedido.MoradaRemetente Is Nothing Then
            Throw New Exception("Morada do remetente inválida")
        End If

        If Pedido.MoradaDestinatario Is Nothing Then
            Throw New Exception("Morada do destinatário inválida")
        End If

        If sErros <> "" Then
            Throw New Exception(sErros)
        End If

        Return True
    End Function

    Public Shared Sub Inserir(ByVal Lista As List(Of PedidoCartaPorte))

        ' A failing request is reported in a message box with its zero-based position in the list
        ' and the error text, and the loop moves on. No request is removed, so the data layer
        ' receives the complete list.
        Lista.ForEach(Sub(Pedido)
                          Try
                              Valida(Pedido)
                          Catch ex As Exception
                              MsgBox(String.Format("Erro no pedido: {0}{1}{2}", Lista.IndexOf(Pedido), Environment.NewLine, ex.Message))
                          End Try

                      End Sub)

        'O erro é tratado internamente no ciclo
        DAL.PedidosCartaPorte.GetInstance.Inserir(Lista)

    End Sub

    ''' <summary>
    ''' Unlike the list overload, a validation failure here throws to the caller and nothing is
    ''' inserted.
    ''' </summary>
    Public Shared Sub Inserir(ByVal Pedido As PedidoCartaPorte)
        Valida(Pedido)
        DAL.PedidosCartaPorte.GetInstance.Inserir(Pedido)
    End Sub

    Public Shared Function ListaPendentes() As List(Of Classes.PedidoCartaPorte)

        Return DAL.PedidosCartaPorte.GetInstance.ListaPendentes

    End Function

    Public Shared Function ListaPendentesEmErro() As List(Of Classes.PedidoCartaPorte)

        Return DAL.PedidosCartaPorte.GetInstance.ListaPendentesEmErro

    End Function

    Public Shared Sub RegistarErros(Erros As List(Of Classes.PedidoCartaPorte))

        DAL.PedidosCartaPorte.GetInstance.RegistarErros(Erros)

    End Sub

    ''' <summary>
    ''' Returns Nothing for a Nothing request; otherwise it copies the fields into a new waybill
    ''' that starts with an empty package list.
    ''' </summary>
    Public Shared Function ConverterPedidoCartaPorte(umPedido As PedidoCartaPorte) As clsCartas_Porte
        Dim uma_CartaPorte As clsCartas_Porte = Nothing

        If Not umPedido Is Nothing Then

            uma_CartaPorte = New clsCartas_Porte
            uma_CartaPorte.Pacotes = New List(Of Classes.clsCP_Pacotes)

            uma_CartaPorte.CartaPorte = umPedido.CartaPorte
            ' The waybill code is split in two: the last five characters become the number and the
            ' first three the series. For example, XYZ12345 gives series XYZ and number 12345.
            ' CInt throws if those five characters are not numeric.
            uma_CartaPorte.Carta_Porte = CInt(Right(umPedido.CartaPorte, 5))
            uma_CartaPorte.Serie = Left(umPedido.CartaPorte, 3)
            uma_CartaPorte.Utilizador = "casa"

            uma_CartaPorte.Cliente = umPedido.Cliente

            uma_CartaPorte.Servico = umPedido.Servico

            uma_CartaPorte.NomeRemetente = umPedido.MoradaRemetente.Nome
            uma_CartaPorte.De = umPedido.MoradaRemetente.Contacto
            uma_CartaPorte.TelefoneRemetente = umPedido.MoradaRemetente.Telefone
            uma_CartaPorte.Morada1Remetente = umPedido.MoradaRemetente.Morada1
            uma_CartaPorte.Morada2Remetente = umPedido.MoradaRemetente.Morada2
            uma_CartaPorte.PaisRemetente = umPedido.MoradaRemetente.Pais
            uma_CartaPorte.CodigoPostalRemetente = umPedido.MoradaRemetente.CodigoPostal
            uma_CartaPorte.CidadeRemetente = umPedido.MoradaRemetente.Cidade
            uma_CartaPorte.USA_EstadoRemetente = umPedido.MoradaRemetente.Estado
            uma_CartaPorte.EmailRemetente = umPedido.MoradaRemetente.Email
            uma_CartaPorte.PaisRemetente = umPedido.MoradaRemetente.Pais

            uma_CartaPorte.NomeDestinatario = umPedido.MoradaDestinatario.Nome
            uma_CartaPorte.Para = umPedido.MoradaDestinatario.Contacto
            uma_CartaPorte.TelefoneDestinatario = umPedido.MoradaDestinatario.Telefone
            uma_CartaPorte.Morada1Destinatario = umPedido.MoradaDestinatario.Morada1
            uma_CartaPorte.Morada2Destinatario = umPedido.MoradaDestinatario.Morada2
            uma_CartaPorte.PaisDestinatario = umPedido.MoradaDestinatario.Pais
            uma_CartaPorte.CodigoPostalDestinatario = umPedido.MoradaDestinatario.CodigoPostal
            uma_CartaPorte.CidadeDestinatario = umPedido.MoradaDestinatario.Cidade
            uma_CartaPorte.USA_EstadoDestinatario = umPedido.MoradaDestinatario.Estado
            uma_CartaPorte.EmailDestinatario = umPedido.MoradaDestinatario.Email
            uma_CartaPorte.PaisDestinatario = umPedido.MoradaDestinatario.Pais

            uma_CartaPorte.Tipo_Destinatario = "E"c
            ' Cash on delivery is turned on only when the amount is positive, while the amount
            ' itself is copied even when it is zero or negative.
            uma_CartaPorte.Contra_Reembolso = umPedido.COD > 0
            uma_CartaPorte.Valor = umPedido.COD
            uma_CartaPorte.Total_Kgs = umPedido.PesoTotal

            uma_CartaPorte.Total_Pacotes = umPedido.NCaixas
            uma_CartaPorte.ReferenciaCliente = umPedido.Referencia

            uma_CartaPorte.Pedido_Documento = umPedido.DAC
            uma_CartaPorte.Pedido_Documento_Observacoes = umPedido.Observacoes
            uma_CartaPorte.Valor_Mercadoria = umPedido.Valor_Mercadoria
            uma_CartaPorte.Seguro = umPedido.Seguro
            uma_CartaPorte.Tipo_Pacote = umPedido.TipoPacote

            ' Builds one package per box, with ids starting at 1. With NCaixas at 0 the range 0 To
            ' -1 is empty, so no package is built and the weight division never runs with a zero
            ' divisor.
            For indice As Integer = 0 To umPedido.NCaixas - 1
                Dim Pacote As New Classes.clsCP_Pacotes
                Pacote.Id_Pacote = CShort(indice + 1)
                Pacote.Descricao = umPedido.DescricaoVolumes
                ' Dimensions are divided by 100, so a height of 50 is stored as 0.5.
                Pacote.Altura = umPedido.Altura / 100
                Pacote.Comprimento = umPedido.Comprimento / 100
                Pacote.Largura = umPedido.Largura / 100
                ' The total weight is spread evenly across packages: 10 over 4 boxes gives 2.5 per
                ' package.
                Pacote.Peso = umPedido.PesoTotal / umPedido.NCaixas
                Pacote.Tipo_Pacote = umPedido.TipoPacote

                uma_CartaPorte.Pacotes.Add(Pacote)

            Next

        End If

        Return uma_CartaPorte

    End Function

End Class
