Imports Microsoft.Win32
Imports Tests.Comun
Imports WinConnector.Core

''' <summary>
''' Start and stop, each with its own service and working folders. They share the collection of
''' the running service, whose fixture thus starts first: under the test host, the first web
''' service client of the process hides the appSettings from services started after it.
''' </summary>
<Collection("Servicio")>
Public Class InicioTests
    ''' <summary>
    ''' The folders the service must create under its working folder when it starts; each one is
    ''' checked by name.
    ''' </summary>
    Private Shared ReadOnly Carpetas As String() = {"Para procesar", "Erroneos", "Pendientes", "Para Cancelar", "Cancelados",
                                                    "Para Generar PDF", "Para Consultar", "XML", "PDF", "CBB"}

    <Fact>
    Public Sub ArrancaConSusCarpetasYVigilancia()
        Dim carpeta = CarpetaNueva()

        IniciarServicio(carpeta)

        Assert.All(Carpetas, Sub(c) Assert.True(Directory.Exists(Path.Combine(carpeta, c)), c))
        ' A text file that is not a valid query ends up in Erroneos with the _ERROR suffix, which
        ' proves this folder is being watched; Listo also waits until the service has closed the
        ' file.
        File.WriteAllText(Path.Combine(carpeta, "Para Consultar", "nota.txt"), "hola")
        Assert.True(Esperar(Function() Listo(Path.Combine(carpeta, "Erroneos", "nota_ERROR.txt")), 30))
    End Sub

    <Fact>
    Public Sub SinCarpetaParaGenerarPdfVigilaLasDemas()
        Dim carpeta = CarpetaNueva()
        Dim clave = Registry.LocalMachine.OpenSubKey(Configuracion.CLAVE_REGISTRO, True)
        ' Read without expanding, so the value restored afterwards as ExpandString is the same
        ' unexpanded text and later tests in the collection see the original setting.
        Dim carpetaPdf = clave.GetValue(Configuracion.REGISTRO_ARCHIVOS_XML_PDF, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)
        clave.DeleteValue(Configuracion.REGISTRO_ARCHIVOS_XML_PDF)
        Try
            ' The value is put back right after startup, so what follows tests how the started
            ' service behaves without that setting.
            IniciarServicio(carpeta)
        Finally
            clave.SetValue(Configuracion.REGISTRO_ARCHIVOS_XML_PDF, carpetaPdf, RegistryValueKind.ExpandString)
        End Try

        File.WriteAllText(Path.Combine(carpeta, "Para Consultar", "nota.txt"), "hola")
        Assert.True(Esperar(Function() Listo(Path.Combine(carpeta, "Erroneos", "nota_ERROR.txt")), 30))
    End Sub

    <Fact>
    Public Sub ConfiguracionInvalidaSeRegistraYElServicioSeDetiene()
        Dim carpeta = CarpetaNueva()
        Dim bitacora As New StringWriter()
        Dim escucha As New TextWriterTraceListener(bitacora)
        Dim clave = Registry.LocalMachine.OpenSubKey(Configuracion.CLAVE_REGISTRO, True)
        Dim direccion = clave.GetValue(Configuracion.REGISTRO_DIRECCION_SERVICIO)
        ' An address the service cannot use; it is expected to log code 706 and stop.
        clave.SetValue(Configuracion.REGISTRO_DIRECCION_SERVICIO, "sin direccion")
        Trace.Listeners.Add(escucha)
        Try
            IniciarServicio(carpeta)
        Finally
            ' Removed in Finally so the shared trace listeners do not keep collecting output from
            ' later tests.
            Trace.Listeners.Remove(escucha)
            clave.SetValue(Configuracion.REGISTRO_DIRECCION_SERVICIO, direccion)
            ' A new process would start with downloads allowed again.
            Descarga.Detener(False)
        End Try

        Assert.Contains("Código: 706", bitacora.ToString())
        Assert.Contains("Fin del servicio ERP WinConector CFDI", bitacora.ToString())
    End Sub

    <Fact>
    Public Sub ColaDeDescargasSobreviveAlReinicio()
        Using http As New ServidorHttp()
            Dim carpeta = CarpetaNueva()
            Dim pdf = Path.Combine(carpeta, "A-1.pdf")
            Dim servicio = IniciarServicio(CarpetaNueva())
            Descarga.Agregar(http.Direccion & "pdf/A-1", pdf)

            ' Stopping must write the pending download to the queue file, which the next assertion
            ' reads.
            servicio.Stop()

            Assert.Contains(http.Direccion & "pdf/A-1", File.ReadAllText(Descarga.obtenerNombreFichero()))
            ' The PDF is served only after the stop, so the download can only come from the
            ' reloaded queue.
            http.Archivos("/pdf/A-1") = Text.Encoding.ASCII.GetBytes("%PDF-1.4 A-1")
            ' A new process would start with downloads allowed again.
            Descarga.Detener(False)
            IniciarServicio(CarpetaNueva())
            Assert.True(Esperar(Function() Listo(pdf), 30))
            Assert.Equal("%PDF-1.4 A-1", File.ReadAllText(pdf))
            ' Removes the saved queue so later tests start with none, as the module constructor
            ' does.
            File.Delete(Descarga.obtenerNombreFichero())
        End Using
    End Sub
End Class
