// Stand-in for Xamarin.Essentials.Launcher, whose served build throws off a phone:
// the address the app asks to open is shown on the device screen (the console).
using System;
using System.Threading.Tasks;

namespace Xamarin.Essentials
{
    public static class Launcher
    {
        public static Task OpenAsync(Uri uri)
        {
            Console.WriteLine("BROWSER " + uri);
            return Task.CompletedTask;
        }
    }
}
