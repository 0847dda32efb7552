Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' One service started with Execute, as the program does, for all the jobs below.
''' </summary>
Public Class ServicioEnMarcha
    ''' <summary>
    ''' Each fixture instance gets its own folder from CarpetaNueva. Every path the tests build
    ''' through Ruta starts from this folder.
    ''' </summary>
    Public ReadOnly Carpeta As String = CarpetaNueva()
    ''' <summary>
    ''' Field initializers run in declaration order, so Carpeta is already assigned when the service
    ''' is started on it. Moving this line above Carpeta would hand IniciarServicio a Nothing
    ''' folder.
    ''' </summary>
    Public ReadOnly Servicio As ServicioWindowsERP = IniciarServicio(Carpeta)

    ''' <summary>
    ''' Puts Carpeta in front of the given parts. For example, Ruta("XML", "AAA010101AAA") gives
    ''' Carpeta\XML\AAA010101AAA, and Ruta() with no parts gives Carpeta itself.
    ''' </summary>
    Public Function Ruta(ParamArray partes() As String) As String
        Return Path.Combine({Carpeta}.Concat(partes).ToArray())
    End Function

    ''' <summary>
    ''' Overwrites any file of the same name. The target folder has to exist already, because
    ''' File.WriteAllText does not create directories.
    ''' </summary>
    Public Sub Soltar(carpeta As String, nombre As String, contenido As String)
        File.WriteAllText(Ruta(carpeta, nombre), contenido)
    End Sub

    ''' <summary>
    ''' Drops the TXT invoice of the serie into "Para procesar" and returns the stamped XML.
    ''' </summary>
    Public Function Timbrar(serie As String, total As Decimal) As String
        Soltar("Para procesar", serie & ".txt", Factura(serie, total, False))
        ' The expected name is the RFC, the serie and a fixed suffix. For serie "T" it is
        ' AAA010101AAA-T--2012-5-10-10-30-0.xml, so each test uses its own serie to keep its files
        ' apart in the shared folder.
        Dim xml = Ruta("XML", "AAA010101AAA", "AAA010101AAA-" & serie & "--2012-5-10-10-30-0.xml")
        ' If Esperar reports false, the test fails with a message naming the serie.
        Assert.True(Esperar(Function() Listo(xml), 30), "No se timbró " & serie)
        Return xml
    End Function
End Class

''' <summary>
''' Through ICollectionFixture, xUnit creates one ServicioEnMarcha for every class in the "Servicio"
''' collection. Tests in the same collection run one after another, which the stop/start test below
''' depends on.
''' </summary>
<CollectionDefinition("Servicio")>
Public Class ColeccionServicio
    Implements ICollectionFixture(Of ServicioEnMarcha)
End Class

<Collection("Servicio")>
Public Class TrabajosTests
    Private ReadOnly s As ServicioEnMarcha

    ''' <summary>
    ''' xUnit injects the shared fixture here, so every test works on the same running service and
    ''' folder.
    ''' </summary>
    Public Sub New(servicio As ServicioEnMarcha)
        s = servicio
    End Sub

    <Fact>
    Public Sub TxtSeTimbraConSuNombreAddendaPdfYCbb()
        Dim xml = s.Timbrar("T", 1160D)

        Dim nombre = Path.GetFileNameWithoutExtension(xml)
        Assert.Contains("<tfd:TimbreFiscalDigital version=""1.0"" UUID=", File.ReadAllText(xml))
        Assert.False(File.Exists(s.Ruta("Para procesar", "T.txt")))
        ' Takes the first UUID attribute's value from the stamped XML, so the addenda and PDF can
        ' be checked against the same UUID.
        Dim uuid = Regex.Match(File.ReadAllText(xml), "UUID=""([^""]+)""").Groups(1).Value
        Dim addenda = s.Ruta("XML", "AAA010101AAA", nombre & "_addenda.html")
        Dim cbb = s.Ruta("CBB", "AAA010101AAA", nombre & ".png")
        ' Waits for the addenda and the CBB image together in a single predicate.
        Assert.True(Esperar(Function() Listo(addenda) AndAlso Listo(cbb), 30))
        Assert.Contains("/pdf/" & uuid, File.ReadAllText(addenda))
        Assert.True(New FileInfo(cbb).Length >= 10240)
        Dim pdf = s.Ruta("PDF", "AAA010101AAA", nombre & ".pdf")
        Assert.True(Esperar(Function() Listo(pdf), 30))
        Assert.Contains("UUID: " & uuid, File.ReadAllText(pdf))
    End Sub

    <Fact>
    Public Sub Xml33SeTimbraConElNombreDeLaPlantilla()
        ' Removes the cfdi:Complemento block to turn the sample into an unstamped input.
        ' Singleline lets the dot match across newlines, and the greedy .* removes everything from
        ' the first opening tag to the last closing tag.
        Dim cfdi = Regex.Replace(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "cfdi33_timbrado.xml")),
                                 "\s*<cfdi:Complemento>.*</cfdi:Complemento>", "", RegexOptions.Singleline)

        s.Soltar("Para procesar", "factura33.xml", cfdi)

        ' The expected name comes from the data inside the document, not from the dropped name
        ' factura33.xml.
        Dim xml = s.Ruta("XML", "AAA010101AAA", "AAA010101AAA-F-1021-2017-5-4-13-7-9.xml")
        Assert.True(Esperar(Function() Listo(xml), 30))
        Assert.Contains("<tfd:TimbreFiscalDigital Version=""1.1""", File.ReadAllText(xml))
    End Sub

    <Fact>
    Public Sub FacturaRechazadaYExtensionAjenaVanAErroneos()
        ' Replaces only the pipe-delimited emitter RFC, so the rest of the invoice stays valid.
        Dim mala = Factura("X", 1160D, False).Replace("|AAA010101AAA|", "|MAL|")

        s.Soltar("Para procesar", "mala.txt", mala)
        s.Soltar("Para procesar", "nota.doc", "hola")

        Dim reporte = s.Ruta("Erroneos", "mala_ERROR_301.txt")
        ' Waits until all four files exist: the error report and moved invoice for the bad RFC,
        ' and the error note and moved file for the foreign extension.
        Assert.True(Esperar(Function() {reporte, s.Ruta("Erroneos", "mala.txt"), s.Ruta("Erroneos", "nota_error.txt"), s.Ruta("Erroneos", "nota.doc")}.All(AddressOf Listo), 30))
        Assert.Contains("El RFC del emisor esta incorrecto", File.ReadAllText(reporte))
        ' The rejected invoice must arrive in Erroneos with its content unchanged.
        Assert.Equal(mala, File.ReadAllText(s.Ruta("Erroneos", "mala.txt")))
        Assert.Contains("(*.txt|*.xml)", File.ReadAllText(s.Ruta("Erroneos", "nota_error.txt")))
        Assert.Equal("hola", File.ReadAllText(s.Ruta("Erroneos", "nota.doc")))
    End Sub

    <Fact>
    Public Sub CorreoLlevaXmlPdfCbbYElNombreDelReceptor()
        ' Records the message count first, so the wait can detect a new message; Last then treats
        ' the newest message as this invoice's.
        Dim antes = Smtp.Mensajes().Length

        s.Soltar("Para procesar", "M.txt", Factura("M", 1160D, True))

        Assert.True(Esperar(Function() Smtp.Mensajes().Length > antes, 60))
        Dim correo = Smtp.Mensajes().Last()
        Dim nombre = "AAA010101AAA-M--2012-5-10-10-30-0"
        Assert.Contains("To: cliente@example.com", correo)
        Assert.Contains("filename=" & nombre & ".xml", correo)
        Assert.Contains("filename=" & nombre & ".pdf", correo)
        Assert.Contains("filename=" & nombre & ".png", correo)
        Assert.Contains("Estimado Cliente Uno SA", correo)
    End Sub

    <Fact>
    Public Sub CancelacionGuardaAcuseYPdfCancelado()
        Dim xml = s.Timbrar("K", 1160D)

        s.Soltar("Para Cancelar", "K.xml", File.ReadAllText(xml))

        Dim acuse = s.Ruta("Cancelados", "K_CANCELADO.xml")
        Assert.True(Esperar(Function() Listo(acuse), 30))
        Assert.Contains("<EstatusUUID>201</EstatusUUID>", File.ReadAllText(acuse))
        Assert.False(File.Exists(s.Ruta("Para Cancelar", "K.xml")))
        Dim pdf = s.Ruta("Cancelados", "K_CANCELADO.pdf")
        Assert.True(Esperar(Function() Listo(pdf), 30))
        Assert.Contains("Estado: CANCELADO", File.ReadAllText(pdf))
    End Sub

    <Fact>
    Public Sub CancelacionConAceptacionPendienteYRepetida()
        Dim xml = s.Timbrar("P", 11600D)

        s.Soltar("Para Cancelar", "P.xml", File.ReadAllText(xml))
        Assert.True(Esperar(Function() Listo(s.Ruta("Cancelados", "P_EnEsperaAceptacion.xml")), 30))
        ' Drops the same file a second time, after the first request has been answered with
        ' "pending acceptance".
        s.Soltar("Para Cancelar", "P.xml", File.ReadAllText(xml))

        Assert.True(Esperar(Function() Listo(s.Ruta("Cancelados", "P_SolicitudEnviadaNuevamente.xml")), 30))
        ' A repeated request produces a "sent again" reply and must not be treated as an error.
        Assert.False(File.Exists(s.Ruta("Erroneos", "P.xml")))
    End Sub

    <Fact>
    Public Sub EstatusConocidoVaACanceladosYDesconocidoAErroneos()
        Dim xml = s.Timbrar("S", 1160D)

        s.Soltar("Para Consultar", "S.xml", File.ReadAllText(xml))
        ' A minimal comprobante with no stamp, for which the status query should end in Erroneos.
        s.Soltar("Para Consultar", "ajeno.xml", "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" />")

        Dim estatus = s.Ruta("Cancelados", "S_ESTATUS.txt")
        Assert.True(Esperar(Function() Listo(estatus) AndAlso Listo(s.Ruta("Erroneos", "ajeno_ERROR_404.txt")), 30))
        Assert.Contains("estatus emitido", File.ReadAllText(estatus))
        Assert.True(File.Exists(s.Ruta("Cancelados", "S.xml")))
        Assert.True(File.Exists(s.Ruta("Erroneos", "ajeno.xml")))
    End Sub

    <Fact>
    Public Sub PdfDeUnXmlTimbrado()
        Dim xml = s.Timbrar("G", 1160D)
        ' Swaps the XML root for the PDF root and changes the extension, so
        ' Carpeta\XML\AAA010101AAA\x.xml becomes Carpeta\PDF\AAA010101AAA\x.pdf.
        Dim pdf = Path.ChangeExtension(xml.Replace(s.Ruta("XML"), s.Ruta("PDF")), ".pdf")
        Assert.True(Esperar(Function() Listo(pdf), 30))
        ' Deleting the first PDF means the second wait can only pass if the PDF is generated
        ' again.
        File.Delete(pdf)

        s.Soltar("Para Generar PDF", "G.xml", File.ReadAllText(xml))

        Assert.True(Esperar(Function() Listo(pdf), 30))
        Assert.False(File.Exists(s.Ruta("Para Generar PDF", "G.xml")))
    End Sub

    <Fact>
    Public Sub SinServicioEsperaEnPendientesYSeTimbraAlVolver()
        ' Restarting inside Finally keeps later tests in the collection from running without the
        ' service.
        Facturacion.Detener()
        Try
            s.Soltar("Para procesar", "R.txt", Factura("R", 1160D, False))
            Assert.True(Esperar(Function() Listo(s.Ruta("Pendientes", "R.txt")), 30))
        Finally
            Facturacion.Iniciar()
        End Try

        ' This wait gets a larger limit, since the pending file is stamped only after the service
        ' is back.
        Assert.True(Esperar(Function() Listo(s.Ruta("XML", "AAA010101AAA", "AAA010101AAA-R--2012-5-10-10-30-0.xml")), 90))
        Assert.False(File.Exists(s.Ruta("Pendientes", "R.txt")))
    End Sub
End Class
