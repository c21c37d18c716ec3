/*
 * Covers the purchase page when the billing store offers no product, and the preferences page.
 * Saved background, colour and logo choices must outlast a restart, while the exit button throws
 * them away.
 */
using System.IO;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class OwnerJobTests : AppTest
    {
        [Fact]
        public void UpgradeAsksToConfirmAndTheUnpaidStoreUnlocksNothing()
        {
            StartToSelectPage();
            Assert.Contains("== frmPurchaseApp ==", Do("tap UpgradeButtonSmall.png"));
            Assert.Contains("Continue with annual $9.95 recurring subscription?", Do("tap imgSubscribe"));
            // No product was added to the billing store here, so confirming leaves the purchase
            // page up, with no alert and with Purchased still false.
            string sScreen = Do("yes");
            Assert.Contains("== frmPurchaseApp ==", sScreen);
            Assert.DoesNotContain("ALERT", sScreen);
            Assert.Equal(false, Setting("Purchased"));

            // The back image and the back command both return to the select screen.
            Assert.Contains("UpgradeButtonSmall.png", Do("tap imgBackButton"));
            Do("tap UpgradeButtonSmall.png");
            Assert.Contains("== frmSelectScreen ==", Do("back"));
        }

        [Fact]
        public void PreferencesSaveBackgroundColourAndLogoAndTheyPersist()
        {
            Subscribe();
            Assert.Contains("== frmPreferences ==", Do("tap Preferences.png"));
            Assert.Contains("image OptBackground3.jpg", Do("pick 3 2"));

            Assert.Contains("CHOOSER Select Picture (image/*)", Do("pick 3 6"));
            // Cancelling the gallery keeps the earlier background choice in both the picker and
            // the image.
            string sScreen = Do("gallery cancel");
            Assert.Contains("picker Blue Skies", sScreen);
            Assert.Contains("image OptBackground3.jpg", sScreen);

            string sPicture = Path.Combine(DataDir, "picked.jpg");
            File.WriteAllBytes(sPicture, new byte[] { 1, 2, 3 });
            Do("pick 3 6");
            Assert.Contains("image (stream)", Do("gallery " + sPicture));

            Assert.Contains("(bvSelectColor15)", Do("tap 6"));
            Assert.Contains("box #FFFF0000", Do("tap bvSelectColor15"));
            Assert.Contains("switch off", Do("toggle 8"));
            Assert.Contains("== frmSelectScreen ==", Do("tap SaveButton.png"));

            // Each setting comes back with its own type: an int key, string format and colour, and
            // a bool logo flag.
            Assert.Equal(6, Setting("BackgroundKey"));
            Assert.Equal("jpg", Setting("BackgroundFormat"));
            Assert.Equal("#FFFF0000", Setting("CustomColor"));
            Assert.Equal(false, Setting("ShowLogo"));

            // A second start keeps what the first one stored.
            Start();
            Do("wait 1500", "pan SlideToOpen.gif 25 0");
            sScreen = Do("tap Preferences.png");
            Assert.Contains("picker Custom (Picture in Gallery)", sScreen);
            Assert.Contains("box #FFFF0000", sScreen);
            Assert.Contains("switch off", sScreen);
        }

        [Fact]
        public void PreferencesExitDiscardsChanges()
        {
            Subscribe();
            Do("tap Preferences.png", "pick 3 3", "toggle 8");
            Assert.Contains("== frmSelectScreen ==", Do("tap ExitButton.png"));
            // After exit, the key is still 0 and the logo flag still true.
            Assert.Equal(0, Setting("BackgroundKey"));
            Assert.Equal(true, Setting("ShowLogo"));
        }
    }
}
