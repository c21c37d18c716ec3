using Android;
using Android.Content;
using System;
using System.IO;
using TheGrandGrimoire.ErrorReportEx;
using Android.Widget;
using Xamarin.Forms;
using Android.Views;
using Java.Lang;
using System.Reflection;
using Android.Util;
using AlertDialog = Android.App.AlertDialog;
using ContextWrapper = Android.Content.ContextWrapper;
using Debug = System.Diagnostics.Debug;
using System.Net;

[assembly: Xamarin.Forms.Dependency(typeof(ErrorReport.Droid.ErrorReportService))]
namespace ErrorReport.Droid
{
    /// <summary>
    /// Shows an error dialog, appends the report to a local text file, then uploads that file over
    /// FTP. A failed upload leaves the report in the local file and does not reach the caller.
    /// </summary>
    public class ErrorReportService : clsIErrorReport
    {
        /// <summary>
        /// This will upload an error report to ftp.
        /// </summary>
        /// <param name="sMessage"></param>
        public void UploadError(string sMessage)
        {
            string sSource = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments);
            // Names carry the time to the second; two reports within the same second share one
            // file, which is appended to.
            string sFilename = $"Error_{DateTime.Now.ToString("yyyyMMdd_HH_mm_ss")}.txt";
            string destFile = System.IO.Path.Combine(sSource, sFilename);
            var ctxContext = Android.App.Application.Context;
            var pkgInfo = ctxContext.PackageManager.GetPackageInfo(ctxContext.PackageName, 0);

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This will store an error file to the 
            /// device then upload it to ftp.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            DisplayError(sMessage);

            // The dialog is requested before anything is written or sent.
            using (var writer = new StreamWriter(destFile, true))
            {
                writer.WriteLine(sMessage + "\n");
                writer.WriteLine("OS: Android\n");
                writer.WriteLine($"OS Version: {Android.OS.Build.VERSION.Release}\n");
                writer.WriteLine($"App Version: {pkgInfo.VersionName}");
                writer.Close();
            }

            try
            {
                FtpWebRequest requestFTPUploader = (FtpWebRequest)WebRequest.Create($"ftp://www.errorreports.example/tggerror/{sFilename}");
                // The report account is a setting of the device, not part of the app.
                requestFTPUploader.Credentials = new NetworkCredential(System.Environment.GetEnvironmentVariable("FTP_USERNAME"), System.Environment.GetEnvironmentVariable("FTP_PASSWORD"));
                requestFTPUploader.EnableSsl = true;
                requestFTPUploader.Method = WebRequestMethods.Ftp.UploadFile;
                requestFTPUploader.UseBinary = true;
                requestFTPUploader.KeepAlive = true;
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(destFile);
                // ContentLength must match the bytes sent, so it is taken from the file written above.
                requestFTPUploader.ContentLength = fileInfo.Length;
                byte[] buffer = new byte[4097];
                int bytes = 0;
                // Each pass sends up to 4097 bytes and counts the length down; an empty file sends
                // nothing.
                int total_bytes = (int)fileInfo.Length;
                using System.IO.FileStream fs = fileInfo.OpenRead();
                using System.IO.Stream rs = requestFTPUploader.GetRequestStream();
                while (total_bytes > 0)
                {
                    bytes = fs.Read(buffer, 0, buffer.Length);
                    rs.Write(buffer, 0, bytes);
                    total_bytes = total_bytes - bytes;
                }
                fs.Close();
                rs.Close();
                FtpWebResponse uploadResponse = (FtpWebResponse)requestFTPUploader.GetResponse();
                uploadResponse.Close();
            }
            catch (System.Exception)
            {
                // Offline or the server unreachable: the report stays in the local file.
            }

        }

        /// <summary>
        /// This will display an error message to the
        /// user.
        /// </summary>
        /// <param name="sError"></param>
        void DisplayError(string sError)
        {
            
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This displays the error in a dialog on the
            /// current activity.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            sError = sError + System.Environment.NewLine + "The app has suffered a critical error & has been reported, it may try to continue run.";
            // GetActivity returns null when no running activity is found.
            Show_Dialog ShowDialog = new Show_Dialog(GetActivity());
            ShowDialog.ShowDialog("Error", sError, false, false, Show_Dialog.MessageResult.OK, Show_Dialog.MessageResult.NONE, Show_Dialog.MessageResult.NONE, Resource.Attribute.AlertDialogIcon);
        }

        /// <summary>
        /// This gets the current active activity.
        /// </summary>
        /// <returns></returns>
        private static Android.App.Activity GetActivity()
        {
            // Reads the framework's private ActivityThread.mActivities map through Java
            // reflection.
            Class activityThreadClass = Class.ForName("android.app.ActivityThread");
            Java.Lang.Object activityThread = activityThreadClass.GetMethod("currentActivityThread").Invoke(null);
            Java.Lang.Reflect.Field activitiesField = activityThreadClass.GetDeclaredField("mActivities");
            activitiesField.Accessible = true;

            var activities = (ArrayMap)activitiesField.Get(activityThread);
            if (activities == null)
            {
                return null;
            }

            // Returns the first record whose paused flag is false, in map order; null if the map
            // is missing or every activity is paused.
            for (int i = 0; i < activities.Values().Count; i++)
            {
                var activityRecord = activities.ValueAt(i);
                var activityRecordClass = activityRecord.Class;
                var pausedField = activityRecordClass.GetDeclaredField("paused");
                pausedField.Accessible = true;
                if (!pausedField.GetBoolean(activityRecord))
                {
                    var activityField = activityRecordClass.GetDeclaredField("activity");
                    activityField.Accessible = true;
                    var activity = (Android.App.Activity)activityField.Get(activityRecord);

                    return activity;
                }
            }

            return null;
        }
    }
}
