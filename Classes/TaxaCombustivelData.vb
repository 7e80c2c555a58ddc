Public Class TaxaCombustivelData
End Class
