''' <summary>
''' Declares the Realtime class; this declaration itself adds no members.
''' </summary>
Public Class Realtime

End Class
