/*
 * Gives the shared code two image operations through the DependencyService. The first lets the
 * user pick an image in the system chooser and copies it to Assets/CustomBackground.jpg under the
 * personal folder. The second reads a file from that same Assets folder into memory. The pick
 * hands control to MainActivity through StartActivityForResult with PickImageId, then waits on the
 * TaskCompletionSource it places on MainActivity.Instance. Both methods report failures through
 * ErrorReportService and give the caller an empty string or null instead of an exception.
 */
using System;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using System.IO;
using TheGrandGrimoire.GalleryPicker;
using TheGrandGrimoire.Droid;
using ErrorReport.Droid;
using Android.Content.Res;

[assembly: Xamarin.Forms.Dependency(typeof(GalleryPicker.Droid.PicturePickerService))]
namespace GalleryPicker.Droid
{
    public class PicturePickerService : IPicturePicker
    {
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();
        private Context mctxContext = Android.App.Application.Context;

        public async Task<string> GetImageFromGallery()
        {
            string sReturn = string.Empty;
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This function selects an image via intent & returns 
            /// the stream, furthermore default file type
            /// is that of jpg.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                Intent imageIntent = new Android.Content.Intent();
                imageIntent.SetType("image/*");
                imageIntent.SetAction(Android.Content.Intent.ActionGetContent);
                MainActivity activity = MainActivity.Instance;
                activity.StartActivityForResult(Android.Content.Intent.CreateChooser(imageIntent, "Select Picture"), MainActivity.PickImageId);

                // The await below finishes only when something completes this source with a stream
                // or with null.
                activity.PickImageTaskCompletionSource = new TaskCompletionSource<Stream>();
                using Stream imageStream = await activity.PickImageTaskCompletionSource.Task;

                // A null stream means no image came back, so nothing is written.
                if (imageStream != null)
                {
                    // Assets is created on first use so that File.Create has a folder to write
                    // into.
                    var path = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), "Assets");
                    if (!Directory.Exists(path))
                    {
                        Directory.CreateDirectory(path);
                    }
                    // The file name is fixed, so each pick overwrites the previous image.
                    path = System.IO.Path.Combine(path, "CustomBackground.jpg");
                    using var fs = File.Create(path);
                    imageStream.CopyTo(fs);
                    imageStream.Close();
                    fs.Close();
                    // "jpg" is returned whatever format the picked image had, matching the fixed
                    // file name.
                    sReturn = "jpg";
                }
                else
                {
                    sReturn = "";
                }
                return sReturn;

            }
            catch (System.Exception ex)
            {
                // The report holds the HResult, message, source, module and routine, one per line.
                sError = "Error: " + ex.HResult.ToString() + System.Environment.NewLine;
                sError += "Description: " + ex.Message + System.Environment.NewLine;
                sError += "Source: " + ex.Source + System.Environment.NewLine;
                sError += "Module: PictureService.cs" + System.Environment.NewLine;
                sError += "Routine: GetImageFromGallery";
                mersError.UploadError(sError);
            }

            // Reached after a failure, where sReturn is still empty, because every assignment
            // comes right before a return.
            return sReturn;
        }

        /// <summary>
        /// This returns a file from another file.
        /// </summary>
        public Stream GetImageFromFile(string sFile)
        {
            Stream imageStream = null;
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This selects an image as a stream out of the
            /// Assets folder.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // The sFile path is taken relative to the same Assets folder that
                // GetImageFromGallery writes to, e.g. "CustomBackground.jpg".
                FileStream fs = new FileStream(System.IO.Path.Combine(System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), "Assets"), sFile), FileMode.Open, FileAccess.Read);
                // The whole file is read into one array, so its length must fit in an Int32.
                Byte[] sb = new Byte[Convert.ToInt32(fs.Length)];
                fs.Read(sb, 0, Convert.ToInt32(fs.Length));
                fs.Close();
                // The caller gets an in-memory copy, with the file already closed.
                imageStream = new System.IO.MemoryStream(sb);
            }
            catch (System.Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + System.Environment.NewLine;
                sError += "Description: " + ex.Message + System.Environment.NewLine;
                sError += "Source: " + ex.Source + System.Environment.NewLine;
                sError += "Module: PictureService.cs.cs" + System.Environment.NewLine;
                sError += "Routine: GetImageFromFileAsync";
                mersError.UploadError(sError);
            }

            // Null when any step failed, for example when the file does not exist.
            return imageStream;
        }
    }
}
