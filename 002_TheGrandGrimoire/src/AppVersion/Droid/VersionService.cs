/*
 * Returns the installed app's version name to the shared code through the Xamarin.Forms
 * DependencyService. It asks the PackageManager for the app's own package. If that fails, it
 * builds an error report, uploads it through ErrorReportService and returns an empty string
 * instead of throwing.
 */
using ErrorReport.Droid;
using System;
using Xamarin.Essentials;
using TheGrandGrimoire.AppVersion;
using Android.App;
using Android.Content;
using Android.Content.PM;

[assembly: Xamarin.Forms.Dependency(typeof(AppVersion.Droid.VersionService))]
namespace AppVersion.Droid
{
    public class VersionService : IAppVersionProvider
    {
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();
        private Context mctxContext = Android.App.Application.Context;

        public string GetVersion()
        {
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This returns the version of the running app.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // Flag 0 asks for basic package info only, which is enough for VersionName.
                return mctxContext.ApplicationContext.PackageManager.GetPackageInfo(mctxContext.ApplicationContext.PackageName, 0).VersionName;
            }
            catch (Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: VersionService.cs\n";
                sError += "Routine: GetVersion";
                mersError.UploadError(sError);
            }

            // Reached only after the catch block has reported the failure.
            return string.Empty;
        }
    }
}
