// Stand-in for Google Mobile Ads (Android.Gms.Ads), Plugin.CurrentActivity and Xamarin.Essentials' Platform:
// an ad view shows its size and unit id on the device screen; the rest has nothing to do here.
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;

namespace Android.Gms.Ads
{
    public static class MobileAds
    {
        /// <summary>
        /// Does nothing here, while the Google Mobile Ads SDK's Initialize starts the SDK before
        /// any ad loads.
        /// </summary>
        public static void Initialize(Context context) { }
    }

    public sealed class AdSize : Java.Lang.Object
    {
        private readonly string msName;

        private AdSize(string sName) => msName = sName;

        public static AdSize Banner { get; } = new AdSize("Banner");
        public static AdSize LargeBanner { get; } = new AdSize("LargeBanner");
        public static AdSize MediumRectangle { get; } = new AdSize("MediumRectangle");
        public static AdSize FullBanner { get; } = new AdSize("FullBanner");
        public static AdSize Leaderboard { get; } = new AdSize("Leaderboard");
        public static AdSize SmartBanner { get; } = new AdSize("SmartBanner");

        public override string ToString() => msName;
    }

    public class AdRequest : Java.Lang.Object
    {
        public class Builder : Java.Lang.Object
        {
            public AdRequest Build() => new AdRequest();
        }
    }

    public class AdView : Android.Views.ViewGroup
    {
        public AdView(Context context) : base(context) { }

        public AdSize AdSize { get; set; }
        public string AdUnitId { get; set; }

        /// <summary>
        /// Nothing is fetched or shown here, unlike the SDK's LoadAd, which loads an ad into the
        /// view.
        /// </summary>
        public void LoadAd(AdRequest request) { }
    }
}

namespace Android.Gms.Ads.Interstitial
{
    public abstract class InterstitialAd : Java.Lang.Object
    {
        public abstract string AdUnitId { get; }
    }
}

namespace Plugin.CurrentActivity
{
    public class CurrentActivityImplementation
    {
        public void Init(Activity activity, Bundle bundle) { }
    }

    public static class CrossCurrentActivity
    {
        public static CurrentActivityImplementation Current { get; } = new CurrentActivityImplementation();
    }
}

namespace Xamarin.Essentials
{
    public static class Platform
    {
        public static void Init(Activity activity, Bundle bundle) { }

        public static void OnRequestPermissionsResult(int requestCode, string[] permissions, Permission[] grantResults) { }
    }
}
