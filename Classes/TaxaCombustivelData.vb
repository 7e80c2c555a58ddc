''' <summary>
''' Wraps the single date of a fuel surcharge.
''' </summary>
Public Class TaxaCombustivelData
    Public Property Data As Date
End Class
