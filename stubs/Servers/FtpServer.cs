// Stand-in for the error-report FTP server: AUTH TLS, PBSZ/PROT P, USER/PASS, the directory commands
// FtpWebRequest sends, passive data connections over TLS, and STOR, which keeps the file under its folder.
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

namespace StandIn.Servers
{
    public sealed class FtpServer : LineServer
    {
        /// <summary>
        /// Hands a data connection to the TLS layer one record at a time, so that it reads nothing past the
        /// handshake. After it, bytes that are no TLS record are the file in the clear, as net10.0's
        /// FtpWebRequest sends it (dotnet/runtime#123135); a client that encrypts is read through TLS.
        /// </summary>
        private sealed class RecordStream : Stream
        {
            private readonly Stream mInner;
            private byte[] mPending = Array.Empty<byte>();
            private int miPendingAt, miLeft;
            private bool mbClear;

            public RecordStream(Stream inner) => mInner = inner;

            /// <summary>Looks at the next five bytes once the handshake is done: is the rest sent in the clear?</summary>
            public async Task<bool> IsClearAsync()
            {
                var header = new byte[5];
                int iRead = await mInner.ReadAtLeastAsync(header, 5, false);
                mPending = header[..iRead];
                miPendingAt = 0;
                mbClear = iRead < 5 || header[0] < 0x14 || header[0] > 0x17 || header[1] != 3;
                miLeft = mbClear ? 0 : (header[3] << 8) | header[4];
                return mbClear;
            }

            public override async ValueTask<int> ReadAsync(Memory<byte> buffer, CancellationToken cancellationToken = default)
            {
                if (miPendingAt < mPending.Length)
                {
                    int iCount = Math.Min(buffer.Length, mPending.Length - miPendingAt);
                    mPending.AsMemory(miPendingAt, iCount).CopyTo(buffer);
                    miPendingAt += iCount;
                    return iCount;
                }
                if (mbClear)
                    return await mInner.ReadAsync(buffer, cancellationToken);
                if (miLeft == 0)
                {
                    if (await IsClearAsync() && mPending.Length == 0)
                        return 0;
                    return await ReadAsync(buffer, cancellationToken);
                }
                int iRead = await mInner.ReadAsync(buffer[..Math.Min(buffer.Length, miLeft)], cancellationToken);
                miLeft -= iRead;
                return iRead;
            }

            public override int Read(byte[] buffer, int offset, int count) => ReadAsync(buffer.AsMemory(offset, count)).AsTask().GetAwaiter().GetResult();

            public override void Write(byte[] buffer, int offset, int count) => mInner.Write(buffer, offset, count);

            public override ValueTask WriteAsync(ReadOnlyMemory<byte> buffer, CancellationToken cancellationToken = default) => mInner.WriteAsync(buffer, cancellationToken);

            public override void Flush() => mInner.Flush();

            public override bool CanRead => true;
            public override bool CanWrite => true;
            public override bool CanSeek => false;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }

            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();

            public override void SetLength(long value) => throw new NotSupportedException();
        }

        public FtpServer(X509Certificate2 certificate, string sFolder) : base(certificate, sFolder) { }

        protected override async Task ConverseAsync(Session session)
        {
            string sDirectory = "/";
            bool bLoggedIn = false, bPrivateData = false;
            TcpListener passive = null;
            await session.SendAsync("220 Error report service ready");
            string sLine;
            while ((sLine = await session.ReadLineAsync()) != null)
            {
                string[] parts = sLine.Split(' ', 2);
                string sVerb = parts[0].ToUpperInvariant(), sArgument = parts.Length > 1 ? parts[1] : string.Empty;
                switch (sVerb)
                {
                    case "AUTH":
                        await session.SendAsync("234 Proceed with TLS");
                        session.Use(await SecureAsync(session.Stream));
                        break;
                    case "USER":
                        await session.SendAsync("331 Password required");
                        break;
                    case "PASS":
                        // Any password is accepted, and USER is never checked.
                        bLoggedIn = true;
                        await session.SendAsync("230 Logged in");
                        break;
                    case "PBSZ":
                        // PBSZ and TYPE are acknowledged and otherwise ignored, and the file is
                        // stored byte for byte whatever type was asked for.
                        await session.SendAsync("200 PBSZ=0");
                        break;
                    case "PROT":
                        bPrivateData = sArgument.Trim().ToUpperInvariant() == "P";
                        await session.SendAsync("200 Protection level set");
                        break;
                    case "PWD":
                        await session.SendAsync($"257 \"{sDirectory}\" is the current directory");
                        break;
                    case "CWD":
                        // The directory is not checked to exist: any CWD succeeds and only changes
                        // the path that a later STOR uses.
                        sDirectory = sArgument.StartsWith('/') ? sArgument : sDirectory.TrimEnd('/') + "/" + sArgument;
                        await session.SendAsync("250 Directory changed");
                        break;
                    case "TYPE":
                        await session.SendAsync("200 Type set");
                        break;
                    case "PASV":
                        passive?.Stop();
                        // Passive mode always listens on loopback and advertises 127,0,0,1, so
                        // only a client on the same machine can connect. The port is sent as its
                        // high and low bytes, so 50000 is sent as 195,80.
                        passive = new TcpListener(IPAddress.Loopback, 0);
                        passive.Start();
                        int iPort = ((IPEndPoint)passive.LocalEndpoint).Port;
                        await session.SendAsync($"227 Entering Passive Mode (127,0,0,1,{iPort / 256},{iPort % 256})");
                        break;
                    case "STOR" when bLoggedIn && passive != null:
                        await session.SendAsync("150 Opening data connection");
                        using (var data = await passive.AcceptTcpClientAsync())
                        {
                            Stream stream = data.GetStream();
                            if (bPrivateData)
                            {
                                var records = new RecordStream(stream);
                                var tls = await SecureAsync(records);
                                stream = await records.IsClearAsync() ? records : tls;
                            }
                            string sPath = sArgument.StartsWith('/') ? sArgument : sDirectory.TrimEnd('/') + "/" + sArgument;
                            string sTarget = Path.Combine(Folder, sPath.TrimStart('/'));
                            Directory.CreateDirectory(Path.GetDirectoryName(sTarget));
                            using (var file = File.Create(sTarget))
                                await stream.CopyToAsync(file);
                        }
                        passive.Stop();
                        passive = null;
                        await session.SendAsync("226 Transfer complete");
                        break;
                    case "QUIT":
                        await session.SendAsync("221 Goodbye");
                        return;
                    default:
                        // A command outside this set gets 502 after login and 530 before it,
                        // except FEAT, which gets 502 either way.
                        await session.SendAsync(bLoggedIn || sVerb == "FEAT" ? "502 Command not implemented" : "530 Please log in");
                        break;
                }
            }
        }
    }
}
