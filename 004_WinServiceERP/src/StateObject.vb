''' <summary>
''' Holds a file name together with its text content.
''' </summary>
Class StateObject
    Friend NombreArchivo As String
    Friend Contenido As String
End Class
