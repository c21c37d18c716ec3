using Android.Content.Res;
using Android.Media;
using ErrorReport.Droid;
using Xamarin.Forms;

[assembly: Xamarin.Forms.Dependency(typeof(AudioPlayEx.Droid.AudioService))]
namespace AudioPlayEx.Droid
{
    public class AudioService:TheGrandGrimoire.AudioPlayEx.clsIAudio
    {
        #region Local Variable Declarations
            private MediaPlayer mmpPlayer;
            private ErrorReport.Droid.ErrorReportService mersError = new ErrorReport.Droid.ErrorReportService();
        #endregion
        #region Supporting Routines
        public void PlayAudioFile(string fileName)
        {
            string sMessage;
            try
            {
                // Each call creates a new player and replaces the field, so StopPlay acts only on
                // the most recent one.
                mmpPlayer = new MediaPlayer();
                AssetFileDescriptor fd = Android.App.Application.Context.Assets.OpenFd(fileName);
                // Attached before Prepare, which is synchronous and raises Prepared, so playback
                // starts once loading ends.
                mmpPlayer.Prepared += (s, e) => {
                    mmpPlayer.Start();
                };
                // Offset and length select this asset's bytes within the descriptor.
                mmpPlayer.SetDataSource(fd.FileDescriptor, fd.StartOffset, fd.Length);
                mmpPlayer.Prepare();
            }
            catch (System.Exception ex)
            {
                sMessage = "Error: " + ex.HResult.ToString() + "\n";
                sMessage += "Description: " + ex.Message + "\n";
                sMessage += "Source: " + ex.Source + "\n";
                sMessage += "Module: AudioService.cs\n";
                sMessage += "Routine: PlayAudioFile";
                mersError.UploadError(sMessage);
            }
        }
        public  void StopPlay()
        {
            // Needs PlayAudioFile to have run first; until then the field is null.
            mmpPlayer.Stop();
        }
       
    }
    #endregion
}
