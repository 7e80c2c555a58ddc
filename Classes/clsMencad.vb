Public Class clsMencad
End Class
