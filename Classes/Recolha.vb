''' <summary>
''' One pickup: Guid and number, client, branch, company, requested date, pickup and delivery
''' addresses, parcels, outside id, booked service and box count, resulting consignment note,
''' courier, route, read flag, operator, notes and date.
''' </summary>
Public Class Recolha
    Public Property ID As Guid
    Public Property Numero As String
    ''' <summary>
    ''' An unset Estado or Tipo is 0, which matches no member of RecolhaEstados or RecolhaTipos.
    ''' </summary>
    Public Property Estado As RecolhaEstados
    Public Property Tipo As RecolhaTipos
    Public Property Cliente As String
    Public Property Filial As String
    Public Property Empresa As String
    Public Property DataRecolhaPedida As Date
    Public Property MoradaRecolha As clsMorada
    Public Property MoradaEntrega As clsMorada
    Public Property Volumes As List(Of RecolhaVolume)
    Public Property RecolhaExt As String
    Public Property ServicoMarcado As String
    Public Property NCaixasMarcadas As Integer
    Public Property Carta_Porte As String
    Public Property Estafeta As String
    Public Property Rota As String
    Public Property Lida As Boolean
    Public Property Operador As String
    Public Property Observacoes As String
    Public Property Data As Date
End Class
