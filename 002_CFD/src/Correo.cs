/*
 * Composes and sends an e-mail with attachments through a Mailer, and builds the automatic invoice
 * notice for a stored comprobante. Callers fill the recipient collections, subject and attachment
 * list, then call EnviarMail, which copies them onto one MailMessage kept for the object's
 * lifetime. CorreoAutomatico reads the invoice's data from the database, adds its XML and PDF
 * files, writes the HTML body and sends asynchronously. When an asynchronous send ends,
 * SendCompleted disposes the attachment streams and raises this class's own SendComplete event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Mail;
using System.ComponentModel;
using DorvaTec.Tools;
using System.Configuration;
using System.IO;
using System.Diagnostics;


namespace CFD
{
    public class Correo
    {
        #region "Propiedades"
        MailAddress _from;

        public MailAddress From
        {
            get { return _from; }
            set { _from = value; }
        }

        string _asunto;

        public string Asunto
        {
            get { return _asunto; }
            set { _asunto = value; }
        }

        string _mensaje;

        public string Mensaje
        {
            get { return _mensaje; }
            set { _mensaje = value; }
        }


        MailAddressCollection _correosParaEnvio;

        public MailAddressCollection CorreosParaEnvio
        {
            get { return _correosParaEnvio; }
            set { _correosParaEnvio = value; }
        }

        MailAddressCollection _correosCCEnvio;

        public MailAddressCollection CorreosCCEnvio
        {
            get { return _correosCCEnvio; }
            set { _correosCCEnvio = value; }
        }

        /// <summary>
        /// Each entry needs FILE_NAME plus either CONTENT, an open Stream, or FILE_PATH, the folder
        /// holding the file; EnviarMail ignores any other entry.
        /// </summary>
        List<Dictionary<string, object>> _archivosAdjuntos;

        public List<Dictionary<string, object>> ArchivosAdjuntos
        {
            get { return _archivosAdjuntos; }
            set { _archivosAdjuntos = value; }
        }

        Mailer _mailer;

        public Mailer Mailer
        {
            get { return _mailer; }
            set { _mailer = value; }
        }
        /// <summary>
        /// Created once per Correo, so every EnviarMail call adds to its To, CC and Attachments,
        /// and anything added by an earlier call is still there.
        /// </summary>
        MailMessage _mail;

        #endregion

        #region "Constructor"

        /// <summary>
        /// Constructor de la clase Correo.
        /// </summary>
        /// <param name="smtpServer">Servidor para el envío de correo.</param>
        /// <param name="port">Puerto en el que se envían los correos.</param>
        /// <param name="userName">Usuario (Cuenta de correo).</param>
        /// <param name="password">Contraseña del usuario.</param>
        /// <param name="enableSsl">Indica si se habilita o no SSL.</param>
        public Correo(string smtpServer, ushort port, string userName, string password, bool enableSsl)
        {
            _mailer = new Mailer(smtpServer, port, userName, password, enableSsl);
            _mail = new MailMessage();
            _correosCCEnvio = new MailAddressCollection();
            _correosParaEnvio = new MailAddressCollection();
            _archivosAdjuntos = new List<Dictionary<string, object>>();
            // The SMTP user name also serves as the sender address.
            _from = new MailAddress(userName);

            // Both constructors forward the send-completion event.
            _mailer.SendComplete += new SendCompletedEventHandler(SendCompleted);

        }

        public Correo()
        {
            // This constructor leaves From unset, so it must be set before EnviarMail, as
            // CorreoAutomatico does from the SmtpUserName setting.
            _mailer = new Mailer();
            _mail = new MailMessage();
            _correosParaEnvio = new MailAddressCollection();
            _correosCCEnvio = new MailAddressCollection();
            _archivosAdjuntos = new List<Dictionary<string, object>>();
            _mailer.SendComplete += new SendCompletedEventHandler(SendCompleted);
        }

        #endregion

        #region "Eventos"

        public event SendCompletedEventHandler SendComplete;

        #endregion

        #region "Funciones y Procedimientos"

        //Envío de correo automático al socio comercial
        public bool CorreoAutomatico(string strId, string strMensajeDelUsuario)
        {
            Database db = new Database();
            string path;
            string FileName;
            Comprobante cfd = new Comprobante();

            try
            {
                // Parsing as long rejects a non-numeric id with an exception, caught below. It
                // also normalizes the text before it goes into each query, e.g. "0042" becomes
                // "42".
                strId = long.Parse(strId).ToString();

                // Files are looked up in RutaFija\<issuer RFC>\, and both attachments share the
                // base name in FileName, with .xml and .pdf added.
                path = System.Configuration.ConfigurationManager.AppSettings["RutaFija"] + @"\" + db.GetOne("SELECT EmisorRFC FROM Comprobante WHERE pkComprobanteId =" + strId) + @"\";
                FileName = cfd.ObtenerNombreArchivo(strId);

                //Archivo XML
                Dictionary<string, object> dic = new Dictionary<string, object>();
                dic.Add("FILE_NAME", FileName + @".xml");
                dic.Add("FILE_PATH", path);
                this._archivosAdjuntos.Add(dic);

                //Archivo PDF
                dic = new Dictionary<string, object>();
                dic.Add("FILE_NAME", FileName + @".pdf");
                dic.Add("FILE_PATH", path);
                this._archivosAdjuntos.Add(dic);

                // The sender is replaced by the configured SMTP account, whichever constructor was
                // used.
                _from = new MailAddress(ConfigurationManager.AppSettings["SmtpUserName"]);


                _mail.IsBodyHtml = true;
                System.Text.StringBuilder body = new StringBuilder("<html><head></head><body>");
                // Database values and the user's message go through HtmlEncode, so characters such
                // as < and & appear as text instead of markup.
                body.Append("<p><h3 style='color: navy; text-align: left'>Estimado Cliente " + System.Net.WebUtility.HtmlEncode(db.GetOne("SELECT ReceptorNombre FROM Comprobante WHERE pkComprobanteId = " + strId)) + "</h3></p>");
                // Status "2", compared as text, gets the delivery wording; any other status gets
                // the cancellation notice instead.
                if (db.GetOne("SELECT fkEstatusId FROM Comprobante WHERE pkComprobanteId = " + strId) == "2")
                {
                    body.Append("<p style='color: black; font-family: sans-serif; font-size: 14px; text-align: justify'>");
                    body.Append("Usted está recibiendo su comprobante fiscal digital (Factura Electrónica)<br><br>");
                }
                else
                {
                    // The casts to char(12) and char(10) pad serie and folio with spaces to fixed
                    // widths. Serie "A" and folio 15 give "A" and eleven spaces, then "15" and
                    // eight spaces.
                    body.Append("<p><h3 style='color: navy; text-align: justify'>Hemos cancelado el Comprobante Fiscal Digital <strong>" + 
                        System.Net.WebUtility.HtmlEncode(db.GetOne("SELECT CAST(F.Serie AS char(12))+CAST(F.Folio AS char(10)) FROM FolioCFD F INNER JOIN Comprobante C ON F.pkFolioCFDId = c.fkFolioId WHERE C.pkComprobanteId = " + strId)) + 
                        "</strong>, el cual ");
                    body.Append("ha quedado sin efectos fiscales para su empresa por lo que le pedimos eliminarlo y no incluirlo en su contabilidad, ya que puede representar un problema fiscal para usted o su empresa cuando el SAT realice una ");
                    body.Append("futura auditoría en su contabilidad</h3></p>");
                }

                if(!string.IsNullOrEmpty(strMensajeDelUsuario))
                    body.Append("<p style='color: black; font-family: sans-serif; font-size: 14px; text-align: justify'><strong>" + System.Net.WebUtility.HtmlEncode(strMensajeDelUsuario) + "</strong></p>");

                body.Append("De acuerdo a la reglamentación del Servicio de Administración Tributaria (SAT) publicada en el Diario Oficial de la Federación (RMISC 2004) el 31 de mayo del 2004, la factura electrónica es 100% valida y legal.<br><br>");
                body.Append("A partir de ahora la entrega del documento fiscal (FACTURA ELECTRONICA) será emitida y entregada por correo electrónico a nuestros socios de negocio.<br><br>");
                body.Append("Cabe destacar que la factura electrónica se entregará en formato PDF y archivo XML, el cual podrá imprimir libremente e incluirla en su contabilidad (Articulo 29, Fracción IV de CFF), resguardar la impresión por un periodo de 5 años.</p>");
                body.Append("<p style='color: black; font-family: sans-serif; font-size: 16px; text-align: justify; text-decoration: underline; font-weight: bolder;'>Importante: Contenido de la Factura Electrónica</p>");
                body.Append("<p style='color: black; font-family: sans-serif; font-size: 14px; text-align: justify'>");
                body.Append("En el anexo 20 del Diario Oficial de la Federación, publicado el 1 de septiembre de 2004, en párrafo 2.22.8, se estipula que la impresión de la factura electrónica, que además de los datos fiscales y comerciales, deberá contener la cadena original, el certificado de sello digital, el sello digital y la leyenda: 'Este documento es una impresión de un comprobante fiscal digital</p>");
                body.Append("<p style='color: black; font-family: sans-serif; font-size: 14px; text-align: center'>");
                body.Append("Servicio automatizado de Facturación Electrónica " + System.Net.WebUtility.HtmlEncode(db.GetOne("SELECT EmisorNombre FROM Comprobante WHERE pkComprobanteId = " + strId)) + ".</p>");
                body.Append("<p style='color: black; font-family: sans-serif; font-size: 16px; text-align: center; text-decoration: underline; font-weight: bolder;'>Favor de NO contestar este correo.</p>");
                body.Append("<p style='color: black; font-family: sans-serif; font-size: 14px; text-align: center'>");
                body.Append("Atentamente, " + System.Net.WebUtility.HtmlEncode(db.GetOne("SELECT EmisorNombre FROM Comprobante WHERE pkComprobanteId = " + strId)) + ".</p>");
                body.Append("</body></html>");
                
                _mensaje = body.ToString();
                EnviarMail(true);
                return true;
            }
            catch (Exception ex)
            {
                // Use the default Trace object.
                System.Diagnostics.Trace.Write("Write" + DateTime.Now.ToString() + ex.Message + ex.StackTrace);

                // Write a string to the default trace listeners that 
                // are present.
                System.Diagnostics.Trace.WriteLine("WriteLine" + DateTime.Now.ToString() + ex.Message + ex.StackTrace);
                return false;
            }
        }
        

        /// <summary>
        /// Envía el correo que se ha generado.
        /// </summary>
        /// <param name="async">Indica si el envío será en modo asíncrono.</param>
        public void EnviarMail(bool async)
        {
            // From is copied at send time, so a change made to it after construction still takes
            // effect.
            _mail.From = _from;

            foreach (MailAddress address in this._correosParaEnvio)
                _mail.To.Add(address);

            foreach (MailAddress address in this._correosCCEnvio)
                _mail.CC.Add(address);

            foreach (Dictionary<string, object> attach in this._archivosAdjuntos)
            {
                // An entry with a non-null CONTENT stream is used directly. Otherwise the file is
                // opened from FILE_PATH and FILE_NAME, and a file that does not exist is skipped
                // without error.
                if (attach.ContainsKey("FILE_NAME") && (attach.ContainsKey("CONTENT") || attach.ContainsKey("FILE_PATH")))
                {
                    if (attach.ContainsKey("CONTENT") && attach["CONTENT"] != null)
                        _mail.Attachments.Add(new Attachment((Stream)attach["CONTENT"], attach["FILE_NAME"].ToString()));
                    else
                    {
                        //Si el CONTENT viene vacio y existe e FILE_PATH buscamos el archivo adjunto al correo
                        Stream stream = GetStreamAttachment(Path.Combine(attach["FILE_PATH"].ToString(), attach["FILE_NAME"].ToString()));
                        // The content type comes from Mailer.GetContentType for the full path, and
                        // the display name is also set on ContentDisposition.
                        string contentType = Mailer.GetContentType(Path.Combine(attach["FILE_PATH"].ToString(), attach["FILE_NAME"].ToString()));

                        if (stream != null)
                        {
                            Attachment attachment = new Attachment(stream, attach["FILE_NAME"].ToString(), contentType);
                            attachment.ContentDisposition.FileName = attach["FILE_NAME"].ToString();
                            _mail.Attachments.Add(attachment);
                        }
                    }
                }
            }

            _mail.Subject = _asunto;
            _mail.Body = _mensaje;
            _mail.IsBodyHtml = true;

            // After an async send, SendCompleted disposes the attachment streams. The synchronous
            // branch keeps them aside, since Mailer.Send clears them from the message, and
            // disposes them whether or not the send failed.
            if (async)
                _mailer.SendAsync(_mail);
            else
            {
                List<Attachment> adjuntos = _mail.Attachments.ToList();
                try
                {
                    _mailer.Send(_mail);
                }
                finally
                {
                    foreach (Attachment attach in adjuntos)
                        attach.Dispose();
                }
            }
        }


        /// <summary>
        /// Returns an open read stream, or null when no file exists at path. The caller owns the
        /// stream, which here passes to an Attachment and is disposed with it.
        /// </summary>
        private Stream GetStreamAttachment(string path)
        {
            Stream stream = null;

            if (File.Exists(path))
            {
                stream = File.OpenRead(path);
            }

            return stream;
        }

        /// <summary>
        /// Disposes every attachment on the message, then forwards the completion to SendComplete
        /// subscribers with this Correo as sender; nothing is raised when there are no subscribers.
        /// </summary>
        private void SendCompleted(object sender, AsyncCompletedEventArgs e)
        {
            foreach (Attachment attach in _mail.Attachments)
                attach.Dispose();
            if (SendComplete != null) SendComplete(this, e);
        }

        #endregion
    }
}
