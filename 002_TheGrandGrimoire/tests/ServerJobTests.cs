/*
 * Exercises jobs whose traffic lands as files under the SERVERS_DATA directory. An error report
 * goes up by FTP and a copy stays on the device when sending fails. A code request goes out as
 * mail, and a Spotify track search pages through its results.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using Xamarin.Forms;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    /// <summary>Jobs that end at the stand-in servers, which README's commands start through stubs/run.sh.</summary>
    public class ServerJobTests : AppTest
    {
        /// <summary>
        /// Without SERVERS_DATA the static initializer throws, so every test in the class fails
        /// before it runs.
        /// </summary>
        private static readonly string Received = Environment.GetEnvironmentVariable("SERVERS_DATA")
            ?? throw new InvalidOperationException("run the tests through stubs/run.sh, which starts the servers");

        /// <summary>
        /// Twenty taps on the game type image open the code panel: nineteen in the loop and the one
        /// whose screen is returned.
        /// </summary>
        private string OpenCodePanel()
        {
            StartToSelectPage();
            for (int i = 1; i < 20; i++)
                Do("tap SelectGameType.png");
            return Do("tap SelectGameType.png");
        }

        [Fact]
        public void ErrorIsShownAndItsReportReachesTheFtpServer()
        {
            OpenCodePanel();
            string sScreen = Do("tap Validate");
            Assert.Contains("DIALOG Error: Err#: ", sScreen);
            Assert.Contains("The app has suffered a critical error & has been reported", sScreen);

            // Single requires exactly one report in this test's own DataDir, and the copy under
            // tggerror with the same file name must have the same text.
            string sReport = Directory.GetFiles(DataDir, "Error_*.txt").Single();
            string sText = File.ReadAllText(Path.Combine(Received, "ftp", "tggerror", Path.GetFileName(sReport)));
            Assert.Equal(File.ReadAllText(sReport), sText);
            Assert.Contains("Object reference not set to an instance of an object.", sText);
            Assert.Contains("OS: Android", sText);
            Assert.Contains("App Version: 1.0.0", sText);
            Assert.Contains("button Validate", Do("ok"));
        }

        [Fact]
        public void ErrorIsKeptOnTheDeviceWhenItsReportCannotBeSent()
        {
            OpenCodePanel();
            // Rejecting every server certificate makes the upload fail, and the finally block
            // resets this process-wide callback so later tests can connect.
            ServicePointManager.ServerCertificateValidationCallback = (s, c, ch, e) => false;
            try
            {
                string sScreen = Do("tap Validate");
                Assert.StartsWith("== frmSelectScreen ==", sScreen);
                Assert.Contains("DIALOG Error: Err#: ", sScreen);
            }
            finally
            {
                ServicePointManager.ServerCertificateValidationCallback = null;
            }
            // Even when the upload fails, one report holding the exception message stays on the
            // device.
            Assert.Contains("Object reference not set to an instance of an object.", File.ReadAllText(Directory.GetFiles(DataDir, "Error_*.txt").Single()));
        }

        [Fact]
        public void RequestCodeMailsTheDeviceId()
        {
            OpenCodePanel();
            // The malformed address ends in an error dialog naming SendMail and no sent notice;
            // the two OKs dismiss it.
            string sScreen = Do("type 12 reader@example..com", "tap Request Code");
            Assert.Contains("Routine: SendMail", sScreen);
            Assert.DoesNotContain("A request has been sent", sScreen);
            Do("ok", "ok");
            // The mail count is taken first and the newest file by write time is read, so mail
            // left by earlier runs doesn't matter.
            int iBefore = Directory.GetFiles(Path.Combine(Received, "smtp")).Length;
            Assert.Contains("A request has been sent", Do("type 12 Reader@Example.com", "tap Request Code"));
            string sMail = File.ReadAllText(Directory.GetFiles(Path.Combine(Received, "smtp")).OrderBy(f => File.GetLastWriteTimeUtc(f)).Last());
            Assert.Equal(iBefore + 1, Directory.GetFiles(Path.Combine(Received, "smtp")).Length);
            // The sender is the typed address in lower case.
            Assert.Contains("From: reader@example.com", sMail);
            Assert.Contains("To: codes@mailhost.example", sMail);
            Assert.Contains("Subject: Request TGG Code", sMail);
            // The mailed ID must equal the android_id file in DataDir.
            Assert.Contains("ID: " + File.ReadAllText(Path.Combine(DataDir, "android_id")), sMail);
            Assert.DoesNotContain("button Validate", Do("ok"));
        }

        [Fact]
        public void SpotifySearchPagesTracksAndFailsWithoutCredentials()
        {
            Start();
            var spotify = new SpotifySearch { ClientID = "client", ClientSecret = "secret" };
            Assert.Matches("^[0-9A-F]{32}$", spotify.GetAccessToken2());

            Assert.True(spotify.Search("Dragon Song"));
            Assert.Equal("Dragon Song", spotify.AllTracks.tracks.items.Single().name);
            Assert.True(spotify.Search("dragon"));
            // A query with 22 matches returns the first 20; SearchMore then moves to offset 20,
            // gets the last 2 and has no next page.
            Assert.Equal((22, 20), (spotify.AllTracks.tracks.total, spotify.AllTracks.tracks.items.Count));
            string sImage = spotify.AllTracks.tracks.items[0].album.images[0].url;
            Assert.Equal(new Uri(sImage), ((UriImageSource)spotify.AlbumPicture(sImage)).Uri);
            Assert.True(spotify.SearchMore());
            Assert.Equal((20, 2), (spotify.AllTracks.tracks.offset, spotify.AllTracks.tracks.items.Count));
            Assert.Null(spotify.AllTracks.tracks.next);

            // A plus sign in the title must reach the search intact.
            Assert.True(spotify.Search("Sword + Spell"));
            Assert.Equal("Sword + Spell", spotify.AllTracks.tracks.items.Single().name);
            Assert.True(spotify.Search("no such title"));
            Assert.Empty(spotify.AllTracks.tracks.items);
            // With an empty client secret, Search returns false instead of throwing.
            spotify.ClientSecret = string.Empty;
            Assert.False(spotify.Search("dragon"));
        }
    }
}
