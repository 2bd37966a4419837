// Stand-in for the SMTP server the program mails through (CFDIs, folio and certificate notices): listens on
// 127.0.0.1 and writes each message it receives, as sent, to a .eml file in a folder.
// Usage: SmtpSink.exe [port (25)] [folder (./mail)]; the mail settings (SmtpServer 127.0.0.1, SmtpPort) point at it.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace SmtpSink
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 25;
            string folder = args.Length > 1 ? args[1] : Path.Combine(Environment.CurrentDirectory, "mail");
            Directory.CreateDirectory(folder);
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SMTP sink on 127.0.0.1:{0}, messages in {1}", port, folder);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                Task.Run(() => Serve(client, folder));
            }
        }

        static void Serve(TcpClient client, string folder)
        {
            using (client)
            using (var stream = client.GetStream())
            using (var reader = new StreamReader(stream, Encoding.UTF8))
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false)) { NewLine = "\r\n", AutoFlush = true })
            {
                writer.WriteLine("220 localhost SMTP sink");
                string from = "", to = "";
                for (string line; (line = reader.ReadLine()) != null;)
                {
                    string cmd = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                    switch (cmd)
                    {
                        case "EHLO": writer.WriteLine("250 localhost"); break;
                        case "MAIL": from = line.Substring(line.IndexOf(':') + 1).Trim(); to = ""; writer.WriteLine("250 OK"); break;
                        case "RCPT": to += line.Substring(line.IndexOf(':') + 1).Trim() + " "; writer.WriteLine("250 OK"); break;
                        case "DATA":
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>");
                            var body = new StringBuilder();
                            for (string l; (l = reader.ReadLine()) != null && l != ".";) body.Append(l.StartsWith("..") ? l.Substring(1) : l).Append("\r\n");
                            string name = Path.Combine(folder, DateTime.Now.ToString("yyyyMMddHHmmssfff") + "_" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".eml");
                            File.WriteAllText(name, "X-Envelope-From: " + from + "\r\nX-Envelope-To: " + to.Trim() + "\r\n" + body);
                            writer.WriteLine("250 OK stored");
                            break;
                        case "QUIT": writer.WriteLine("221 Bye"); return;
                        // Any other command, such as HELO, RSET, AUTH or STARTTLS, gets 250 OK and
                        // changes nothing; a real server answers AUTH with 334 or 235, starts TLS
                        // after STARTTLS and passes mail on, where this one only writes it to a
                        // file.
                        default: writer.WriteLine("250 OK"); break;
                    }
                }
            }
        }
    }
}
