''' <summary>
''' One page of a paged result: Pagina, TotalPaginas, TotalRegistos and that page's rows in a
''' DataTable.
''' </summary>
Public Class clsJQLista
    Public Property Pagina As Integer
    Public Property TotalPaginas As Integer
    Public Property TotalRegistos As Integer
    Public Property Linhas As System.Data.DataTable
End Class
