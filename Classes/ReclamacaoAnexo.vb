Public Class ReclamacaoAnexo
End Class
