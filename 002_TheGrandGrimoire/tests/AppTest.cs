using System;
using System.IO;
using DeviceStandIn;
using Plugin.InAppBilling;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TheGrandGrimoire.Droid.Tests
{
    /// <summary>Starts the app from MainActivity on the device stand-in, as README's start command does.</summary>
    public abstract class AppTest : IDisposable
    {
        protected readonly string DataDir = Path.Combine(Path.GetTempPath(), "tgg-test-" + Guid.NewGuid().ToString("N"));
        protected Phone Phone;

        protected AppTest() => CrossInAppBilling.Current = new InAppBillingImplementation();

        protected string Start(bool bPowerSaver = false)
        {
            Phone = new Phone(DataDir, bPowerSaver);
            return Phone.Start();
        }

        /// <summary>Starts the app and goes on to the select page.</summary>
        protected string StartToSelectPage()
        {
            Start();
            Do("wait 1500");
            return Do("pan SlideToOpen.gif 25 0");
        }

        /// <summary>Buys the yearly subscription through the purchase page, as an owner does, and returns to the select page.</summary>
        protected void Subscribe()
        {
            StartToSelectPage();
            ((InAppBillingImplementation)CrossInAppBilling.Current).AddProduct("tgg_999_yearly", ItemType.Subscription, false);
            Assert.Contains("Thank you for your purchase.", Do("tap UpgradeButtonSmall.png", "tap imgSubscribe", "yes"));
            Assert.Contains("Preferences.png", Do("ok"));
        }

        /// <summary>Opens a book from the select page: 0 D&amp;D 3.5, 1 D&amp;D 5, 2 Pathfinder, 3 Rifts, 4 WoW.</summary>
        protected string OpenBook(int iBook)
        {
            StartToSelectPage();
            for (int i = 0; i < iBook; i++)
                Do("tap imgRightArrow", "wait 1000");
            Do("tap imgLeftSlide");
            return Do("wait 1000");
        }

        /// <summary>Searches by name; a single match opens its detail.</summary>
        protected string SearchName(string sName) => Do("type txtNameValue " + sName, "tap imgSearch", "wait 200");

        protected string Do(params string[] commands)
        {
            string sScreen = null;
            foreach (string sCommand in commands)
                sScreen = Phone.Do(sCommand);
            return sScreen;
        }

        public void Dispose()
        {
            if (Directory.Exists(DataDir))
                Directory.Delete(DataDir, true);
        }

        protected static object Setting(string sKey) => new global::RegistryEditor.Droid.RegistryService().ReadValue(sKey);
    }
}
