''' <summary>
''' Declares the encDialog class; this declaration itself adds no members.
''' </summary>
Public Class encDialog

End Class
