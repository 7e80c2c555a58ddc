''' <summary>
''' Base of the BLL classes. It has no members: it only groups them.
''' </summary>
Public MustInherit Class bllBase
End Class
