Imports Classes
Imports System.Data.SqlClient

Partial Public Class bllCartas_Porte
    Inherits bllBase

#Region "Estatísticas"

#Region "Estatísticas Diarias"

#End Region

#End Region

#Region "Obter informação"

#Region "Referências externas"

#End Region

#Region "Impressões"
#End Region

#Region "Baixas"

#End Region

#Region "Override Municipios"
#End Region

#Region "Override Freguesias"

#End Region

#Region "Preenchimento Código Postal e Freguesia"

#End Region

#Region "Preenchimento Código Postal remetente"

#End Region

#End Region

#Region "Auto"

#End Region

#Region "Estados"
#End Region

End Class
