''' <summary>
''' Holds no code of its own: the class body declares no members.
''' </summary>
Public Class UserControlProgressBar

End Class
