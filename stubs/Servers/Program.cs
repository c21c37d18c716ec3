// Stand-in for the servers the app names by fixed host, all on 127.0.0.1: an FTP server with TLS that keeps
// each uploaded error report, an SMTP server with STARTTLS that keeps each message, and Spotify's token and
// search endpoints over HTTPS, answered from tracks.json. It makes its own certificate for those host names and
// writes it, as PEM, beside what it keeps. Usage: Servers FOLDER (the folder for the certificate and what arrives).
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using StandIn.Servers;

string sFolder = Path.GetFullPath(args[0]);
Directory.CreateDirectory(sFolder);
var certificate = MakeCertificate("www.errorreports.example", "smtpout.secureserver.net", "accounts.spotify.com", "api.spotify.com");
File.WriteAllText(Path.Combine(sFolder, "servers.pem"), certificate.ExportCertificatePem());

var ftp = new FtpServer(certificate, Path.Combine(sFolder, "ftp")).RunAsync(21);
var smtp = new SmtpServer(certificate, Path.Combine(sFolder, "smtp")).RunAsync(25);

var builder = WebApplication.CreateSlimBuilder();
builder.Logging.ClearProviders();
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, 443, l => l.UseHttps(certificate)));
var app = builder.Build();
new SpotifyApi(Path.Combine(AppContext.BaseDirectory, "tracks.json")).Map(app);
await app.StartAsync();
File.WriteAllText(Path.Combine(sFolder, "ready"), string.Empty);
// Ends when the process is told to stop, or when a server fails (its exception then ends the process).
await await Task.WhenAny(ftp, smtp, app.WaitForShutdownAsync());

static X509Certificate2 MakeCertificate(params string[] names)
{
    using var key = RSA.Create(2048);
    var request = new CertificateRequest("CN=" + names[0], key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
    var san = new SubjectAlternativeNameBuilder();
    foreach (string sName in names)
        san.AddDnsName(sName);
    request.CertificateExtensions.Add(san.Build());
    request.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
    request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));
    using var created = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1));
    return X509CertificateLoader.LoadPkcs12(created.Export(X509ContentType.Pfx), null);
}
