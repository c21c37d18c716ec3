/*
 * Registers an Android implementation of IAdInterstitial with the Xamarin.Forms DependencyService.
 * Both ShowAd and the constructor route through LoadAd, which creates an AdRequest builder from
 * the Google Mobile Ads library.
 */
using AdControlInterstitial.Droid.DependencyServices;
using TheGrandGrimoire;

using Android.Content;
using Android.Gms.Ads;
using Android.Gms.Ads.Interstitial;
using Android.Widget;
using TheGrandGrimoire.AdControlInterstitial;

[assembly: Xamarin.Forms.Dependency(typeof(AdInterstitial_Droid))]
namespace AdControlInterstitial.Droid.DependencyServices
{
    public class AdInterstitial_Droid : IAdInterstitial
    {
        InterstitialAd miadCurrent;

        public AdInterstitial_Droid()
        {
            if (miadCurrent != null)
            {
                LoadAd();
            }
        }

        public void LoadAd()
        {
            AdRequest.Builder adRequestBuilder = new AdRequest.Builder();
        }

        /// <summary>
        /// ShowAd does nothing of its own and hands all of its work to LoadAd.
        /// </summary>
        public void ShowAd()
        {
            LoadAd();
        }
    }
}
