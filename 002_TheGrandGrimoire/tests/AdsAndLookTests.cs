/*
 * Checks, through screen commands, when interstitial ads load and show for a free user and for an
 * owner, and that text boxes and pickers size their font to fit. The spy is static and stays
 * registered for the whole class, so each test reads its counts first and asserts only on the
 * change.
 */
using System.IO;
using System.Linq;
using TheGrandGrimoire.AdControlInterstitial;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class AdsAndLookTests : AppTest
    {
        private sealed class AdSpy : IAdInterstitial
        {
            public int Loads, Shows;

            public void LoadAd() => Loads++;

            public void ShowAd() => Shows++;
        }

        private static readonly AdSpy Spy = new AdSpy();

        static AdsAndLookTests() => DependencyService.RegisterSingleton<IAdInterstitial>(Spy);

        /// <summary>
        /// Single throws unless exactly one element on the current page has this ClassId, so a
        /// missing or repeated id fails the test here.
        /// </summary>
        private T Element<T>(string sClassId) where T : Element =>
            Phone.Page.Descendants().OfType<T>().Single(e => e.ClassId == sClassId);

        [Fact]
        public void FreeUserSeesTheBannerAndInterstitialsOnTheirCountDown()
        {
            int iLoads = Spy.Loads, iShows = Spy.Shows;
            Assert.Contains("ad Banner ca-app-pub-", OpenBook(0));
            Assert.Equal(iLoads + 1, Spy.Loads);
            // The long wait lets one interval of the ad timer pass, as the single extra show below
            // confirms.
            Do("wait 1200000");
            Assert.Equal(iShows + 1, Spy.Shows);
            // The timer's ad starts the count-down again from 20 shown spells.
            for (int i = 0; i < 18; i++)
                SearchName("Glass");
            Assert.Equal(iShows + 1, Spy.Shows);
            // Eighteen searches showed no ad, and this nineteenth one shows one.
            SearchName("Glass");
            Assert.Equal(iShows + 2, Spy.Shows);
            // The count-down ad restarts the timer, which then shows one ad an interval.
            Do("wait 1200000");
            Assert.Equal(iShows + 3, Spy.Shows);
        }

        [Fact]
        public void OwnerGetsNoBannerAndNoInterstitials()
        {
            Subscribe();
            int iLoads = Spy.Loads, iShows = Spy.Shows;
            Do("tap imgLeftSlide");
            Assert.DoesNotContain(" ad ", Do("wait 1000"));
            for (int i = 0; i < 9; i++)
                SearchName("Glass");
            Do("wait 1200000");
            // Comparing the two counts as one tuple proves that the owner got neither a load nor a
            // show.
            Assert.Equal((iLoads, iShows), (Spy.Loads, Spy.Shows));
        }

        [Fact]
        public void PickersAndBoxesFitTheirText()
        {
            OpenBook(0);
            var metrics = new global::FontMetricsEx.Droid.FontMetricServices();
            void AssertFits(int iLength, double dblWidth, double dblSize)
            {
                string sSample = new string('W', iLength);
                // A row of W characters must be narrower than the box at the chosen size, but one
                // point larger it reaches the whole truncated width, so the chosen size is the
                // largest that fits.
                Assert.True(metrics.MeasureTextSize(sSample, dblWidth, dblSize, "Arial").Width < (int)dblWidth);
                Assert.Equal((int)dblWidth, metrics.MeasureTextSize(sSample, dblWidth, dblSize + 1, "Arial").Width);
            }
            var txtName = Element<Entry>("txtNameValue");
            Assert.True(txtName.FontSize < 16);
            AssertFits(15, txtName.WidthRequest, txtName.FontSize);
            var pkrClass = Element<clsBorderlessPicker>("pkrClass");
            Assert.True(pkrClass.CurrentFontSize < 14);
            // The renderer's native TextSize must equal CurrentFontSize, so the computed size
            // reaches the Android control.
            Assert.Equal(pkrClass.CurrentFontSize, ((clsBorderlessPickerRenderer)Platform.GetRenderer(pkrClass)).Control.TextSize);
            AssertFits(pkrClass.MaxWidthItem, pkrClass.WidthRequest, pkrClass.CurrentFontSize);
        }

        [Fact]
        public void CustomBackgroundShowsBehindTheSpellList()
        {
            Subscribe();
            string sPicture = Path.Combine(DataDir, "picked.jpg");
            // Three bytes are enough, since the test checks only for the background image line and
            // not for the picture.
            File.WriteAllBytes(sPicture, new byte[] { 1, 2, 3 });
            Do("tap Preferences.png", "pick 3 6", "gallery " + sPicture, "tap SaveButton.png", "tap imgLeftSlide");
            Assert.Contains("image (imgPageBackground) (stream)", Do("wait 1000"));
        }
    }
}
