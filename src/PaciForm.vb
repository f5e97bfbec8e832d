''' <summary>
''' Declares the PaciForm class; this declaration itself adds no members.
''' </summary>
Public Class PaciForm

End Class
