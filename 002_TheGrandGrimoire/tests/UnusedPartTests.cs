/*
 * Checks each service through the dependency service or a renderer: Base64 encoding of an asset,
 * the battery optimization check and its settings screen, a clear web view, and the select page's
 * hidden first-run tutorial.
 */
using System;
using System.IO;
using System.Linq;
using StandIn;
using TheGrandGrimoire.Base64ImageConvert;
using TheGrandGrimoire.BatteryInfoEx;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    /// <summary>Parts the app offers that no page uses yet, through the classes the app joins.</summary>
    public class UnusedPartTests : AppTest
    {
        [Fact]
        public void Base64ImageServiceEncodesAnAssetAndReportsAMissingOne()
        {
            Start();
            var service = DependencyService.Get<clsIBase64Image>();
            string sAsset = Path.Combine(AppContext.BaseDirectory, "Assets", "BackgroundSound.mp3");
            // Any asset can be encoded, so the music file serves; the result must equal .NET's
            // Base64 of its bytes.
            Assert.Equal(Convert.ToBase64String(File.ReadAllBytes(sAsset)), service.GetImageString("BackgroundSound.mp3"));

            // A missing asset gives an empty string, and the error shows on screen naming the
            // module.
            Assert.Equal(string.Empty, service.GetImageString("Missing.png"));
            Assert.Contains("Module: Base64ImageServices.cs", Do("screen"));
        }

        [Fact]
        public void BatteryServiceAsksThePowerManagerAndOpensTheSettings()
        {
            Start();
            var battery = DependencyService.Get<clsIBatteryInfo>();
            // The check turns true once the app's package is listed as exempt from battery
            // optimization.
            Assert.False(battery.CheckIsEnableBatteryOptimizations());
            Host.BatteryOptimizationExempt.Add("io.cordova.GrandGrimoire");
            Assert.True(battery.CheckIsEnableBatteryOptimizations());

            battery.StartSetting();
            Assert.Contains("ACTIVITY android.settings.IGNORE_BATTERY_OPTIMIZATION_SETTINGS", Do("screen"));
        }

        [Fact]
        public void TransparentWebViewHasAClearBackgroundAndNoScrollBar()
        {
            Start();
            var web = new TransparentWebViewXamForms.clsTransparentWebView();
            Application.Current.MainPage = new ContentPage { Content = web };
            // The renderer is reached by setting the view as page content; its Android control
            // must have a fully transparent background.
            var control = ((TransparentWebViewXF.Droid.TransparentWebViewRenderer)Platform.GetRenderer(web)).Control;
            Assert.Equal(0, control.BackgroundColor.A);
            Assert.False(control.VerticalScrollBarEnabled);
        }

        [Fact]
        public void FirstRunSelectPageHoldsTheHiddenTutorial()
        {
            StartToSelectPage();
            // The tutorial layout is found by the wizard image inside it, and it starts hidden.
            var tutorial = Phone.Page.Descendants().OfType<AbsoluteLayout>()
                .Single(l => l.Children.OfType<Image>().Any(i => (i.Source as FileImageSource)?.File == "WizTutorial.png"));
            Assert.False(tutorial.IsVisible);
            // The bubble is raised above the wizard, and the text above both.
            Assert.Equal(new[] { "WizTutorial.png", "ChatBubble.png" }, tutorial.Children.OfType<Image>().Select(i => ((FileImageSource)i.Source).File));
            Assert.IsType<Label>(tutorial.Children.Last());
            var message = tutorial.Children.OfType<Label>().Single();
            Assert.Equal("Hi, my name is Wizzy. I'm here to help you out.", message.Text);
            Assert.Equal(FontAttributes.Bold, message.FontAttributes);
        }
    }
}
