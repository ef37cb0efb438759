// Stand-in for the pickup folder that the config files' SMTP settings name: Mono's SmtpClient reads only the
// network host and port of system.net/mailSettings/smtp (not its deliveryMethod), so the config files point
// it at this SMTP listener on 127.0.0.1, which writes each message it receives to the folder as a .eml file.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace OBRIVIA.Stubs.Smtp
{
    public class SmtpStandIn : IDisposable
    {
        private readonly TcpListener listener;
        private readonly string folder;

        public SmtpStandIn(int port, string folder)
        {
            this.folder = folder;
            Directory.CreateDirectory(folder);
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Task.Run(Accept);
        }

        private async Task Accept()
        {
            while (true)
            {
                TcpClient client;
                try
                {
                    client = await listener.AcceptTcpClientAsync();
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                _ = Task.Run(() => Serve(client));
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var reader = new StreamReader(client.GetStream(), Encoding.ASCII))
            using (var writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" })
            {
                writer.WriteLine("220 localhost");
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    string command = line.Length < 4 ? line.ToUpperInvariant() : line.Substring(0, 4).ToUpperInvariant();
                    if (command == "QUIT")
                    {
                        writer.WriteLine("221 bye");
                        return;
                    }
                    // Every command but QUIT and DATA gets 250 here, even unknown ones and
                    // recipients of any form, where an SMTP server answers a command it does not
                    // recognize with 500; the envelope sender and recipients are not written to
                    // the .eml file.
                    if (command != "DATA")
                    {
                        writer.WriteLine("250 ok");
                        continue;
                    }
                    writer.WriteLine("354 go on");
                    var message = new StringBuilder();
                    while ((line = reader.ReadLine()) != null && line != ".")
                    {
                        message.Append(line.StartsWith("..") ? line.Substring(1) : line).Append("\r\n");
                    }
                    File.WriteAllText(Path.Combine(folder, Guid.NewGuid() + ".eml"), message.ToString());
                    writer.WriteLine("250 stored");
                }
            }
        }

        public void Dispose() => listener.Stop();
    }
}
