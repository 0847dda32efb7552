Imports System.Text
Imports Tests.Comun

''' <summary>
''' What the service needs around it, set up once for the test process: its settings in a Mono
''' registry of its own (the shipped values.xml, pointed at this run's ports), the stand-in
''' invoicing service and a local SMTP server.
''' </summary>
Friend Module Entorno
    Public ReadOnly Smtp As New ServidorSmtp()
    Public ReadOnly Facturacion As ServicioFacturacion.Servicio

    Sub New()
        ' The SMTP server is a process of its own: it ends with the tests.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Smtp.Dispose()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Smtp.Dispose()
        Dim puerto = ServidorSmtp.PuertoLibre()
        Facturacion = New ServicioFacturacion.Servicio(puerto, "demo", "secreto")
        Facturacion.Iniciar()
        Dim registro = CarpetaNueva()
        Dim valores = Path.Combine(registro, "LocalMachine", "software", "cfdi 2.0")
        Directory.CreateDirectory(valores)
        File.WriteAllText(Path.Combine(valores, "values.xml"),
            File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registro", "LocalMachine", "software", "cfdi 2.0", "values.xml")) _
                .Replace("127.0.0.1:8095", "127.0.0.1:" & puerto).Replace(">2525<", ">" & Smtp.Puerto & "<"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registro)
        ' Like a fresh install, no download queue saved by an earlier run.
        File.Delete(WinConnector.Core.Descarga.obtenerNombreFichero())
    End Sub

    Public Function CarpetaNueva() As String
        Dim carpeta = Path.Combine(Path.GetTempPath(), "cfdi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' Starts the service as the program does, with its working folders under carpeta.
    ''' </summary>
    Public Function IniciarServicio(carpeta As String) As ServicioWindowsERP
        Environment.SetEnvironmentVariable("CFDI_CARPETA", carpeta)
        Dim servicio As New ServicioWindowsERP()
        servicio.Execute()
        Return servicio
    End Function

    ''' <summary>
    ''' True once the file exists and the service has closed it (it runs in this process, which
    ''' keeps the sharing modes).
    ''' </summary>
    Public Function Listo(ruta As String) As Boolean
        Try
            Using New FileStream(ruta, FileMode.Open, FileAccess.Read, FileShare.None)
            End Using
            Return True
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Function Esperar(condicion As Func(Of Boolean), segundos As Integer) As Boolean
        Dim limite = DateTime.Now.AddSeconds(segundos)
        Do Until condicion()
            If DateTime.Now > limite Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A TXT invoice dated 10/05/2012 10:30; the default template names it
    ''' AAA010101AAA\AAA010101AAA-serie--2012-5-10-10-30-0.
    ''' </summary>
    Public Function Factura(serie As String, total As Decimal, enviarCorreo As Boolean) As String
        Return "|EMISOR|AAA010101AAA|Regimen General|" & vbCrLf &
            "|RECEPTOR|XAXX010101000|Cliente Uno SA|Reforma|10|2|Centro|Monterrey||Monterrey|Nuevo Leon|Mexico|64000|" & vbCrLf &
            "|COMPROBANTE|3.2|" & serie & "|10/05/2012 10:30:00|PAGO EN UNA SOLA EXHIBICION|" & (total / 1.16D).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "|" &
            total.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "|EFECTIVO|INGRESO|MXN|1||16||FAC-" & serie & "||" & enviarCorreo.ToString().ToLower() &
            "|cliente@example.com||||FACTURA||" & vbCrLf &
            "|CONCEPTO|1|PIEZA|SKU-1|Tornillo de acero|" & (total / 1.16D).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "|" &
            (total / 1.16D).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "|IVA|16||||" & vbCrLf
    End Function
End Module
