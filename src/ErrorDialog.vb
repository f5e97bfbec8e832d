''' <summary>
''' Declares the ErrorDialog class; this declaration itself adds no members.
''' </summary>
Public Class ErrorDialog

End Class
