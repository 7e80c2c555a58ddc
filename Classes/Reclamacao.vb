''' <summary>
''' One complaint on a consignment note, with number, date, description and operator, plus a closed
''' flag, an optional closing date, closing notes and who closed it.
''' </summary>
Public Class Reclamacao
    Public Property ID As Guid
    Public Property Numero As Long
    Public Property Carta_Porte As String
    Public Property Data As Date
    ''' <summary>
    ''' Type and package type each come twice, as a text id and as a loaded object.
    ''' </summary>
    Public Property TipoId As String
    Public Property Tipo As TipoReclamacao
    Public Property TipoEmbalagemId As String
    Public Property TipoEmbalagem As clsTipos_Pacote
    Public Property Descricao As String
    Public Property Operador As String
    Public Property Fechada As Boolean
    Public Property DataFecho As Date?
    Public Property ObservacoesFecho As String
    Public Property OperadorFecho As String
End Class
