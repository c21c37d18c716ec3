// The part the FTP and SMTP stand-ins share: a line-based conversation on a TCP port that can turn to TLS.
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace StandIn.Servers
{
    /// <summary>
    /// Listens only on loopback, runs each accepted client's conversation on its own task, and
    /// drops I/O, TLS and disposal errors; a Session reads and writes ASCII lines and can be moved
    /// onto the SslStream that SecureAsync returns.
    /// </summary>
    public abstract class LineServer
    {
        protected readonly X509Certificate2 Certificate;
        protected readonly string Folder;

        protected LineServer(X509Certificate2 certificate, string sFolder)
        {
            Certificate = certificate;
            Folder = sFolder;
            Directory.CreateDirectory(sFolder);
        }

        public async Task RunAsync(int iPort)
        {
            var listener = new TcpListener(IPAddress.Loopback, iPort);
            listener.Start();
            while (true)
            {
                var client = await listener.AcceptTcpClientAsync();
                _ = Task.Run(async () =>
                {
                    using (client)
                    {
                        try
                        {
                            await ConverseAsync(new Session(client.GetStream()));
                        }
                        catch (Exception ex) when (ex is IOException || ex is AuthenticationException || ex is ObjectDisposedException)
                        {
                        }
                    }
                });
            }
        }

        protected abstract Task ConverseAsync(Session session);

        protected async Task<SslStream> SecureAsync(Stream stream)
        {
            var tls = new SslStream(stream);
            await tls.AuthenticateAsServerAsync(Certificate);
            return tls;
        }

        public sealed class Session
        {
            private StreamReader mReader;
            private Stream mStream;

            public Session(Stream stream) => Use(stream);

            public Stream Stream => mStream;

            public void Use(Stream stream)
            {
                mStream = stream;
                mReader = new StreamReader(stream, Encoding.ASCII);
            }

            public Task<string> ReadLineAsync() => mReader.ReadLineAsync();

            public async Task SendAsync(string sReply)
            {
                byte[] data = Encoding.ASCII.GetBytes(sReply + "\r\n");
                await mStream.WriteAsync(data);
                await mStream.FlushAsync();
            }
        }
    }
}
