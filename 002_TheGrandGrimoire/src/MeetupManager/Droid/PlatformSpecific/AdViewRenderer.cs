/*
 * Draws the shared AdControlView on Android as a Google Mobile Ads AdView, registered through
 * ExportRenderer. When the renderer is first attached to an element, OnElementChanged builds the
 * AdView and maps the element's Size to an AdSize. It then sets the ad unit id, requests an ad and
 * installs the AdView as the native control. Any exception in that sequence is formatted into a
 * text report and uploaded through ErrorReportService.
 */
using MeetupManager.Droid.PlatformSpecific;
using Xamarin.Forms.Platform.Android;
using Xamarin.Forms;
using Android.Gms.Ads;

using TheGrandGrimoire.AdControl;

using Android.Content;
using ErrorReport.Droid;
using System;

[assembly: ExportRenderer(typeof(AdControlView), typeof(AdViewRenderer))]
namespace MeetupManager.Droid.PlatformSpecific
{
    public class AdViewRenderer:ViewRenderer<AdControlView, AdView>
    {
        #region Local Variable Declaratons
        private AdView madView;
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReport.Droid.ErrorReportService();
        private Android.Content.Context mctxContext = Android.App.Application.Context;
        #endregion

        #region Core Routines 

        public AdViewRenderer(Context context) : base(context)
        {
            // Turns off Xamarin.Forms' automatic handling of child elements, since the native
            // control is built by hand in OnElementChanged.
            AutoPackage = false;
        }
        [Obsolete]
        protected override void OnElementChanged(ElementChangedEventArgs<AdControlView> e)
        {
            AdRequest.Builder adRequestBuilder = new AdRequest.Builder();
            string sMessage;

            try
            {
                base.OnElementChanged(e);

                // OldElement is null only on the first attach. The AdView is therefore created and
                // an ad requested once per renderer, and a later swap to another element leaves
                // the existing AdView as it is.
                if (e.OldElement == null)
                {
                    // Create the control
                    madView = new AdView(base.Context);

                    // Set the size of the ad

                    switch (base.Element.Size)
                    {
                        case AdControlView.Sizes.Standardbanner:
                            madView.AdSize = AdSize.Banner;
                            break;
                        case AdControlView.Sizes.LargeBanner:
                            madView.AdSize = AdSize.LargeBanner;
                            break;
                        case AdControlView.Sizes.MediumRectangle:
                            madView.AdSize = AdSize.MediumRectangle;
                            break;
                        case AdControlView.Sizes.FullBanner:
                            madView.AdSize = AdSize.FullBanner;
                            break;
                        case AdControlView.Sizes.Leaderboard:
                            madView.AdSize = AdSize.Leaderboard;
                            break;
                        // The portrait option maps to the adaptive SmartBanner size.
                        case AdControlView.Sizes.SmartBannerPortrait:
                            madView.AdSize = AdSize.SmartBanner;
                            break;
                        default:
                            madView.AdSize = AdSize.Banner;
                            break;
                    }

                    // The unit id has to be set before LoadAd, and the ad request is sent right
                    // after it.
                    madView.AdUnitId = "ca-app-pub-XXXXXXXXXXXXXXXX/XXXXXXXXXX";
                    madView.LoadAd(adRequestBuilder.Build());
                    // Set the created control as the native control
                    SetNativeControl(madView);
                }
            }
            catch (Exception ex)
            {
                // The report has the same layout as in the other services: error code, description
                // and source, then the module and routine names.
                sMessage = "Error: " + ex.HResult.ToString() + "\n";
                sMessage = sMessage + "Description: " + ex.Message + "\n";
                sMessage = sMessage + "Source: " + ex.Source + "\n";
                sMessage += "Module: AdControlRenderer.cs\n";
                sMessage += "Routine: OnElementChanged";
                mersError.UploadError(sMessage);
            }
        }
        #endregion
    }
}
