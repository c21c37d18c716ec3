/*
 * Android entry point that puts device state into static App fields, loads the legal texts, and
 * sets up ads, full-screen immersive mode and the Forms runtime before starting the shared App. It
 * also completes the image-pick task awaited elsewhere and passes permission results on to
 * Xamarin.Essentials. OnCreate's order matters: window features, themes and layout resources are
 * set before base.OnCreate, and App's static fields are filled before App is constructed. An
 * exception anywhere in OnCreate is reported and skips every step after it.
 */
using System;
using ErrorReport.Droid;
using Android.App;
using Android.Content.PM;
using Android.OS;
using System.Threading.Tasks;
using System.IO;
using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Xamarin.Essentials;
using Plugin.InAppBilling;


namespace TheGrandGrimoire.Droid
{
    /// <summary>
    /// MainLauncher starts the app here. Declaring ScreenSize and Orientation changes stops the
    /// activity from being recreated when they change, and the screen is locked to portrait.
    /// </summary>
    [Activity(Label = "TheGrandGrimoire",
              Icon = "@drawable/icon",
              Theme = "@style/splashscreen",
              MainLauncher = true,
              ConfigurationChanges = ConfigChanges.ScreenSize | ConfigChanges.Orientation,
              ScreenOrientation = ScreenOrientation.Portrait)]
    public class MainActivity : FormsAppCompatActivity
    {
        // Constants
        public static readonly int PickImageId = 1000;
        // Fields
        ErrorReportService mersError = new ErrorReportService();

        /// <summary>
        /// The caller sets this before starting the picker with request code PickImageId;
        /// OnActivityResult completes it with the chosen stream or with null.
        /// </summary>
        public TaskCompletionSource<Stream> PickImageTaskCompletionSource { set; get; }
        /// <summary>
        /// Static handle to the running activity, assigned at the top of OnCreate.
        /// </summary>
        public static MainActivity Instance { get; private set; }

        protected override void OnCreate(Bundle bundle)
        {
            bool bLowPower = false;
            string sError;

            try
            {
                Instance = this;

                PowerManager power = Android.App.Application.Context.GetSystemService(Context.PowerService) as PowerManager;

                if (power != null)
                {
                    App.PowerSaver = power.IsPowerSaveMode;
                    // Also kept in a local so that the screen-size branch below can use it.
                    bLowPower = power.IsPowerSaveMode;
                }

                // Only the first character of the release string is parsed, so "9" gives 9 while
                // "10" or "12" gives 1. A release that starts with a non-digit throws, and
                // OnCreate ends in the catch.
                if (Convert.ToInt32(Build.VERSION.Release.Substring(0, 1)) > 5 || bLowPower)
                {
                    App.ScreenWidth = Convert.ToInt32(Resources.DisplayMetrics.WidthPixels / Resources.DisplayMetrics.Density);
                    App.ScreenHeight = Convert.ToInt32(Resources.DisplayMetrics.HeightPixels / Resources.DisplayMetrics.Density);
                }
                else
                {
                    App.ScreenWidth = Resources.DisplayMetrics.WidthPixels;
                    App.ScreenHeight = Resources.DisplayMetrics.HeightPixels;
                }

                // Outside high density, the sizes are divided by density a second time.
                if (Resources.DisplayMetrics.DensityDpi != DisplayMetricsDensity.High)
                {
                    App.ScreenWidth = (int)(App.ScreenWidth / Resources.DisplayMetrics.Density);
                    App.ScreenHeight = (int)(App.ScreenHeight / Resources.DisplayMetrics.Density);
                }

                // Android requires window features to be requested before content is added, and
                // content is added later by base.OnCreate and LoadApplication.
                Window.RequestFeature(WindowFeatures.ActionBar);

                // These lines overwrite every value set above, so App always ends with pixels
                // divided by density; for example, 2400 px at density 3 gives 800.
                App.ScreenHeight = (int)(Resources.DisplayMetrics.HeightPixels / Resources.DisplayMetrics.Density);
                App.ScreenWidth = (int)(Resources.DisplayMetrics.WidthPixels / Resources.DisplayMetrics.Density);

                // Runs before new App() so that the legal texts are already in App's static
                // fields.
                LoadLegalDocuments();

                // Replaces the splash theme named on the activity before base.OnCreate builds the
                // views.
                SetTheme(Resource.Style.MyTheme);

                Plugin.CurrentActivity.CrossCurrentActivity.Current.Init(this, bundle);

                Android.Gms.Ads.MobileAds.Initialize(ApplicationContext);

                this.Window.SetFlags(WindowManagerFlags.Fullscreen, WindowManagerFlags.Fullscreen);
                // Immersive sticky hides the status and navigation bars; a swipe shows them
                // briefly and they then hide again.
                this.Window.DecorView.SystemUiVisibility = (StatusBarVisibility)(SystemUiFlags.LowProfile
                                                         | SystemUiFlags.HideNavigation
                                                         | SystemUiFlags.Fullscreen
                                                         | SystemUiFlags.Immersive
                                                         | SystemUiFlags.ImmersiveSticky);

                // FormsAppCompatActivity reads these static layout choices during base.OnCreate,
                // so they must be set before it.
                FormsAppCompatActivity.TabLayoutResource = Resource.Layout.Tabbar;
                FormsAppCompatActivity.ToolbarResource = Resource.Layout.Toolbar;

                base.OnCreate(bundle);

                Xamarin.Essentials.Platform.Init(this, bundle);
                Forms.Init(this, bundle);


                LoadApplication(new App());
            }
            catch (Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: MainActivity.cs\n";
                sError += "Routine: OnCreate";
                mersError.UploadError(sError);
            }
        }

        /// <summary>
        /// Called when acitvty result happens
        /// </summary>
        protected override void OnActivityResult(int requestCode, [GeneratedEnum] Result resultCode, Intent data)
        {
            base.OnActivityResult(requestCode, resultCode, data);
            string sText;

            try
            {
                // Other request codes get only the base call.
                if (requestCode == PickImageId)
                {
                    if ((resultCode == Result.Ok) && (data != null))
                    {
                        var uri = data.Data;
                        // The stream goes to whoever awaits the task, and that code then owns it
                        // and must dispose of it.
                        Stream stream = ContentResolver.OpenInputStream(uri);

                        // Set the Stream as the completion of the Task
                        PickImageTaskCompletionSource.SetResult(stream);
                    }
                    else
                    {
                        // A cancel or a missing result still completes the task, so the awaiting
                        // caller does not hang.
                        PickImageTaskCompletionSource.SetResult(null);
                    }
                }
            }
            catch (Exception ex)
            {
                sText = "Error: " + ex.HResult.ToString() + "\n";
                sText += "Description: " + ex.Message + "\n";
                sText += "Source: " + ex.Source + "\n";
                sText += "Module: MainActivity.cs\n";
                sText += "Routine: OnActivityResult";
                mersError.UploadError(sText);
                // The awaiting pick gets nothing rather than waiting for ever.
                PickImageTaskCompletionSource?.TrySetResult(null);
            }
        }

        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Permission[] grantResults)
        {
            // Xamarin.Essentials must see permission results to complete its own pending requests.
            Xamarin.Essentials.Platform.OnRequestPermissionsResult(requestCode, permissions, grantResults);
            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
        }

        /// <summary>
        /// Reads in the legal doc from Raw Resources
        /// </summary>
        /// <returns>The legal document.</returns>
        void LoadLegalDocuments()
        {
            string sText;
            Context ctxContext = Android.App.Application.Context;
            try
            {
                //Get the Terms of Use
                StreamReader sr = new StreamReader(ctxContext.Assets.Open("TermsOfUse.txt"));
                // Each file is read whole into a static string. If TermsOfUse.txt fails to open,
                // the privacy policy is not loaded either, and the failure is reported once.
                App.TermsOfUse = sr.ReadToEnd();
                sr.Close();
                //Get the Privacy Policy
                StreamReader sr2 = new StreamReader(ctxContext.Assets.Open("PrivacyPolicy.txt"));
                App.PrivacyPolicy = sr2.ReadToEnd();
                sr2.Close();
            }
            catch (Exception ex)
            {
                sText = "Error: " + ex.HResult.ToString() + "\n";
                sText += "Description: " + ex.Message + "\n";
                sText += "Source: " + ex.Source + "\n";
                sText += "Module: MainActivity.cs\n";
                sText += "Routine: LoadLegalDocuments";
                mersError.UploadError(sText);
            }
        }
    }
}
