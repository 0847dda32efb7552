' Runs a Windows service that watches folders and exchanges their files with a remote CFDI web
' service. ObtenerConfiguracion verifies the configuration, ensures the working folders exist and
' starts folder monitors whose ArchivoLiberado events call EnviarArchivo,
' EnviarArchivoCancelacion, ConsultaEstatus and EnviarArchivoPDF. Results land in the XML, PDF,
' CBB, cancelled or error folders. Files that cannot reach the service go to the pending folder,
' and a timer with growing waits moves them back for another try. PDF links go on the shared
' Descarga queue, which a second timer drains on its own thread and OnStop saves.
Imports System.IO.MemoryStream
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Mail
Imports System.Net.WebClient
Imports System.Threading
Imports System.Xml
Imports WinConnector
Imports WinConnector.Core
Imports CFD
Imports System.Configuration

Public Class ServicioWindowsERP
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Monitor of CarpetaParaProcesar; its Archivo property names the released file that
    ''' EnviarArchivo reads.
    ''' </summary>
    Private WithEvents _controlador As Core.MonitoreoCarpeta
    ''' <summary>
    ''' Monitor of CarpetaParaCancelar; both EnviarArchivoCancelacion and RequiereAceptacion read
    ''' its Archivo.
    ''' </summary>
    Private WithEvents _controladorCancelacion As Core.MonitoreoCarpeta
    ''' <summary>
    ''' Monitor of CarpetaParaConsultar, feeding ConsultaEstatus.
    ''' </summary>
    Private WithEvents _controladorConsulta As Core.MonitoreoCarpeta
    ''' <summary>
    ''' Replaced on each ObtenerConfiguracion call; every handler reads folders, credentials and the
    ''' service address from it.
    ''' </summary>
    Private _configuracion As Core.Configuracion
    ''' <summary>
    ''' Resend timer: first fires after 5 seconds, is stopped while a resend pass runs, and is
    ''' restarted by IniciarProcesoReenvio after a connection failure.
    ''' </summary>
    Private WithEvents _temporizador As Timers.Timer
    ''' <summary>
    ''' Fires IniciarDescarga every TiempoDescarga seconds, or every 60 seconds when that value is
    ''' not positive.
    ''' </summary>
    Private WithEvents _temp_download As Timers.Timer
    ''' <summary>
    ''' Exponent of the resend back-off: each pass adds 2^n seconds to the interval and then
    ''' increments n; it is reset to 1 once the pending folder is empty.
    ''' </summary>
    Private _intentoReenvioPendiente As Integer = 1
    Private WithEvents _download As Descarga
    ''' <summary>
    ''' Only created when CarpetaParaGenerarPDF is set, and its handlers are wired only then.
    ''' </summary>
    Private WithEvents _controladorPDF As Core.MonitoreoCarpeta

    ''' <summary>
    ''' Service entry: registers the event source if needed, loads the saved download queue, reads
    ''' the configuration and starts two timers. Example: TiempoDescarga 30 gives a 30000 ms
    ''' download period, while 0 or a negative value falls back to 60000 ms.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        'Cuando el servicio inicia, revisa si existe el log de eventos
        If Not EventLog.SourceExists("CFDI WinConector ERP") Then
            ' The source name doubles as the log name, so entries land in a log of that name; the
            ' existence check is needed because a source can only be created once.
            EventLog.CreateEventSource("CFDI WinConector ERP", "CFDI WinConector ERP")
        End If
        'Escribe los primeros registros de la bitacora
        Trace.WriteLine(DateTime.Now.ToString())
        Trace.WriteLine("Inicio del servicio ERP WinConector CFDI")
        Trace.WriteLine(String.Empty)
        ' Loads the download queue that OnStop persists with Guardar, before the timers that add
        ' to and drain it exist.
        Descarga.Cargar()
        Trace.WriteLine("Finalizando carga")
        'Si existe, agrega la configuración del archivo app.config
        _configuracion = New Core.Configuracion
        Dim timerSegundos As Integer
        If (_configuracion.TiempoDescarga > 0) Then
            timerSegundos = _configuracion.TiempoDescarga * 1000
        Else
            timerSegundos = 60000
        End If

        ' Verifies configuration, creates folders and starts the monitors; on any failure it logs
        ' and stops the service.
        ObtenerConfiguracion()
        ' The first resend check runs after 5 seconds; an empty pending folder then leaves this
        ' timer stopped until IniciarProcesoReenvio restarts it.
        _temporizador = New System.Timers.Timer(5000)
        _temporizador.Enabled = True

        _temp_download = New System.Timers.Timer(timerSegundos)
        _temp_download.Enabled = True

        ' Each download tick may start a thread on Descarga.Descargar; the lambda ignores the
        ' event arguments.
        AddHandler _temp_download.Elapsed,
            Sub(o, args_)
                IniciarDescarga()
            End Sub
        AddHandler _temporizador.Elapsed, AddressOf ReenviarArchivosParaProcesar
    End Sub

    ''' <summary>
    ''' Runs the same startup as OnStart without the service host. Here ObtenerConfiguracion runs
    ''' first, so TiempoDescarga comes from the verified configuration, and the number of queued
    ''' downloads is traced once the queue is loaded.
    ''' </summary>
    Public Sub Execute()
        'Cuando el servicio inicia, revisa si existe el log de eventos
        If Not EventLog.SourceExists("CFDI WinConector ERP") Then
            EventLog.CreateEventSource("CFDI WinConector ERP", "CFDI WinConector ERP")
        End If
        'Escribe los primeros registros de la bitacora
        Trace.WriteLine(DateTime.Now.ToString())
        Trace.WriteLine("Inicio del servicio ERP WinConector CFDI v2.0")
        Trace.WriteLine(String.Empty)
        'Si existe, agrega la configuración del archivo app.config
        Dim timerSegundos As Integer
        ' Must come before the TiempoDescarga read below, because _configuracion is only assigned
        ' inside this call.
        ObtenerConfiguracion()
        Descarga.Cargar()
        If (_configuracion.TiempoDescarga > 0) Then
            timerSegundos = _configuracion.TiempoDescarga * 1000
        Else
            timerSegundos = 60000
        End If
        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & Descarga.Contador.ToString & " archivos disponibles para descarga.")
        _temporizador = New System.Timers.Timer(5000)
        _temporizador.Enabled = True

        _temp_download = New System.Timers.Timer(timerSegundos)
        _temp_download.Enabled = True

        AddHandler _temp_download.Elapsed,
            Sub(o, args_)
                IniciarDescarga()
            End Sub
        AddHandler _temporizador.Elapsed, AddressOf ReenviarArchivosParaProcesar
    End Sub

    ''' <summary>
    ''' Stops downloads and persists the download queue so the next start can reload it; a failure
    ''' while stopping or saving is only traced and does not block shutdown.
    ''' </summary>
    Protected Overrides Sub OnStop()
        _temporizador = Nothing

        Try
            Descarga.Detener(True)

            Descarga.Guardar()
            Trace.WriteLine("Archivo serializado: " & Descarga.obtenerNombreFichero())

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

        Trace.WriteLine(DateTime.Now.ToString())
        Trace.WriteLine("Fin del servicio ERP WinConector CFDI")
        Trace.WriteLine(String.Empty)
    End Sub

    'Setup De la carpeta de trabajo del sistema
    Private Sub RevisarCarpetas()
        Dim error_ As ConectorException = Nothing

        If Not Directory.Exists(_configuracion.CarpetaParaProcesar) Then
            Directory.CreateDirectory(_configuracion.CarpetaParaProcesar)
            error_ = New ConectorException("La carpeta de archivos para procesar no existía", "714")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If

        If Not Directory.Exists(_configuracion.CarpetaErroneos) Then

            Directory.CreateDirectory(_configuracion.CarpetaErroneos)
            error_ = New ConectorException("La carpeta de archivos erróneos no existía", "715")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If

        If Not Directory.Exists(_configuracion.CarpetaPendientes) Then

            Directory.CreateDirectory(_configuracion.CarpetaPendientes)
            error_ = New ConectorException("La carpeta de archivos pendientes no existía", "716")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If

        If Not Directory.Exists(_configuracion.CarpetaParaCancelar) Then

            Directory.CreateDirectory(_configuracion.CarpetaParaCancelar)
            error_ = New ConectorException("La carpeta de archivos para cancelar no existía", "717")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
        If Not Directory.Exists(_configuracion.CarpetaCancelados) Then

            Directory.CreateDirectory(_configuracion.CarpetaCancelados)
            error_ = New ConectorException("La carpeta de archivos para cancelar no existía", "718")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If

        If Not Directory.Exists(_configuracion.CarpetaXML) Then
            Directory.CreateDirectory(_configuracion.CarpetaXML)
            error_ = New ConectorException("La carpeta de archivos para procesar no existía", "714")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
        If Not Directory.Exists(_configuracion.CarpetaPDF) Then
            Directory.CreateDirectory(_configuracion.CarpetaPDF)
            error_ = New ConectorException("La carpeta de archivos para procesar no existía", "714")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
        If Not Directory.Exists(_configuracion.CarpetaCBB) Then
            Directory.CreateDirectory(_configuracion.CarpetaCBB)
            error_ = New ConectorException("La carpeta de archivos para procesar no existía", "714")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
        ' The PDF folder is optional: without it no PDF monitor is made.
        If Not String.IsNullOrEmpty(_configuracion.CarpetaParaGenerarPDF) AndAlso Not Directory.Exists(_configuracion.CarpetaParaGenerarPDF) Then
            Directory.CreateDirectory(_configuracion.CarpetaParaGenerarPDF)
            error_ = New ConectorException("La carpeta de archivos para generar PDF no existía", "723")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
        If Not Directory.Exists(_configuracion.CarpetaParaConsultar) Then
            Directory.CreateDirectory(_configuracion.CarpetaParaConsultar)
            error_ = New ConectorException("La carpeta de archivos para consultar no existía", "724")
            error_.Severidad = EventLogEntryType.Warning
            GenerarBitacora(error_)
        End If
    End Sub

    'Manda a llamar el servicio para ser procesados
    Private Sub EnviarInformacionServidor(objState As Object)
        ' Arrives from the thread-pool callback as Object and is converted to StateObject here.
        Dim archivo As StateObject = objState
        Dim cliente As CFDIService1.Service1Client
        Try
            'Revisar que el archivo tenga la extensión .txt y .xml
            If Not (Path.GetExtension(archivo.NombreArchivo) = ".txt" OrElse
                Path.GetExtension(archivo.NombreArchivo) = ".xml") Then

                Throw New Exception("El archivo que está intentando procesar no corresponde al formato de archivo " &
                                    "permitido (*.txt|*.xml).")
            End If

            'Verificar el certificado de seguridad
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf VerificarCertificadoServidor

            'Conectarse al servicio
            Dim msBinding As ServiceModel.BasicHttpBinding
            Dim msEndpoint As New ServiceModel.EndpointAddress(_configuracion.DireccionServicio)
            ' An address containing "https" gets transport (TLS) security; any other address uses
            ' plain HTTP.
            If (_configuracion.DireccionServicio.Contains("https")) Then
                msBinding = New ServiceModel.BasicHttpBinding(ServiceModel.BasicHttpSecurityMode.Transport)
            Else
                msBinding = New ServiceModel.BasicHttpBinding()
            End If

            ' Messages up to 10,000,000 bytes can be sent and received, and reader quotas are
            ' raised to the maximum so large XML is not cut off by depth, string or array limits.
            msBinding.MaxBufferPoolSize = 10000000
            msBinding.MaxBufferSize = 10000000
            msBinding.MaxReceivedMessageSize = 10000000
            msBinding.ReaderQuotas.MaxDepth = Int32.MaxValue
            msBinding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
            msBinding.ReaderQuotas.MaxArrayLength = Int32.MaxValue

            ' TimeoutServicio is in minutes: a value of 2 gives a 2-minute limit for opening,
            ' sending, receiving and closing. Exceeding it raises TimeoutException, which routes
            ' the file to the pending folder.
            msBinding.CloseTimeout = New TimeSpan(0, _configuracion.TimeoutServicio, 0)
            msBinding.SendTimeout = New TimeSpan(0, _configuracion.TimeoutServicio, 0)
            msBinding.OpenTimeout = New TimeSpan(0, _configuracion.TimeoutServicio, 0)
            msBinding.ReceiveTimeout = New TimeSpan(0, _configuracion.TimeoutServicio, 0)

            cliente = New CFDIService1.Service1Client(msBinding, msEndpoint)
            cliente.Open()
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Trace.WriteLine("Archivo enviado al servicio: " & archivo.NombreArchivo)
            Trace.WriteLine(String.Empty)

            Dim resultado As CFDIService1.Respuesta
            ' The content is sent as read, with the configured user and password; the reply
            ' carries codigo, mensaje, modulo, a base64 xml and an optional addenda.
            resultado = cliente.GenerarComprobante(archivo.Contenido, _configuracion.Usuario, _configuracion.Contrasenia)
            cliente.Close()
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Trace.WriteLine("Archivo procesado: " & archivo.NombreArchivo)
            Trace.WriteLine(String.Empty)
            'Verifica respuesta
            Dim resultadoCode = resultado.codigo
            ' Only the code "OK" counts as success; any other code is a rejection by the service,
            ' and the file goes to the errors folder rather than to pending.
            If resultadoCode = "OK" Then
                'comprobante con informacion de addenda
                Dim cfd_respuesta As New Comprobante()
                ' The returned xml is base64 of UTF-8 text; it is parsed here so the non-3.3
                ' naming and the email greeting can use its data.
                cfd_respuesta.ObtenerDatosComprobanteXML(Text.Encoding.UTF8.GetString(Convert.FromBase64String(resultado.xml)))
                'Solo valido para versiones 3.3
                Dim nombreArchivo As String
                'Generar el nombre del archivo xml
                If (resultado.addenda IsNot Nothing AndAlso resultado.addenda.versionField = CFD.Helpers.Extensiones.CFDI33.Descripcion(CFD.Enums.VersionCFDI.V33)) Then
                    'valido para Archivos 3.3 si el texto se remplaza
                    If _configuracion.RespetarNombreOrigen Then
                        ' Keeps the submitted file's base name: Factura1.txt gives Factura1.xml.
                        nombreArchivo = Path.GetFileNameWithoutExtension(archivo.NombreArchivo)
                    Else
                        If (resultado.addenda.idArchivo Is Nothing) Then
                            'dejo compatibilidad con versiones pasadas
                            nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado33(Text.Encoding.UTF8.GetString(Convert.FromBase64String(resultado.xml)), resultado.addenda.noComprobanteField)
                        Else
                            nombreArchivo = resultado.addenda.idArchivo
                        End If

                    End If
                Else
                    Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " XML Cargado en objeto comprobante")
                    ' For other versions the same original-name option applies. Otherwise the name
                    ' comes from the parsed Comprobante, and noComprobanteField is passed only
                    ' when the reply has an addenda and it is not empty.
                    If _configuracion.RespetarNombreOrigen Then
                        nombreArchivo = Path.GetFileNameWithoutExtension(archivo.NombreArchivo)
                    Else
                        If (resultado.addenda Is Nothing OrElse String.IsNullOrEmpty(resultado.addenda.noComprobanteField)) Then
                            nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado(cfd_respuesta, Nothing)
                        Else
                            nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado(cfd_respuesta, resultado.addenda.noComprobanteField)
                        End If

                    End If

                End If

                ' Given the full target path so that any folders it contains exist before the
                ' write.
                ManejoArchivo.CrearDirectorios(Path.Combine(_configuracion.CarpetaXML, nombreArchivo & ".xml"))
                Dim rutaXMLRecibido As String
                'Guardar el archivo xml en la carpeta
                rutaXMLRecibido = Path.Combine(_configuracion.CarpetaXML, nombreArchivo & ".xml")
                ' WriteAllText replaces any earlier file with the same name.
                File.WriteAllText(rutaXMLRecibido, Text.Encoding.UTF8.GetString(Convert.FromBase64String(resultado.xml)))
                Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                Trace.WriteLine("XML Generado: " & rutaXMLRecibido)
                Trace.WriteLine(String.Empty)

                'Generar html  de la addenda si es que tiene
                If (resultado.addenda IsNot Nothing) Then
                    'Generar el archivo html con información de la addenda
                    Dim htmlAddenda As StreamWriter
                    htmlAddenda = File.CreateText(Path.Combine(_configuracion.CarpetaXML, nombreArchivo & "_addenda.html"))
                    htmlAddenda.WriteLine($"<html><head><title>Descarga - {nombreArchivo}</title></head><body>" &
                                  $"<p><h3>PDF disponible en:</h3><a href='{resultado.addenda.urlPDFField}'>{resultado.addenda.urlPDFField }</a></p>" &
                                 "<p></p></body></html>")
                    htmlAddenda.Close()
                    Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " Addenda generada.")
                End If

                If (resultado.addenda IsNot Nothing) Then
                    'Agrega a la cola de descargas el pdf y el cbb
                    If (_configuracion.CrearPDF = True And resultado.addenda.urlPDFField IsNot Nothing) Then
                        ManejoArchivo.CrearDirectorios(Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf"))
                        Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "Agregar fichero a la cola de descarga. " & resultado.addenda.urlPDFField & "  " & Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf") & vbCrLf & "Archivo XML Correspondiente: " & rutaXMLRecibido)
                        Descarga.Agregar(resultado.addenda.urlPDFField, Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf"))
                    End If
                    If (_configuracion.CrearCBB = True AndAlso resultado.addenda.urlCBBField IsNot Nothing) Then
                        ManejoArchivo.CrearDirectorios(Path.Combine(_configuracion.CarpetaCBB, nombreArchivo & ".png"))
                        ' The CBB image is downloaded on this thread, and only if the server
                        ' reports at least 10240 bytes (see DownloadFile).
                        DownloadFile(resultado.addenda.urlCBBField, Path.Combine(_configuracion.CarpetaCBB, nombreArchivo & ".png"))
                    End If

                    'Enviar el correo
                    If _configuracion.SMTPEnviarEmail AndAlso Not String.IsNullOrEmpty(resultado.addenda.correosField) Then

                        Try
                            Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " Envio de correo activado. Intentando enviar por SMTP")

                            ' SMTPPuerto must fit in 0 to 65535, or Convert.ToUInt16 throws
                            ' OverflowException, which the outer general catch handles.
                            Dim correo = New Correo(_configuracion.SMTPHost,
                                                     Convert.ToUInt16(_configuracion.SMTPPuerto),
                                                     _configuracion.SMTPUsuario,
                                                     _configuracion.SMTPContrasenia,
                                                     _configuracion.SMTPSsl)


                            If Not String.IsNullOrEmpty(rutaXMLRecibido) Then
                                Dim xmlAdjunto = New Dictionary(Of String, Object)
                                xmlAdjunto.Add("FILE_NAME", Path.GetFileName(nombreArchivo & ".xml"))
                                ' The attachment is built from the decoded base64 bytes, not
                                ' re-read from disk.
                                xmlAdjunto.Add("CONTENT", New MemoryStream(Convert.FromBase64String(resultado.xml)))
                                correo.ArchivosAdjuntos.Add(xmlAdjunto)
                            End If

                            'semaforo para esperar que baje el pdf
                            Thread.Sleep((_configuracion.TiempoDescarga * 1200))

                            ' PDF and PNG attachments are added only if those files exist at this
                            ' moment; a missing one is skipped without error.
                            If File.Exists(Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf")) Then
                                Dim pdfAdjunto = New Dictionary(Of String, Object)
                                pdfAdjunto.Add("FILE_NAME", Path.GetFileName(nombreArchivo & ".pdf"))
                                pdfAdjunto.Add("CONTENT", New MemoryStream(File.ReadAllBytes(Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf"))))
                                correo.ArchivosAdjuntos.Add(pdfAdjunto)
                            End If
                            If File.Exists(Path.Combine(_configuracion.CarpetaCBB, nombreArchivo & ".png")) Then
                                Dim cbbAdjunto = New Dictionary(Of String, Object)
                                cbbAdjunto.Add("FILE_NAME", Path.GetFileName(nombreArchivo & ".png"))
                                cbbAdjunto.Add("CONTENT", New MemoryStream(File.ReadAllBytes(Path.Combine(_configuracion.CarpetaCBB, nombreArchivo & ".png"))))
                                correo.ArchivosAdjuntos.Add(cbbAdjunto)
                            End If

                            If Not String.IsNullOrEmpty(resultado.addenda.correosField) Then
                                ' Recupera los correos separados por comas y crea un array
                                Dim correos As String() = resultado.addenda.correosField.Split(New Char() {","c})

                                For Each correo_row In correos
                                    correo.CorreosParaEnvio.Add(correo_row)
                                Next

                                correo.Asunto = _configuracion.SMTPAsunto
                                ' #ReceptorNombre in the configured body is replaced by the
                                ' receiver name from the parsed comprobante.
                                correo.Mensaje = _configuracion.SMTPCuerpoMensaje.Replace("#ReceptorNombre", cfd_respuesta.DatosReceptor.Nombre)

                                correo.EnviarMail(True)
                                Trace.WriteLine("")
                                Trace.WriteLine("Mensaje enviado: " & correo.CorreosParaEnvio.ToString())
                            End If
                        Catch ex As SmtpException
                            Trace.WriteLine("Error al enviar email: " & ex.Message)
                        End Try

                    End If

                End If

            Else
                'El archivo no pudo ser procesado correctamente
                'Mover el archivo a una carpeta de erróneos
                GenerarBitacora(New ArchivoException(resultado.mensaje, archivo.NombreArchivo, resultado.codigo))
                File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(archivo.NombreArchivo) & "_ERROR_" & resultado.codigo & ".txt"),
                                    "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar procesar el archivo." & Environment.NewLine &
                                    "Código: " & resultado.codigo & Environment.NewLine &
                                    "Módulo:" & resultado.modulo & Environment.NewLine &
                                    "Mensaje: " & resultado.mensaje)

                File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(archivo.NombreArchivo)), archivo.Contenido)

            End If

        Catch tex As TimeoutException
            Dim mensajeTimeout As String

            mensajeTimeout = "No se pudo conectar al servicio: " & _configuracion.DireccionServicio & Environment.NewLine
            mensajeTimeout += "El archivo: " & archivo.NombreArchivo & " ha sido movido a la carpeta de archivos pendientes" &
                              Environment.NewLine
            GenerarBitacora(New ConectorException(mensajeTimeout, "718"))
            File.WriteAllText(Path.Combine(_configuracion.CarpetaPendientes, Path.GetFileName(archivo.NombreArchivo)),
                                archivo.Contenido)
            IniciarProcesoReenvio()
        Catch wex As Exception When TypeOf wex Is WebException OrElse TypeOf wex Is ServiceModel.EndpointNotFoundException
            Dim mensajeTimeout As String

            mensajeTimeout = "No se pudo conectar al servicio: " & _configuracion.DireccionServicio & Environment.NewLine
            mensajeTimeout += "El archivo: " & archivo.NombreArchivo & " ha sido movido a la carpeta de archivos pendientes" &
                              Environment.NewLine
            GenerarBitacora(New ConectorException(mensajeTimeout, "718"))
            File.WriteAllText(Path.Combine(_configuracion.CarpetaPendientes, Path.GetFileName(archivo.NombreArchivo)),
                                archivo.Contenido)
            IniciarProcesoReenvio()

        Catch ioe As IO.IOException

            ' I/O failures are not retried: the content and a _error.txt note go to the errors
            ' folder, and if writing there also fails, the exception leaves this method.
            GenerarBitacora(ioe)
            'Mover el archivo a una carpeta de erróneos
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(archivo.NombreArchivo)), archivo.Contenido)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(archivo.NombreArchivo) & "_error.txt"),
                                "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar enviar el archivo." &
                                Environment.NewLine & ioe.Message)
        Catch ex As Exception
            GenerarBitacora(ex)
            'Mover el archivo a una carpeta de erróneos
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(archivo.NombreArchivo)), archivo.Contenido)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(archivo.NombreArchivo) & "_error.txt"),
                                "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar enviar el archivo." &
                                Environment.NewLine & ex.Message)
        Finally
            archivo = Nothing
            ' If the constructor or Open threw, cliente is still Nothing and Close is skipped. A
            ' faulted client, as a timeout leaves it, can only be aborted: Close would throw.
            If Not cliente Is Nothing Then
                If cliente.State = ServiceModel.CommunicationState.Faulted Then
                    cliente.Abort()
                Else
                    cliente.Close()
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Writes the XML through ManejoArchivo.CrearArchivo into CarpetaXML and traces both the source
    ''' and the result. The value CrearArchivo returns is combined with CarpetaXML again, and
    ''' Path.Combine returns its second part unchanged when that part is already rooted.
    ''' </summary>
    Private Function CrearComprobanteRecibido(ByVal contenido As String,
                    ByVal archivoOrigen As String,
                    ByVal nombreArchivo As String) As String
        Dim rutaXMLRecibido = Core.ManejoArchivo.CrearArchivo(_configuracion.CarpetaXML,
                                nombreArchivo & ".xml",
                                contenido)

        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
        Trace.WriteLine("Archivo procesado correctamente: " & archivoOrigen)
        Trace.WriteLine("Archivo recibido: " & rutaXMLRecibido)
        Trace.WriteLine(String.Empty)
        Return Path.Combine(_configuracion.CarpetaXML, rutaXMLRecibido)

    End Function

    ''' <summary>
    ''' Writes PDF bytes under CarpetaPDF as &lt;nombreArchivo&gt;.pdf and returns the path from
    ''' CrearArchivo; Nothing as content writes nothing and returns an empty string.
    ''' </summary>
    Private Function CrearComprobantePDF(ByVal nombreArchivo As String, ByVal pdfContenido As Byte()) As String
        If pdfContenido IsNot Nothing Then
            Dim rutaPDFGenerado = Core.ManejoArchivo.CrearArchivo(_configuracion.CarpetaPDF,
                                                                    nombreArchivo & ".pdf",
                                                                    pdfContenido)
            Trace.WriteLine(DateTime.Now)
            Trace.WriteLine("Archivo PDF Creado: " & rutaPDFGenerado)
            CrearComprobantePDF = rutaPDFGenerado
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Passes the image bytes to ManejoArchivo.GenerarImagen and returns a path built here with a
    ''' backslash and .png: CarpetaCBB X and name F1 give X\F1.png. Nothing as image returns an
    ''' empty string.
    ''' </summary>
    Private Function CrearImagenCBB(ByVal nombreArchivo As String, ByVal imagen As Byte()) As String
        If imagen IsNot Nothing Then
            Core.ManejoArchivo.GenerarImagen(_configuracion.CarpetaCBB,
                        nombreArchivo,
                        imagen)
            Dim rutaQRGenerado = _configuracion.CarpetaCBB & "\" & nombreArchivo & ".png"
            Trace.WriteLine(DateTime.Now)
            Trace.WriteLine("Archivo CBB creado: " & rutaQRGenerado)
            CrearImagenCBB = rutaQRGenerado
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A move that replaces: File.Move throws when the destination exists, so an earlier file of
    ''' that name is deleted first. Failures are logged, not thrown, so callers carry on even when
    ''' the file stayed in place.
    ''' </summary>
    Private Sub MoverArchivos(ByVal origen As String, ByVal destino As String)
        Try
            If File.Exists(destino) Then
                File.Delete(destino)
            End If
            File.Move(origen, destino)
        Catch ex As Exception
            GenerarBitacora(ex)
        End Try
    End Sub

    ''' <summary>
    ''' TLS validation callback: accepts the server certificate only when there are no policy errors
    ''' at all, and traces each check.
    ''' </summary>
    Private Function VerificarCertificadoServidor(sender As Object,
                                                  certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                                                  chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                                  policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " Verificación del certificado de seguridad.")
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Builds and verifies the configuration, ensures the folders, creates the monitors, wires
    ''' their events and starts them. Any exception, from VerificarConfiguracion or later, is logged
    ''' and stops the service.
    ''' </summary>
    Private Sub ObtenerConfiguracion()
        Try
            'Obtener la configuración del servicio
            _configuracion = New Core.Configuracion
            _configuracion.VerificarConfiguracion()
            'revisar la existencia de las carpetas
            RevisarCarpetas()

            _controlador = New Core.MonitoreoCarpeta(_configuracion.CarpetaParaProcesar)
            _controladorCancelacion = New Core.MonitoreoCarpeta(_configuracion.CarpetaParaCancelar)
            _controladorConsulta = New Core.MonitoreoCarpeta(_configuracion.CarpetaParaConsultar)
            If Not String.IsNullOrEmpty(_configuracion.CarpetaParaGenerarPDF) Then
                _controladorPDF = New Core.MonitoreoCarpeta(_configuracion.CarpetaParaGenerarPDF)
            End If

            Try
                ' A missing setting converts to 0 without throwing; only text that is not an
                ' integer falls into the catch and gets the 20-second default with a warning.
                _controlador.TiempoMaximoEsperaSegundos =
                CType(ConfigurationManager.AppSettings("TiempoMaximoEsperaSegundos"),
                      Integer)
            Catch
                _controlador.TiempoMaximoEsperaSegundos = 20
                Dim ex = New ConectorException("No se pudo cargar la " &
                                               "configuración del tiempo máximo de espera en segundos " &
                                               "del archivo app.config", 100)
                ex.Severidad = EventLogEntryType.Warning
                GenerarBitacora(ex)
            End Try

            ' Handlers are attached before IniciarMonitoreo, so the first released file already
            ' has a listener; every monitor's Error event goes to NotificarArchivoBloqueado.
            AddHandler _controlador.ArchivoLiberado, AddressOf EnviarArchivo
            AddHandler _controlador.Error, AddressOf NotificarArchivoBloqueado
            AddHandler _controladorCancelacion.ArchivoLiberado, AddressOf EnviarArchivoCancelacion
            AddHandler _controladorCancelacion.Error, AddressOf NotificarArchivoBloqueado
            ' Without a PDF folder there is no PDF monitor to wire or start.
            If _controladorPDF IsNot Nothing Then
                AddHandler _controladorPDF.ArchivoLiberado, AddressOf EnviarArchivoPDF
                AddHandler _controladorPDF.Error, AddressOf NotificarArchivoBloqueado
            End If
            AddHandler _controladorConsulta.ArchivoLiberado, AddressOf ConsultaEstatus
            AddHandler _controladorConsulta.Error, AddressOf NotificarArchivoBloqueado

            _controlador.IniciarMonitoreo()
            _controladorCancelacion.IniciarMonitoreo()
            If _controladorPDF IsNot Nothing Then _controladorPDF.IniciarMonitoreo()
            _controladorConsulta.IniciarMonitoreo()
        Catch ex As ConectorException
            GenerarBitacora(ex)
            Me.Stop()
        Catch ex As Exception
            GenerarBitacora(ex)
            Me.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Starts a resend cycle only when none is running, that is, while the timer is disabled. The
    ''' first wait is 2^4 seconds, 16000 ms, which ReenviarArchivosParaProcesar then lengthens.
    ''' </summary>
    Private Sub IniciarProcesoReenvio()
        If (Not _temporizador.Enabled) Then
            _temporizador.Interval = (2 ^ 4) * 1000
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Trace.WriteLine("Proceso de reenvío iniciado.")
            _temporizador.Start()
        End If
    End Sub

    ''' <summary>
    ''' Resend pass on each timer tick: moves every pending file back to CarpetaParaProcesar, where
    ''' _controlador releases it again and EnviarArchivo resends it; a file that fails again returns
    ''' to pending. With an empty pending folder the timer stays stopped and the exponent resets.
    ''' Example from 16000 ms: the next waits are 18000 (n=1), 22000 (n=2), 30000 (n=3).
    ''' </summary>
    Private Sub ReenviarArchivosParaProcesar(ByVal sender As Object,
                                             ByVal e As Timers.ElapsedEventArgs)

        Dim carpeta As New DirectoryInfo(_configuracion.CarpetaPendientes)
        ' The list is taken before the timer stops; files arriving afterwards wait for the next
        ' pass.
        Dim listaArchivos As List(Of FileInfo) = carpeta.GetFiles.ToList
        ' Stopping before the loop keeps ticks from overlapping while files move; each path that
        ' goes on restarts the timer at the end.
        _temporizador.Stop()
        If listaArchivos.Count = 0 Then
            _intentoReenvioPendiente = 1
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            Trace.WriteLine("Proceso de reenvío de archivos pendientes detenido.")
            Exit Sub
        End If

        GenerarBitacora(New ConectorException("Proceso de reenvío de archivos pendientes", "720"))

        Try
            For Each archivoPendiente As FileInfo In listaArchivos
                Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                Trace.WriteLine("Archivo a ser reenviado: " & archivoPendiente.FullName)
                MoverArchivos(archivoPendiente.FullName, Path.Combine(_configuracion.CarpetaParaProcesar, archivoPendiente.Name))
            Next
        Catch ex As Exception
            GenerarBitacora(ex)
        End Try

        ' The interval grows by 2^n seconds per pass, and no cap is applied here.
        _temporizador.Interval = _temporizador.Interval + ((2 ^ _intentoReenvioPendiente) * 1000)
        _intentoReenvioPendiente += 1
        Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
        Trace.WriteLine("Tiempo de espera en segundos para el siguiente reenvío: " & (_temporizador.Interval / 1000).ToString)

        _temporizador.Start()

    End Sub

    ''' <summary>
    ''' ArchivoLiberado handler for the processing folder: reads the released file as UTF-8, deletes
    ''' it, then sends the content inline or on the thread pool as EsProcesoMultihilo selects.
    ''' Deleting first means a file is taken once, and from then on the StateObject is its only
    ''' copy.
    ''' </summary>
    Private Sub EnviarArchivo()
        Dim archivo As StateObject
        Try
            archivo = New StateObject()
            archivo.Contenido = File.ReadAllText(_controlador.Archivo, Text.Encoding.UTF8)
            archivo.NombreArchivo = _controlador.Archivo
            Trace.WriteLine(
                "Archivo: " & _controlador.Archivo & vbCrLf & " Contenido:" & archivo.Contenido)
            If File.Exists(_controlador.Archivo) Then
                File.Delete(_controlador.Archivo)
            End If
            If _configuracion.EsProcesoMultihilo Then
                ' Requests a process-wide cap of 10 worker and 10 I/O threads; queued sends beyond
                ' that wait for a free thread.
                ThreadPool.SetMaxThreads(10, 10)
                ThreadPool.QueueUserWorkItem(
                    New WaitCallback(AddressOf EnviarInformacionServidor),
                    archivo)
            Else
                EnviarInformacionServidor(archivo)
            End If
        Catch ex As Exception
            Trace.WriteLine("Configuracion multihilo: " & _configuracion.EsProcesoMultihilo.ToString() & " Método EnviarArchivo " & archivo.NombreArchivo & vbCrLf & "Contenido:" & archivo.Contenido)
            GenerarBitacora(ex)
        Finally
            archivo = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' ArchivoLiberado handler for the cancellation folder: sends the XML to CancelarComprobante
    ''' and files the answer in CarpetaCancelados or CarpetaErroneos. The file is read before the
    ''' Try, so a read failure is not handled by the catches below.
    ''' </summary>
    Private Sub EnviarArchivoCancelacion()
        Dim serv As New CFDIService.Service1
        Dim contenidoArchivo = File.ReadAllText(_controladorCancelacion.Archivo)

        Try
            'Revisar que el archivo tenga la extensión .xml
            If (Path.GetExtension(_controladorCancelacion.Archivo) <> ".xml") Then
                Throw New Exception("El archivo que está intentando procesar no corresponde al tipo de archivo " &
                                    "permitido (*.xml).")
            End If
            'Verificar el certificado de seguridad
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf VerificarCertificadoServidor

            ' The same DireccionServicio used for the processing client becomes this SOAP proxy's
            ' URL.
            serv.Url = _configuracion.DireccionServicio
            Dim resp = serv.CancelarComprobante(contenidoArchivo, _configuracion.Usuario, _configuracion.Contrasenia)

            ' Base path without extension, to which suffixes such as _CANCELADO.xml are appended:
            ' folder C and Factura1.xml give C\Factura1, then C\Factura1_CANCELADO.xml.
            Dim rutaCancelado As String = Path.Combine(_configuracion.CarpetaCancelados, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo))

            If resp.codigo = "OK" Then
                Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "El comprobante " & Path.GetFileName(_controladorCancelacion.Archivo) & " ha sido cancelado correctamente.")
                ' On OK the source is deleted and the decoded acknowledgement saved; a PDF is
                ' queued for download only when CrearPDFCancelado is set and an addenda came back.
                File.Delete(_controladorCancelacion.Archivo)
                File.WriteAllText(rutaCancelado & "_CANCELADO" & ".xml", Text.Encoding.UTF8.GetString(Convert.FromBase64String(resp.xml)))

                If _configuracion.CrearPDFCancelado AndAlso resp.addenda IsNot Nothing Then
                    Descarga.Agregar(resp.addenda.urlPDFField,
                                     Path.Combine(_configuracion.CarpetaCancelados, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo)) & "_CANCELADO" & ".pdf")
                End If
            Else
                'Manejo de requiere aceptación
                Dim acciones_solicitud As New Dictionary(Of String, Action(Of String, String))
                ' Dispatch table: CA07 and CA08 both go to RequiereAceptacion, which picks the
                ' file suffix by code. The source is deleted before the call, which still works
                ' because only its path string is used there.
                acciones_solicitud.Add("CA07", AddressOf RequiereAceptacion)
                acciones_solicitud.Add("CA08", AddressOf RequiereAceptacion)
                If (acciones_solicitud.ContainsKey(resp.codigo)) Then
                    File.Delete(_controladorCancelacion.Archivo)
                    acciones_solicitud(resp.codigo).Invoke(resp.xml, resp.codigo)
                ElseIf resp.codigo = "CA09" Then
                    'Se ha puesto de esta manera ya que al mandar CA09 significa que ya envio una solicitud anterior
                    'debemos eliminar el archivo ya que el acuse que se nos mandará ya se envio
                    File.Delete(_controladorCancelacion.Archivo)
                    File.WriteAllText(rutaCancelado & "_SolicitudEnviadaNuevamente" & ".xml", Text.Encoding.UTF8.GetString(Convert.FromBase64String(resp.xml)))
                    Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss - Error: " & resp.codigo & " - " & resp.modulo & "." & resp.mensaje))
                Else
                    ' Any other code: the source is moved to the errors folder with an
                    ' _ERROR_<codigo>.txt note and logged.
                    MoverArchivos(_controladorCancelacion.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorCancelacion.Archivo)))
                    File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo) & "_ERROR_" & resp.codigo & ".txt"),
                                        "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar procesar el archivo." & Environment.NewLine &
                                        "Código: " & resp.codigo & Environment.NewLine &
                                        "Módulo: " & resp.modulo & Environment.NewLine &
                                        "Mensaje: " & resp.mensaje)
                    Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss - Error: " & resp.codigo & " - " & resp.modulo & "." & resp.mensaje))
                    GenerarBitacora(New Exception(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " - Error: " & resp.codigo & " - " & resp.modulo & "." & resp.mensaje))
                End If

            End If

        Catch wex As WebException
            ' Cancellations that fail to reach the service are not retried through the pending
            ' folder; they go to the errors folder with a note.
            GenerarBitacora(wex)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo) & "_error.txt"),
                              "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar enviar el archivo:" & Environment.NewLine & wex.Message)
            MoverArchivos(_controladorCancelacion.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorCancelacion.Archivo)))
        Catch ex As Exception
            ' Other failures, the wrong extension included, end the same way with an _ERROR.txt
            ' note.
            GenerarBitacora(ex)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo) & "_ERROR" & ".txt"),
                              "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar procesar el archivo." & Environment.NewLine & "Mensaje: " & ex.Message)
            MoverArchivos(_controladorCancelacion.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorCancelacion.Archivo)))
        End Try
    End Sub

    ''' <summary>
    ''' ArchivoLiberado handler for the query folder: sends the XML to ConsultarEstatus and maps the
    ''' returned code to a user message. A code in the table moves the file to CarpetaCancelados
    ''' with a &lt;name&gt;_ESTATUS.txt holding that message; any other code moves it to the errors
    ''' folder with an _ERROR_&lt;codigo&gt;.txt note.
    ''' </summary>
    Private Sub ConsultaEstatus()
        Dim serv As New CFDIService.Service1
        Dim contenidoArchivo As String = IO.File.ReadAllText(_controladorConsulta.Archivo)
        Dim estatusCancelacion As New Dictionary(Of String, String)
        estatusCancelacion.Add("EC", "Tu solicitud de cancelación aún no ha recibido respuesta por el receptor. Consulta el estatus más tarde.") 'Envio cancelación (EC)
        estatusCancelacion.Add("CA", "Tu solicitud de cancelación ya ha sido aceptada por el receptor. Puedes obtener los archivos xml y pdf mandando nuevamente tu CFDI a la carpeta para cancelar.") 'Cancelado con aceptación (CA)
        estatusCancelacion.Add("CR", "Tu solicitud ha sido rechazada por el receptor. Te sugerimos ponerte en contacto con tu cliente. Puedes enviar nuevamente la solicitud.") 'Cancelado con rechazo (CR)
        estatusCancelacion.Add("CP", "Tu solicitud de cancelación ya ha sido aceptada por plazo vencido. Puedes obtener los archivos xml y pdf mandando nuevamente tu CFDI a la carpeta para cancelar.") 'Cancelado por proceso (CP)
        estatusCancelacion.Add("E", "Tu comprobante se encuentra en estatus emitido. Puedes intentar cancelarlo.") 'Emitido (E)
        estatusCancelacion.Add("DR", "Tu comprobante no es cancelable. Tiene pagos relacionados.") 'Con pagos relacionados
        estatusCancelacion.Add("CD", "Tu comprobante ya se encuentra cancelado. Puedes obtener los archivos xml y pdf mandando tu CFDI a la carpeta para cancelar.") 'Comprobante cancelado
        Try
            'Revisar que el archivo tenga la extensión .xml
            If (Path.GetExtension(_controladorConsulta.Archivo) <> ".xml") Then
                Throw New Exception("El archivo que está intentando procesar no corresponde al tipo de archivo " &
                                    "permitido (*.xml).")
            End If
            'Verificar el certificado de seguridad
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf VerificarCertificadoServidor

            serv.Url = _configuracion.DireccionServicio
            Dim resp = serv.ConsultarEstatus(contenidoArchivo, _configuracion.Usuario, _configuracion.Contrasenia)
            Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "El comprobante " & Path.GetFileName(_controladorConsulta.Archivo) & " ha sido consultado correctamente.")

            ' The lookup is exact, so a code that is not a key, including a different letter case,
            ' takes the errors branch.
            If estatusCancelacion.ContainsKey(resp.codigo) Then
                MoverArchivos(_controladorConsulta.Archivo, Path.Combine(_configuracion.CarpetaCancelados, Path.GetFileName(_controladorConsulta.Archivo)))
                File.WriteAllText(Path.Combine(_configuracion.CarpetaCancelados, Path.GetFileNameWithoutExtension(_controladorConsulta.Archivo) & "_ESTATUS.txt"),
                                  "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "]" & Environment.NewLine & estatusCancelacion(resp.codigo) & Environment.NewLine &
                                  "Para mayor información dirigirse a:" & Environment.NewLine & "https://ayuda.example/articulos/estatus-cancelaciones")
            Else
                MoverArchivos(_controladorConsulta.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorConsulta.Archivo)))
                File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorConsulta.Archivo) & "_ERROR_" & resp.codigo & ".txt"),
                                    "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar procesar el archivo." & Environment.NewLine &
                                    "Código: " & resp.codigo & Environment.NewLine &
                                    "Módulo: " & resp.modulo & Environment.NewLine &
                                    "Mensaje: " & resp.mensaje)
                Trace.WriteLine(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss - Error: " & resp.codigo & " - " & resp.modulo & "." & resp.mensaje))
                GenerarBitacora(New Exception(DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " - Error: " & resp.codigo & " - " & resp.modulo & "." & resp.mensaje))
            End If

        Catch wex As WebException
            ' Web errors and other exceptions both move the file to the errors folder with a note;
            ' status queries are not retried.
            GenerarBitacora(wex)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorConsulta.Archivo) & "_error.txt"),
                              "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar enviar el archivo:" & Environment.NewLine & wex.Message)
            MoverArchivos(_controladorConsulta.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorConsulta.Archivo)))
        Catch ex As Exception
            GenerarBitacora(ex)
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorConsulta.Archivo) & "_ERROR" & ".txt"),
                              "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar procesar el archivo." & Environment.NewLine & "Mensaje: " & ex.Message)
            MoverArchivos(_controladorConsulta.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorConsulta.Archivo)))
        End Try
    End Sub

    ''' <summary>
    ''' Writes the decoded acknowledgement into CarpetaCancelados with a suffix chosen by code: CA07
    ''' gives _RequiereAceptacion.xml, CA08 gives _EnEsperaAceptacion.xml. Any other code throws
    ''' KeyNotFoundException; the dispatch table in EnviarArchivoCancelacion passes only these two.
    ''' The base name comes from _controladorCancelacion.Archivo, so this must run while that
    ''' monitor still names the current file.
    ''' </summary>
    Private Sub RequiereAceptacion(xml As String, codigo As String)
        Dim lista_solicitud As New Dictionary(Of String, String)
        lista_solicitud.Add("CA07", "_RequiereAceptacion.xml") 'Cancelado sin aceptacion
        lista_solicitud.Add("CA08", "_EnEsperaAceptacion.xml") 'pendiente de cancelación
        File.WriteAllText(Path.Combine(_configuracion.CarpetaCancelados, Path.GetFileNameWithoutExtension(_controladorCancelacion.Archivo)) & lista_solicitud(codigo), Text.Encoding.UTF8.GetString(Convert.FromBase64String(xml)))
    End Sub

    ''' <summary>
    ''' Error handler shared by all monitors. The cast lets overload resolution choose a
    ''' GenerarBitacora overload by the declared type, so an ArchivoException goes to the overload
    ''' that best matches it and anything else to the Exception one. A value that is not an
    ''' Exception makes CType throw.
    ''' </summary>
    Private Sub NotificarArchivoBloqueado(ByVal e As Object)
        If TypeOf e Is ArchivoException Then
            Dim archivoException = CType(e, ArchivoException)
            GenerarBitacora(archivoException)
        Else
            Dim exception = CType(e, Exception)
            GenerarBitacora(exception)
        End If
    End Sub

    ''' <summary>
    ''' Logs with the Severidad carried by the exception, using its ToString as the text, to the
    ''' event source and the trace.
    ''' </summary>
    Private Sub GenerarBitacora(ByVal ex As ErroresException)
        EventLog.WriteEntry("CFDI WinConector ERP",
                                    ex.ToString,
                                    ex.Severidad)
        Trace.WriteLine(ex.ToString)
        Trace.WriteLine(String.Empty)
    End Sub

    ''' <summary>
    ''' Plain exceptions are always logged as Error, with message and stack trace, to the same event
    ''' source and to the trace.
    ''' </summary>
    Private Sub GenerarBitacora(ByVal ex As Exception)
        EventLog.WriteEntry("CFDI WinConector ERP",
                                    ex.Message & Environment.NewLine & ex.StackTrace,
                                    EventLogEntryType.[Error])
        Trace.WriteLine("Fecha: " & DateTime.Now.ToString)
        Trace.WriteLine("Mensaje: " & ex.Message & Environment.NewLine &
                        ex.StackTrace)
        Trace.WriteLine(String.Empty)
    End Sub

    ''' <summary>
    ''' Splits noComprobante on underscores and names the first seven parts in order: CIA, NUM_DOC,
    ''' REFERENCIA, CLAVE_AGENCIA_SAP, NUM_REF, TIPO_PRODUCTO, FECHA_BILLING; extra parts are
    ''' ignored. Example: "A_B_C" gives CIA=A, NUM_DOC=B, REFERENCIA=C. Null or empty input gives an
    ''' empty dictionary.
    ''' </summary>
    Private Function ObtenerDatosBilling(ByVal noComprobante As String) As Dictionary(Of String, String)

        Dim data As New Dictionary(Of String, String)
        If (Not String.IsNullOrEmpty(noComprobante)) Then
            Dim datos_clave = noComprobante.Split("_")

            For i As Integer = 0 To datos_clave.Length - 1
                Select Case i
                    Case 0
                        data.Add("CIA", datos_clave(i))
                    Case 1
                        data.Add("NUM_DOC", datos_clave(i))
                    Case 2
                        data.Add("REFERENCIA", datos_clave(i))
                    Case 3
                        data.Add("CLAVE_AGENCIA_SAP", datos_clave(i))
                    Case 4
                        data.Add("NUM_REF", datos_clave(i))
                    Case 5
                        data.Add("TIPO_PRODUCTO", datos_clave(i))
                    Case 6
                        data.Add("FECHA_BILLING", datos_clave(i))
                    Case Else
                End Select
            Next
        End If


        Return data
    End Function

    ''' <summary>
    ''' Builds a PDF name from billing parts only when NUM_REF exists and is not the text "null" in
    ''' any letter case; otherwise it returns an empty string. Order: FA_ for ingreso or NC_ for
    ''' egreso, then agency key, CIA, NUM_REF, product type and date, each present part but the date
    ''' followed by an underscore, then .pdf. Example: ingreso with parts G, A, R, T, F gives
    ''' FA_G_A_R_T_F.pdf.
    ''' </summary>
    Private Function NombreBilling(ByVal comp As Comprobante, ByVal billing As Dictionary(Of String, String)) As String

        Dim nombreArchivo As New Text.StringBuilder()

        If (billing.ContainsKey("NUM_REF")) Then
            If (billing("NUM_REF").ToLower <> "null") Then
                'Archivo de billing
                Select Case comp.TipoDeComprobante.ToString.ToLower
                    Case "ingreso"
                        nombreArchivo.Append("FA")
                        nombreArchivo.Append("_")
                    Case "egreso"
                        nombreArchivo.Append("NC")
                        nombreArchivo.Append("_")
                End Select

                If (billing.ContainsKey("CLAVE_AGENCIA_SAP")) Then
                    nombreArchivo.Append(billing("CLAVE_AGENCIA_SAP"))
                    nombreArchivo.Append("_")
                End If
                If (billing.ContainsKey("CIA")) Then
                    nombreArchivo.Append(billing("CIA"))
                    nombreArchivo.Append("_")
                End If

                nombreArchivo.Append(billing("NUM_REF"))
                nombreArchivo.Append("_")
                If (billing.ContainsKey("TIPO_PRODUCTO")) Then
                    nombreArchivo.Append(billing("TIPO_PRODUCTO"))
                    nombreArchivo.Append("_")
                End If
                If (billing.ContainsKey("FECHA_BILLING")) Then
                    ' FECHA_BILLING is a string, and the yyyyMMdd format applies only to
                    ' formattable values, so the text is inserted as it stands.
                    nombreArchivo.Append(String.Format("{0:yyyyMMdd}", billing("FECHA_BILLING")))

                End If
                nombreArchivo.Append(".pdf")


            End If
        End If
        Return nombreArchivo.ToString()
    End Function
    ''' <summary>
    ''' Downloads url to name only if the server reports a Content-Length of at least 10240 bytes:
    ''' OpenRead fetches the headers, then DownloadFile requests the URL a second time. A missing
    ''' header converts to 0 and skips the download; any exception leaves no file and is not logged.
    ''' </summary>
    Private Sub DownloadFile(ByVal url As String, ByVal name As String)
        Try
            'Verifico tamaño
            Using request As New System.Net.WebClient
                request.OpenRead(url).Close()
                If (Convert.ToInt64(request.ResponseHeaders("Content-Length")) >= 10240) Then
                    request.DownloadFile(url, name)
                End If
            End Using

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Download-timer tick: creates a new thread on Descarga.Descargar and starts it only when
    ''' Contador reports queued files.
    ''' </summary>
    Private Sub IniciarDescarga()
        Dim delegado_descarga As New System.Threading.ThreadStart(AddressOf Descarga.Descargar)
        Dim hiloDescarga As New Thread(delegado_descarga)

        If (Not hiloDescarga.IsAlive AndAlso Descarga.Contador() > 0) Then
            hiloDescarga.Start()
            Trace.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " Inicio de descarga de ficheros. " & Descarga.Contador.ToString & " documentos disponibles.")
        End If
    End Sub
    ''' <summary>
    ''' Passes the flag straight to Descarga.Detener; OnStop calls Detener(True) directly.
    ''' </summary>
    Private Sub DetenerDescarga(ByVal detener As Boolean)
        Descarga.Detener(detener)
    End Sub

    ''' <summary>
    ''' ArchivoLiberado handler for the PDF folder: loads the XML, asks GenerarPDF for a PDF link
    ''' and queues it on Descarga under CarpetaPDF. Non-XML files, error codes, web failures and
    ''' malformed XML each move the file to the errors folder with an _ERROR note. A Nothing reply
    ''' leaves the source in place without a note.
    ''' </summary>
    Private Sub EnviarArchivoPDF()
        Try
            If IO.Path.GetExtension(_controladorPDF.Archivo) = ".xml" Then
                Dim arch As New XmlDocument
                ' A Nothing resolver keeps Load from fetching external DTDs or entities the
                ' document refers to.
                arch.XmlResolver = Nothing
                arch.Load(_controladorPDF.Archivo)
                Dim serv As New CFDIService.Service1
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf VerificarCertificadoServidor
                serv.Url = _configuracion.DireccionServicio
                Dim resp = serv.GenerarPDF(arch.OuterXml, _configuracion.Usuario, _configuracion.Contrasenia)
                If resp IsNot Nothing Then
                    If resp.codigo = "OK" Then
                        ' Deleted as soon as the code is OK; if no URL comes back, only an
                        ' _ERROR.txt note is left.
                        File.Delete(_controladorPDF.Archivo)
                        If resp.addenda IsNot Nothing AndAlso Not String.IsNullOrEmpty(resp.addenda.urlPDFField) Then
                            Dim nombreArchivo As String
                            If (_configuracion.RespetarNombreOrigen) Then
                                nombreArchivo = Path.GetFileNameWithoutExtension(_controladorPDF.Archivo)
                            Else
                                ' Naming follows EnviarInformacionServidor, but here the 3.3 name
                                ' is derived from the submitted XML and no idArchivo is used.
                                If (resp.addenda.versionField = CFD.Helpers.Extensiones.CFDI33.Descripcion(CFD.Enums.VersionCFDI.V33)) Then
                                    nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado33(arch.OuterXml, Nothing)
                                Else
                                    Dim cfd_proc As New Comprobante
                                    cfd_proc.ObtenerDatosComprobanteXML(arch.OuterXml)
                                    If (String.IsNullOrEmpty(resp.addenda.noComprobanteField)) Then
                                        nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado(cfd_proc, Nothing)
                                    Else
                                        nombreArchivo = _configuracion.ObtenerNombreArchivoProcesado(cfd_proc, resp.addenda.noComprobanteField)
                                    End If
                                End If
                            End If
                            ManejoArchivo.CrearDirectorios(Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf"))
                            Descarga.Agregar(resp.addenda.urlPDFField,
                                            Path.Combine(_configuracion.CarpetaPDF, nombreArchivo & ".pdf"))
                        Else
                            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR.txt"),
                                              "No fue posible obtener la url de descarga del PDF.")
                            GenerarBitacora(New Exception("No fue posible obtener la url de descarga del PDF."))
                        End If
                    Else
                        File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR_" & resp.codigo & ".txt"),
                                        "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar generar el PDF del CFDI." & Environment.NewLine &
                                        "Código: " & resp.codigo & Environment.NewLine &
                                        "Módulo: " & resp.modulo & Environment.NewLine &
                                        "Mensaje: " & resp.mensaje)
                        GenerarBitacora(New Exception("Se ha producido un error: " & resp.mensaje & " Código: " & resp.codigo))
                        MoverArchivos(_controladorPDF.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorPDF.Archivo)))
                    End If
                End If
            Else
                File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR.txt"),
                                  "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] El archivo que está intentando procesar no corresponde al tipo de archivo " &
                                        "permitido (*.xml).")
                MoverArchivos(_controladorPDF.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorPDF.Archivo)))
            End If
        Catch wex As WebException
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR.txt"),
                                    "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] No fue posible establecer comunicación con el servicio remoto.")
            GenerarBitacora(wex)
            MoverArchivos(_controladorPDF.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorPDF.Archivo)))
        Catch xex As XmlException
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR.txt"),
                                    "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] El archivo enviado no tiene la estructura de un XML.")
            GenerarBitacora(xex)
            MoverArchivos(_controladorPDF.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorPDF.Archivo)))
        Catch ex As Exception
            File.WriteAllText(Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileNameWithoutExtension(_controladorPDF.Archivo) & "_ERROR.txt"),
                                    "[" & DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & "] Se ha producido un error al intentar generar el PDF." & Environment.NewLine & ex.Message)
            GenerarBitacora(ex)
            MoverArchivos(_controladorPDF.Archivo, Path.Combine(_configuracion.CarpetaErroneos, Path.GetFileName(_controladorPDF.Archivo)))
        End Try
    End Sub

End Class
