''' <summary>
''' Warehouse entry of a CartaPorte for a client, with its Volumes count, Peso, Total_Kgs and entry
''' Data.
''' </summary>
Public Class clsEntradasArmazem
    Public Property CartaPorte As String
    Public Property Cliente As String
    Public Property Nome As String
    Public Property Volumes As Integer
    Public Property Peso As Decimal
    Public Property Total_Kgs As Decimal
    Public Property Data As Date
End Class
