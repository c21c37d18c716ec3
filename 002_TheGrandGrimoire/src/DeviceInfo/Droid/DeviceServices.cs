/*
 * Returns the device's Android ID from Settings.Secure through the DependencyService, reading it
 * with the application context's ContentResolver.
 */
using Android.Provider;
using TheGrandGrimoire.DeviceInfo;

[assembly: Xamarin.Forms.Dependency(typeof(DeviceInfo.Droid.DeviceServices))]
namespace DeviceInfo.Droid
{
    public class DeviceServices : clsIDevice
    {
        private Android.Content.Context mctxContext = Android.App.Application.Context;

        /// <summary>
        /// This gets the android device id.
        /// </summary>
        /// <returns></returns>
        public string GetIdentifier()
        {
            return Settings.Secure.GetString(mctxContext.ContentResolver, Settings.Secure.AndroidId);
        }
    }
}
