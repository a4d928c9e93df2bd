// Stand-in for a mail server: an SMTP sink on loopback. It takes every mail the programs send and stores it
// as one .eml file (envelope sender and recipients as X- headers, then the message as sent) in its folder.
//   SmtpSink --dir DIR [--port 25] [--host 127.0.0.1]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace SmtpSink
{
    public static class Program
    {
        static string dir;
        static int counter;

        public static int Main(string[] args)
        {
            int port = 25;
            string host = "127.0.0.1";
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--dir": dir = args[i + 1]; break;
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--host": host = args[i + 1]; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            if (dir == null)
            {
                Console.Error.WriteLine("usage: SmtpSink --dir DIR [--port 25] [--host 127.0.0.1]");
                return 2;
            }
            Directory.CreateDirectory(dir);
            var listener = new TcpListener(IPAddress.Parse(host), port);
            listener.Start();
            Console.WriteLine("SMTP sink listening on " + host + ":" + port + ", mails go to " + Path.GetFullPath(dir));
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                Task.Run(() => Serve(client));
            }
        }

        static void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                var reader = new StreamReader(stream, Encoding.UTF8);
                var writer = new StreamWriter(stream, new UTF8Encoding(false)) { NewLine = "\r\n", AutoFlush = true };
                writer.WriteLine("220 localhost SMTP sink ready");
                string from = null;
                var to = new StringBuilder();
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    string verb = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                    switch (verb)
                    {
                        case "EHLO":
                            writer.WriteLine("250-localhost");
                            writer.WriteLine("250-AUTH LOGIN PLAIN");
                            writer.WriteLine("250 8BITMIME");
                            break;
                        case "HELO": writer.WriteLine("250 localhost"); break;
                        case "AUTH":
                            // Any login is taken: the sink only collects mail. AUTH LOGIN asks for user and password.
                            if (line.ToUpperInvariant().StartsWith("AUTH LOGIN"))
                            {
                                writer.WriteLine("334 VXNlcm5hbWU6");
                                reader.ReadLine();
                                writer.WriteLine("334 UGFzc3dvcmQ6");
                                reader.ReadLine();
                            }
                            writer.WriteLine("235 Authentication successful");
                            break;
                        case "MAIL":
                            from = line.Substring(line.IndexOf(':') + 1).Trim();
                            to.Clear();
                            writer.WriteLine("250 OK");
                            break;
                        case "RCPT":
                            to.Append(to.Length > 0 ? ", " : "").Append(line.Substring(line.IndexOf(':') + 1).Trim());
                            writer.WriteLine("250 OK");
                            break;
                        // DATA is accepted at any point, even with no MAIL or RCPT before it, and
                        // the mail is then stored with an empty envelope. A server keeping to RFC
                        // 5321 answers 503 for such a bad sequence.
                        case "DATA":
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>");
                            var mail = new StringBuilder();
                            mail.Append("X-Envelope-From: ").Append(from).Append("\r\n");
                            mail.Append("X-Envelope-To: ").Append(to).Append("\r\n");
                            while ((line = reader.ReadLine()) != null && line != ".")
                                mail.Append(line.StartsWith("..") ? line.Substring(1) : line).Append("\r\n");
                            // Each mail is written to a file and never relayed. The shared
                            // counter, raised atomically across the connection tasks, keeps two
                            // mails that arrive in the same millisecond in separate files.
                            string name = DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + "-" + Interlocked.Increment(ref counter) + ".eml";
                            File.WriteAllText(Path.Combine(dir, name), mail.ToString());
                            writer.WriteLine("250 OK queued as " + name);
                            break;
                        case "RSET": from = null; to.Clear(); writer.WriteLine("250 OK"); break;
                        case "NOOP": writer.WriteLine("250 OK"); break;
                        case "QUIT": writer.WriteLine("221 Bye"); return;
                        default: writer.WriteLine("502 Command not implemented"); break;
                    }
                }
            }
        }
    }
}
