/*
 * Stores single values in Android SharedPreferences, one private preferences file per key, with
 * the key used as both the file name and the entry name. WriteValue stores strings, booleans and
 * ints. ReadValue tries string, then int, then boolean, relying on each typed getter to throw when
 * the stored type differs. Write failures are reported through ErrorReportService; a failed read
 * moves on to the next type.
 */
using TheGrandGrimoire.RegistryEditor;
using Android.Content;
using ErrorReport.Droid;
using Android.App;

[assembly: Xamarin.Forms.Dependency(typeof(RegistryEditor.Droid.RegistryService))]
namespace RegistryEditor.Droid
{
    public class RegistryService : clsIRegistry
    {
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();

        public void WriteValue(string sKey, object objValue)
        {
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This stores values to the registry.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // For example, the key "Theme" opens the file "Theme" and writes the entry
                // "Theme".
                var prefs = Application.Context.GetSharedPreferences(sKey, FileCreationMode.Private);
                var prefEditor = prefs.Edit();
                // Values of any other type, such as a double, add nothing, so Commit writes no
                // change.
                if (objValue is string)
                {
                    prefEditor.PutString(sKey, (string)objValue);
                }
                else if (objValue is bool)
                {
                    prefEditor.PutBoolean(sKey, (bool)objValue);
                }
                else if (objValue is int)
                {
                    prefEditor.PutInt(sKey, (int)objValue);
                }
                // Commit writes to storage synchronously before returning.
                prefEditor.Commit();
            }
            catch (System.Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: RegistryServices.cs\n";
                sError += "Routine: WriteValue";
                mersError.UploadError(sError);
            }
        }

        /// <summary>
        /// This reads values from the registry.
        /// </summary>
        /// <param name="sKey"></param>
        /// <returns></returns>
        public object ReadValue(string sKey)
        {
            try
            {
                // A missing key returns null here without throwing, so the int and boolean reads
                // run only when a non-string value is stored. For example, a stored int 5 makes
                // GetString throw and GetInt return 5.
                return Application.Context.GetSharedPreferences(sKey, FileCreationMode.Private).GetString(sKey, null);
            }
            catch
            {
                try
                {
                    return Application.Context.GetSharedPreferences(sKey, FileCreationMode.Private).GetInt(sKey, 0);
                }
                catch
                {
                    // If the boolean read also throws, the exception reaches the caller.
                    return Application.Context.GetSharedPreferences(sKey, FileCreationMode.Private).GetBoolean(sKey, false);
                }
            }
        }
    }
}
