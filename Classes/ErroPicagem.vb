Public Class ErroPicagem
End Class
