/*
 * Reads a file from the Android app's assets and returns its whole contents as a Base64 string. It
 * is registered with the Xamarin.Forms DependencyService as the clsIBase64Image implementation.
 * Failures are reported through ErrorReportService, and the caller then gets an empty string.
 */
using System;

using ErrorReport.Droid;

using Android.Content;
using Android.App;
using System.IO;


[assembly: Xamarin.Forms.Dependency(typeof(Base64ImageConvert.Droid.Base64ImageService))]
namespace Base64ImageConvert.Droid
{
    public class Base64ImageService : TheGrandGrimoire.Base64ImageConvert.clsIBase64Image
    {
        #region Local Variable Declarations
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReport.Droid.ErrorReportService();
        /// <summary>
        /// Application context, used only to reach its asset manager.
        /// </summary>
        private Android.Content.Context mctxContext = Application.Context;
        #endregion

        #region Core Routines
        /// <summary>
        /// Return Image as encoded string
        /// </summary>
        /// <param name="sFile">Name of File Including Path</param>
        /// <returns>Strng encoded image</returns>
        public string GetImageString(string sFile)
        {
            // Stays empty if any step throws, so the caller receives string.Empty instead of an
            // exception.
            string sReturn = string.Empty;
            string sMessage;

            try
            {
                Stream iStream = mctxContext.Assets.Open(sFile);
                MemoryStream memory = new MemoryStream();

                // The asset is copied into memory first so that ToArray yields one byte array of
                // the whole file. Base64 output is 4 characters per 3 input bytes, rounded up with
                // padding: a 3-byte file gives 4 characters and a 4-byte file gives 8.
                iStream.CopyTo(memory);
                byte[] bytedata = memory.ToArray();
                memory.Close();
                iStream.Close();
                sReturn = System.Convert.ToBase64String(bytedata);
            }
            catch (Exception ex)
            {
                sMessage = "Error: " + ex.HResult.ToString() + "\n";
                sMessage += "Description: " + ex.Message + "\n";
                sMessage += "Source: " + ex.Source + "\n";
                sMessage += "Module: Base64ImageServices.cs\n";
                sMessage += "Routine: GetImageString";
                mersError.UploadError(sMessage);
            }

            return sReturn;
        }
        #endregion

    }
}
