''' <summary>
''' Base of the BLL classes. None of its members is used: it only groups them.
''' </summary>
Public MustInherit Class bllBase
End Class
