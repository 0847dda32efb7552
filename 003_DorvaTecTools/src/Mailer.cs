/*
 * Sends e-mail through a System.Net.Mail SmtpClient whose server, port and credentials come from a
 * Config object or from constructor arguments. The two config-based constructors fill the fields
 * and then build the client in InitializeClient, while the five-argument constructor builds it
 * directly. SendMail and SendMailAsync turn plain strings into a MailMessage and send it through a
 * second Mailer built with the given user and password. Completion of an asynchronous send travels
 * through _client_SendCompleted into the public SendComplete event. Failures are written to Trace
 * and rethrown as DotNetException carrying only the original message.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;

namespace DorvaTec.Tools {
    public class Mailer {
        private SmtpClient _client;
        private Config _config = new Config();        
        private String _smtpServer = "mail7.mailhost.example";
        private UInt16 _smtpPort = 587;
        private String _smtpUserName = String.Empty;
        /// <summary>
        /// Every constructor assigns all four of these fields before the client is built.
        /// </summary>
        private String _smtpPassword = String.Empty;

        public Mailer() {
            try {
                this._smtpServer = this._config.Get("SmtpServer");
                // Port text that is not a number, or falls outside 0–65535 (for example "70000"),
                // makes Convert throw; the catch below turns that into a DotNetException.
                this._smtpPort = Convert.ToUInt16(this._config.Get("SmtpPort"));
                this._smtpUserName = this._config.Get("SmtpUserName");
                this._smtpPassword = this._config.Get("SmtpPassword");
            } catch (Exception E) {
                Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }

            this.InitializeClient();
        }

        public Mailer(String UserName, String Password) {
            try {
                this._smtpServer = this._config.Get("SmtpServer");
                this._smtpPort = Convert.ToUInt16(this._config.Get("SmtpPort"));
                // The user name is lowercased and trimmed but the password is only trimmed, so "
                // User@Host " becomes "user@host". A null argument throws here and is rethrown as
                // DotNetException.
                this._smtpUserName = UserName.ToLower().Trim().ToString();
                this._smtpPassword = Password.Trim().ToString();
            } catch (Exception e) {
                Trace.WriteLine(e.Message);
                throw new DotNetException(e.Message);
            }

            this.InitializeClient();
        }

        /// <summary>
        ///     Crea el cliente SMTP con el servidor, puerto, credenciales y SSL indicados
        /// </summary>
        public Mailer(String smtpServer, UInt16 port, String userName, String password, Boolean ssl) {
            this._smtpServer = smtpServer;
            this._smtpPort = port;
            this._smtpUserName = userName;
            this._smtpPassword = password;
            // This constructor skips InitializeClient, so credentials are attached even when
            // empty, SSL follows the argument, and its exceptions are not wrapped.
            this._client = new SmtpClient(smtpServer, port);
            this._client.SendCompleted += this._client_SendCompleted;
            var Credentials = new NetworkCredential(userName, password);
            this._client.Credentials = Credentials;
            this._client.Port = port;
            this._client.EnableSsl = ssl;
        }

        /// <summary>
        ///     Inicializa el cliente SMTP con el servidor y las credenciales configuradas
        /// </summary>
        private Boolean InitializeClient() {
            try {
                this._client = new SmtpClient(this._smtpServer, this._smtpPort);

                // Credentials are attached only when both user name and password are non-empty;
                // the completion handler always is.
                this._client.SendCompleted += this._client_SendCompleted;
                if (this._smtpUserName != String.Empty && this._smtpPassword != String.Empty) {
                    var Credentials = new NetworkCredential(this._smtpUserName, this._smtpPassword);
                    this._client.Credentials = Credentials;
                }
            } catch (DotNetException E) {
                Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }
            return true;
        }

        private void _client_SendCompleted(object sender, AsyncCompletedEventArgs e) {
            // The null check lets a completion with no subscribers pass silently.
            if (this.SendComplete != null) {
                // Subscribers receive this Mailer as sender, not the SmtpClient. Through
                // SendMailAsync the temporary Mailer raises into this handler, so the outer
                // instance is what callers see.
                this.SendComplete(this, e);
            }
        }

        /// <summary>
        ///     Enviar correo con los parametros
        /// </summary>
        public void SendMail(String From, String Subject, String To, String Body, String EmailUser, String PassUser) {
            try {
                var msg = new MailMessage();
                // MailAddress throws FormatException on a malformed address, which surfaces as
                // DotNetException. Only one recipient is added.
                msg.From = new MailAddress(From);
                msg.To.Add(new MailAddress(To));
                msg.Subject = Subject;
                msg.Body = Body;

                // The message goes out through a new Mailer that uses the configured server and
                // port with these credentials; this instance's own client is not used.
                var smtp = new Mailer(EmailUser, PassUser);
                smtp.Send(msg);
                msg.Attachments.Clear();
            } catch (Exception E) {
                System.Diagnostics.Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }
        }

        /// <summary>
        ///     Enviar correo con los parametros
        /// </summary>
        public void SendMailAsync(String From, String Subject, String To, String Body, String EmailUser, String PassUser) {
            try {
                var msg = new MailMessage();
                msg.From = new MailAddress(From);
                msg.To.Add(new MailAddress(To));
                msg.Subject = Subject;
                msg.Body = Body;

                // The temporary Mailer's completion is passed on to this instance's SendComplete.
                var smtp = new Mailer(EmailUser, PassUser);
                smtp.SendComplete += this._client_SendCompleted;
                // The call returns before delivery finishes; transmission errors arrive as e.Error
                // in SendComplete rather than as exceptions here.
                smtp.SendAsync(msg);
            } catch (Exception E) {
                System.Diagnostics.Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }
        }

        /// <summary>
        ///     Envio de correo electronico
        /// </summary>
        /// <param name="msg">Estructura del correo a enviar</param>
        public void Send(MailMessage msg) {
            try {
                // Blocks until the server accepts the message or SmtpException is thrown.
                this._client.Send(msg);
                msg.Attachments.Clear();
            } catch (Exception E) {
                Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }
        }

        /// <summary>
        ///     Envio de correo electronico
        /// </summary>
        /// <param name="msg">Estructura del correo a enviar</param>
        public void SendAsync(MailMessage msg) {
            try {
                // The token string comes back as e.UserState in the completion event. Starting a
                // second send while one is pending on the same client throws
                // InvalidOperationException.
                this._client.SendAsync(msg, "Sending mail async");
            } catch (Exception E) {
                Trace.WriteLine(E.Message);
                throw new DotNetException(E.Message);
            }
        }

        private void DoPopAuth() {
            var POP = new TcpClient();
            var POPok = "+OK";
            // A missing PopTimeOut setting converts to 0, which the socket treats as no timeout.
            // The value is in milliseconds.
            POP.ReceiveTimeout = Convert.ToInt32(ConfigurationManager.AppSettings["PopTimeOut"]);
            POP.SendTimeout = Convert.ToInt32(ConfigurationManager.AppSettings["PopTimeOut"]);
            POP.Connect(ConfigurationManager.AppSettings["SmtpServer"], Convert.ToInt32(ConfigurationManager.AppSettings["PopPort"]));
            using (Stream Data = POP.GetStream()) {
                var Writer = new StreamWriter(Data);
                var Reader = new StreamReader(Data);
                // Each step reads one reply line: null means the peer closed the connection, and a
                // line not starting with "+OK" is an error reply.
                var S = Reader.ReadLine();
                if (S == null) {
                    throw new EndOfStreamException("Closed by peer at: Connect");
                } else if (!S.StartsWith(POPok, StringComparison.Ordinal)) {
                    throw new InvalidOperationException("Error at connect: '" + S + "'");
                }

                Writer.WriteLine("USER " + ConfigurationManager.AppSettings["SmtpUserName"]);
                // StreamWriter buffers its output, so without Flush the command would never leave
                // and ReadLine would wait until the timeout.
                Writer.Flush();
                S = Reader.ReadLine();
                if (S == null) {
                    throw new EndOfStreamException("Closed by peer at: USER");
                } else if (!S.StartsWith(POPok, StringComparison.Ordinal)) {
                    throw new InvalidOperationException("Error on USER: '" + S + "'");
                }

                Writer.WriteLine("PASS " + ConfigurationManager.AppSettings["SmtpPassword"]);
                Writer.Flush();
                S = Reader.ReadLine();
                if (S == null) {
                    throw new EndOfStreamException("Closed by peer at: PASS");
                } else if (!S.StartsWith(POPok, StringComparison.Ordinal)) {
                    throw new InvalidOperationException("Error on PASS: '" + S + "'");
                }
            }
        }

        /// <summary>
        ///     Regresa el content type de un archivo.
        /// </summary>
        /// <param name="fileName">FileName to extract the content type</param>
        /// <returns>Content type from file extension</returns>
        public static string GetContentType(string fileName) {
            // This value is returned when the extension has no registry entry or the lookup fails.
            string contentType = "application/octet-stream";
            // The extension keeps its dot and is lowercased, so "report.PDF" gives ".pdf", the key
            // looked up under HKEY_CLASSES_ROOT. A null fileName throws here, outside the try.
            string ext = Path.GetExtension(fileName).ToLower();
            try {
                Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ext);
                // The "Content Type" value under the extension key holds the MIME type, for
                // example "application/pdf".
                if (registryKey != null && registryKey.GetValue("Content Type") != null) {
                    contentType = registryKey.GetValue("Content Type").ToString();
                }
                return contentType;
            } catch {
                return contentType;
            }
        }

        /// <summary>
        /// Raised once for each asynchronous send completion that reaches _client_SendCompleted.
        /// </summary>
        public event SendCompletedEventHandler SendComplete;
    }
}
