// Stand-in for the mail server: EHLO, STARTTLS, AUTH LOGIN or PLAIN, MAIL/RCPT/DATA; each message is kept
// as an .eml file under its folder.
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace StandIn.Servers
{
    /// <summary>
    /// Holds one SMTP conversation per client, turns to TLS on STARTTLS, and numbers saved messages
    /// with a counter that all clients share.
    /// </summary>
    public sealed class SmtpServer : LineServer
    {
        private int miMessages;

        public SmtpServer(X509Certificate2 certificate, string sFolder) : base(certificate, sFolder) { }

        protected override async Task ConverseAsync(Session session)
        {
            bool bSecure = false;
            await session.SendAsync("220 smtpout.secureserver.net ESMTP");
            string sLine;
            while ((sLine = await session.ReadLineAsync()) != null)
            {
                string sVerb = sLine.Split(' ')[0].ToUpperInvariant();
                switch (sVerb)
                {
                    case "EHLO":
                    case "HELO":
                        await session.SendAsync("250-smtpout.secureserver.net" + (bSecure ? string.Empty : "\r\n250-STARTTLS") + "\r\n250 AUTH LOGIN PLAIN");
                        break;
                    case "STARTTLS":
                        await session.SendAsync("220 Ready to start TLS");
                        session.Use(await SecureAsync(session.Stream));
                        bSecure = true;
                        break;
                    case "AUTH":
                        await AuthenticateAsync(session, sLine.Split(' ').Skip(1).ToArray());
                        break;
                    case "MAIL":
                    case "RCPT":
                    case "RSET":
                    case "NOOP":
                        // Addresses are not checked and command order is not enforced here, unlike
                        // a real server, which answers 503 to commands sent out of order.
                        await session.SendAsync("250 OK");
                        break;
                    case "DATA":
                        await session.SendAsync("354 End data with <CR><LF>.<CR><LF>");
                        var message = new StringBuilder();
                        while ((sLine = await session.ReadLineAsync()) != null && sLine != ".")
                            message.Append(sLine.StartsWith("..") ? sLine.Substring(1) : sLine).Append("\r\n");
                        File.WriteAllText(Path.Combine(Folder, $"{Interlocked.Increment(ref miMessages)}.eml"), message.ToString());
                        await session.SendAsync("250 Message accepted");
                        break;
                    case "QUIT":
                        await session.SendAsync("221 Bye");
                        return;
                    default:
                        await session.SendAsync("502 Command not implemented");
                        break;
                }
            }
        }

        /// <summary>LOGIN asks for the user and the password in turn unless the first is given; PLAIN takes both at once.</summary>
        private static async Task AuthenticateAsync(Session session, string[] words)
        {
            string sMechanism = words.Length > 0 ? words[0].ToUpperInvariant() : string.Empty;
            if (sMechanism == "LOGIN")
            {
                if (words.Length < 2)
                {
                    await session.SendAsync("334 VXNlcm5hbWU6");
                    await session.ReadLineAsync();
                }
                await session.SendAsync("334 UGFzc3dvcmQ6");
                await session.ReadLineAsync();
            }
            else if (sMechanism == "PLAIN" && words.Length < 2)
            {
                await session.SendAsync("334 ");
                await session.ReadLineAsync();
            }
            else if (sMechanism != "PLAIN")
            {
                await session.SendAsync("504 Unrecognized authentication type");
                return;
            }
            // Any credentials pass here; a real server checks them and answers 535 when they fail.
            await session.SendAsync("235 Authentication successful");
        }
    }
}
