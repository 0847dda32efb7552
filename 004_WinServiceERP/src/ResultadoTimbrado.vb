' Writes a result to disk under the shared base name NombreArchivo. GuardarXML writes text and
' GuardarPDF writes bytes, each through a CombinarArchivo overload that joins the folder with
' NombreArchivo plus the extension and returns the full path. NombreArchivo must be set before
' either call.
Imports System.IO.Path
Imports System.IO
Class ResultadoTimbrado
    Const EXTENSION_XML As String = ".xml"
    Const EXTENSION_PDF As String = ".pdf"

    Public Property NombreArchivo As String

    Public Function GuardarXML(ByVal contenido As String, ByVal carpetaXML As String) As String
        Dim rutaXMLRecibido As String
        'Guardar el archivo xml en la carpeta
        rutaXMLRecibido = CombinarArchivo(carpetaXML, EXTENSION_XML, contenido)
        Return rutaXMLRecibido

    End Function

    Private Function CombinarArchivo(
    ByVal carpetaDestino As String,
    ByVal extension As String,
    ByVal contenidoArchivo As String) As String

        Dim nombreCompleto As String
        ' Example: folder X, NombreArchivo F1 and ".xml" give X\F1.xml; WriteAllText replaces any
        ' existing file there.
        nombreCompleto = Combine(carpetaDestino, Me.NombreArchivo & extension)

        File.WriteAllText(nombreCompleto, contenidoArchivo)

        Return nombreCompleto
    End Function

    Public Function GuardarPDF(ByVal contenido As Byte(), ByVal carpetaPDF As String) As String
        Dim rutaPDFGenerado As String
        'Guardar el archivo xml en la carpeta
        rutaPDFGenerado = CombinarArchivo(carpetaPDF, EXTENSION_PDF, contenido)
        Return rutaPDFGenerado

    End Function

    Private Function CombinarArchivo(
                ByVal carpetaDestino As String,
                ByVal extension As String,
                ByVal contenidoArchivo As Byte()) As String

        Dim nombreCompleto As String
        ' Same path rule as the text overload; WriteAllBytes also replaces an existing file.
        nombreCompleto = Combine(carpetaDestino, Me.NombreArchivo & extension)

        File.WriteAllBytes(nombreCompleto, contenidoArchivo)

        Return nombreCompleto
    End Function
End Class
