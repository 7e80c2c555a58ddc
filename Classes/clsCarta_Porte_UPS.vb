''' <summary>
''' Carta porte as sent to an outside carrier: both the Serie/carta_porte pair and the CartaPorte
''' text, the external number and service, the date, and its clsCP_Pacotes packages.
''' </summary>
Public Class clsCarta_Porte_UPS
    Public Property ID As String
    Public Property Serie As String
    Public Property carta_porte As Integer
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Num_Carta_Porte_Ext As String
    Public Property Servico_Ext As String
    Public Property Data As Date
    Public Property Pacotes As List(Of clsCP_Pacotes)
End Class
