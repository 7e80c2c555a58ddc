''' <summary>
''' Shared by the carrier stand-ins (stand-ins for the carriers' outside services): issues a carrier's
''' numbers, keeps the numbers each carrier issued, refuses a void of any other, and builds the label table.
''' </summary>
Friend Class Transportadora
    Private Shared ReadOnly Sequencias As New Dictionary(Of String, Integer)
    Private Shared ReadOnly Emitidos As New HashSet(Of String)

    ''' <summary>
    ''' Registers the waybill at the carrier: its number is the prefix, the waybill's number and the
    ''' carrier's next sequence; it is set on Num_Carta_Porte_Ext before Operacao stores the waybill.
    ''' </summary>
    Friend Shared Function Registar(Nome As String, Prefixo As String, umaCarta_Porte As clsCartas_Porte, Operacao As Action) As String
        Dim Numero As String
        SyncLock Emitidos
            Dim Seguinte = If(Sequencias.ContainsKey(Nome), Sequencias(Nome), 0) + 1
            Sequencias(Nome) = Seguinte
            Numero = Prefixo & umaCarta_Porte.Carta_Porte.ToString("D7") & Seguinte.ToString("D4")
            Emitidos.Add(Nome & ":" & Numero)
        End SyncLock
        umaCarta_Porte.Num_Carta_Porte_Ext = Numero
        Operacao()
        Return Numero
    End Function

    ''' <summary>Voids a number the carrier issued; any other number is refused, as the carrier would.</summary>
    Friend Shared Sub Anular(Nome As String, Numero As String)
        SyncLock Emitidos
            If Not Emitidos.Remove(Nome & ":" & Numero) Then Throw New Exception($"{Nome}: o envio {Numero} não existe.")
        End SyncLock
    End Sub

    ''' <summary>
    ''' One row per package: ID (package number), CartaPorte (the carrier's number with the package's),
    ''' Imagem (the label's text, empty when no label is asked for) and TipoEtiqueta.
    ''' </summary>
    Friend Shared Function Etiquetas(umaCarta_Porte As clsCartas_Porte, Numero As String, Optional Etiqueta As TipoEtiqueta = TipoEtiqueta.Nenhuma) As DataTable
        Dim Tabela As New DataTable
        Tabela.Columns.Add("ID", GetType(Short))
        Tabela.Columns.Add("CartaPorte", GetType(String))
        Tabela.Columns.Add("Imagem", GetType(String))
        Tabela.Columns.Add("TipoEtiqueta", GetType(Byte))
        For Each Pacote In umaCarta_Porte.Pacotes
            Dim NumeroPacote = Numero & Pacote.Id_Pacote.ToString("D3")
            Dim Imagem = If(Etiqueta = TipoEtiqueta.Nenhuma, "", String.Join(vbLf, NumeroPacote, umaCarta_Porte.NomeDestinatario,
                            umaCarta_Porte.CodigoPostalDestinatario & " " & umaCarta_Porte.PaisDestinatario, $"{Pacote.Id_Pacote}/{umaCarta_Porte.Pacotes.Count}"))
            Tabela.Rows.Add(Pacote.Id_Pacote, NumeroPacote, Imagem, CByte(Etiqueta))
        Next
        Return Tabela
    End Function
End Class
