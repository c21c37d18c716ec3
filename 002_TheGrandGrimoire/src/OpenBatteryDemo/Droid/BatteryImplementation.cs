/*
 * Android implementation of clsIBatteryInfo, registered with the Xamarin.Forms DependencyService.
 * It checks the app's battery optimization status through PowerManager and opens the system's
 * battery optimization settings screen.
 */
using Xamarin.Essentials;
using Android.Content;
using Android.Provider;
using Android.Net;
using Android.OS;
using Android.App;

[assembly: Xamarin.Forms.Dependency(typeof(OpenBatteryDemo.Droid.BatteryImplementation))]
namespace OpenBatteryDemo.Droid
{
    public class BatteryImplementation : TheGrandGrimoire.BatteryInfoEx.clsIBatteryInfo
    {
        public bool CheckIsEnableBatteryOptimizations()
        {
            PowerManager pPower = (PowerManager)Android.App.Application.Context.GetSystemService(Context.PowerService);
            // Returns true when the fixed package name is exempt from battery optimization.
            return pPower.IsIgnoringBatteryOptimizations("io.cordova.GrandGrimoire");
        }

        public void StartSetting()
        {
            Intent intent = new Intent();
            intent.SetAction(Android.Provider.Settings.ActionIgnoreBatteryOptimizationSettings);
            // The settings screen is started from MainActivity.Instance, an activity, rather than
            // from the application context.
            TheGrandGrimoire.Droid.MainActivity.Instance.StartActivity(intent);
        }
    }
}
