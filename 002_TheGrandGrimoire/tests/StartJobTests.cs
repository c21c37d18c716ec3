/*
 * Follows the app from launch to the select page. It checks the splash screen's version label and
 * timer, the defaults written to settings, the power saver alert, the background music and the pan
 * that leaves the swipe page. It then checks the select page's book carousel, legal texts and code
 * panel.
 */
using System.Linq;
using Plugin.Connectivity;
using Plugin.InAppBilling;
using Xamarin.Forms;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class StartJobTests : AppTest
    {
        [Fact]
        public void SplashShowsVersionThenWritesMissingDefaultsAndOpensSwipePage()
        {
            Assert.Contains("label Version 1.0.0", Start());
            // Written before the splash timer ends, so the checks below show that a value already
            // present is kept while the missing ones get their defaults.
            new global::RegistryEditor.Droid.RegistryService().WriteValue("ShowLogo", false);

            // The splash still shows after 1400 ms, and the swipe page after 100 ms more.
            Assert.Contains("== frmSplashScreen ==", Do("wait 1400"));
            Assert.Contains("== frmSwipeScreen ==", Do("wait 100"));
            Assert.Equal(false, Setting("ShowLogo"));
            Assert.Equal(true, Setting("FirstRun"));
            Assert.Equal(0, Setting("BackgroundKey"));
            Assert.Equal("#000000", Setting("CustomColor"));
        }

        [Fact]
        public void PowerSaverAlertComesFirstAndHoldsTheTimer()
        {
            Assert.Contains("ALERT : Please disable Power Saver", Start(bPowerSaver: true));
            // While the alert is open the timer does not run, so even 3000 ms later the splash
            // stays.
            Assert.Contains("== frmSplashScreen ==", Do("wait 3000"));
            Do("ok");
            Assert.Contains("== frmSwipeScreen ==", Do("wait 1500"));
        }

        [Fact]
        public void SwipePagePlaysMusicAndAWidePanOpensTheSelectPage()
        {
            Start();
            ((InAppBillingImplementation)CrossInAppBilling.Current).AddProduct("tgg_full_purchase17.99", ItemType.InAppPurchase, true);
            Assert.Contains("MUSIC playing BackgroundSound.mp3", Do("wait 1500"));
            // The store is asked only with a network; its answer is then kept in settings.
            Assert.Equal(CrossConnectivity.Current.IsConnected, Setting("Purchased"));

            // A pan of 15 leaves the page in place; a pan of -25 opens the select page and stops
            // the music.
            Assert.Contains("== frmSwipeScreen ==", Do("pan SlideToOpen.gif 15 0"));
            string sScreen = Do("pan SlideToOpen.gif -25 0");
            Assert.Contains("== frmSelectScreen ==", sScreen);
            Assert.Contains("MUSIC stopped BackgroundSound.mp3", sScreen);
        }

        [Fact]
        public void PlayingAgainStopsTheEarlierMusicAndStopBeforePlayDoesNothing()
        {
            // Stopping before anything has played must not throw.
            Assert.Null(Record.Exception(() => new global::AudioPlayEx.Droid.AudioService().StopPlay()));
            Start();
            Do("wait 1500");
            // A second play starts while the music runs; the single stop on leaving the page still
            // reports the track stopped.
            DependencyService.Get<TheGrandGrimoire.AudioPlayEx.clsIAudio>().PlayAudioFile("BackgroundSound.mp3");
            Assert.Contains("MUSIC stopped BackgroundSound.mp3", Do("pan SlideToOpen.gif -25 0"));
        }

        [Fact]
        public void SelectPageStepsThroughTheSystemsAndWraps()
        {
            StartToSelectPage();
            // Left from the first book wraps to the last, and right comes back.
            Assert.Contains("(lblSpellBookTitle) World of Warcraft", Do("tap imgLeftArrow", "wait 1000"));
            Assert.Contains("(lblSpellBookTitle) D&D 3.5th Edition", Do("tap imgRightArrow", "wait 1000"));
            // The titles after each left swipe, in order, ending back at the first; the double
            // space is part of the title text.
            string[] titles = { "D&D 5th  Edition", "Pathfinder 1st Edition", "Rifts - Palladium", "World of Warcraft", "D&D 3.5th Edition" };
            foreach (string sTitle in titles)
            {
                string sScreen = Do("swipe imgLeftSlide left", "wait 1000");
                Assert.Contains("(lblSpellBookTitle) " + sTitle, sScreen.Split('\n').Single(l => l.Contains("lblSpellBookTitle")));
            }
        }

        [Fact]
        public void LegalTextsOpenFromTheirLinksAndCloseWithTheRedX()
        {
            StartToSelectPage();
            Assert.Contains("The app keeps your settings", Do("tap Privacy Policy"));
            Assert.Contains("It is provided as is", Do("tap Terms Of Use"));
            Assert.DoesNotContain("RedX.png", Do("tap RedX.png"));
        }

        [Fact]
        public void CodePanelChecksTheEmailAndRefusesAWrongCode()
        {
            StartToSelectPage();
            // Nineteen taps on the game type image leave the code panel hidden; the twentieth
            // shows it.
            for (int i = 1; i < 20; i++)
                Do("tap SelectGameType.png");
            Assert.DoesNotContain("button Validate", Do("screen"));
            Assert.Contains("button Validate", Do("tap SelectGameType.png"));

            Assert.Contains("Email address is reqiured!", Do("tap Request Code"));
            Assert.Contains("missing @ symbol", Do("ok", "type 12 name.example.com", "tap Request Code"));
            Assert.Contains("Code is not valid!", Do("ok", "type 14 ABC123", "tap Validate"));
            Assert.DoesNotContain("button Validate", Do("ok", "tap Close"));
            // A refused code leaves the SpecialUser setting false.
            Assert.Equal(false, Setting("SpecialUser"));
        }
    }
}
