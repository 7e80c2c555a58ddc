''' <summary>
''' Reads, updates and deletes the package rows of waybills in CP_Pacotes, keyed by Carta_Porte,
''' Serie and Id_Pacote. One instance is built once and GetInstance returns it on every call. Lists
''' come in Id_Pacote order.
''' </summary>
Public Class dalCP_Pacotes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCP_Pacotes

    Public Shared Function GetInstance() As dalCP_Pacotes
        Return Instancia
    End Function

    ''' <summary>
    ''' Natural key of one package, shared by Eliminar, Alterar and Ficha.
    ''' </summary>
    Private Const Chave = "Carta_Porte = @Carta_Porte AND Serie = @Serie AND Id_Pacote = @Id_Pacote"

    ''' <summary>Transacao is kept for the callers' signature: dalBase's EmTransacao gives the transaction.</summary>
    Public Sub Eliminar(Carta_Porte As Integer, Serie As String, Id_Pacote As Short, Transacao As Object)
        Executar("DELETE FROM CP_Pacotes WHERE " & Chave, "Carta_Porte", Carta_Porte, "Serie", Serie, "Id_Pacote", Id_Pacote)
    End Sub

    Public Sub Alterar(umCP_Pacote As clsCP_Pacotes)
        ' The key columns are only matched, never set, so a package keeps its waybill and number.
        ' The new values come from umCP_Pacote.
        Executar("UPDATE CP_Pacotes SET Descricao = @Descricao, Tipo_Pacote = @Tipo_Pacote, Peso = @Peso, PesoV = @PesoV, Altura = @Altura, " &
                 "Largura = @Largura, Comprimento = @Comprimento, BarCode = @BarCode WHERE " & Chave, umCP_Pacote)
    End Sub

    Public Function Lista(Carta_Porte As Integer, Serie As String) As List(Of clsCP_Pacotes)
        Return ListaDe(Of clsCP_Pacotes)("SELECT * FROM CP_Pacotes WHERE Carta_Porte = @Carta_Porte AND Serie = @Serie ORDER BY Id_Pacote", "Carta_Porte", Carta_Porte, "Serie", Serie)
    End Function

    Public Function Ficha(Carta_Porte As Integer, Serie As String, Id_Pacote As Short) As clsCP_Pacotes
        Return FichaDe(Of clsCP_Pacotes)("SELECT * FROM CP_Pacotes WHERE " & Chave, "Carta_Porte", Carta_Porte, "Serie", Serie, "Id_Pacote", Id_Pacote)
    End Function

End Class
