''' <summary>
''' Both scripts keep a field of it; nothing is called on it.
''' </summary>
Public Class ObjectsHandler
End Class
