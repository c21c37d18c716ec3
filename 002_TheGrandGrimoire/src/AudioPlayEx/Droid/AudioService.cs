/*
 * Plays sound files from the Android app's assets and is registered with the Xamarin.Forms
 * DependencyService as the clsIAudio implementation. One MediaPlayer is kept in a field and shared
 * by both methods. PlayAudioFile opens the asset's file descriptor, gives its offset and length to
 * a new player, and starts that player once it is prepared. StopPlay stops and releases whatever
 * player is current. Any exception in PlayAudioFile becomes a text report that is passed to
 * ErrorReportService.UploadError.
 */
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
            /// <summary>
            /// Reporter used for failures caught in PlayAudioFile.
            /// </summary>
            private ErrorReport.Droid.ErrorReportService mersError = new ErrorReport.Droid.ErrorReportService();
        #endregion
        #region Supporting Routines
        public void PlayAudioFile(string fileName)
        {
            string sMessage;
            try
            {
                // Each call stops and releases the player before it, so only one ever plays.
                StopPlay();
                mmpPlayer = new MediaPlayer();
                AssetFileDescriptor fd = Android.App.Application.Context.Assets.OpenFd(fileName);
                // The handler is attached before Prepare so that playback starts as soon as the
                // player reports it is ready.
                mmpPlayer.Prepared += (s, e) => {
                    mmpPlayer.Start();
                };
                // StartOffset and Length restrict the player to this asset's bytes inside the
                // package file, which can hold other data around them.
                mmpPlayer.SetDataSource(fd.FileDescriptor, fd.StartOffset, fd.Length);
                fd.Close();
                mmpPlayer.Prepare();
            }
            catch (System.Exception ex)
            {
                // The report lists the HResult, message and source, then the module and routine
                // names, one item per line.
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
            // Nothing to stop until PlayAudioFile has run; a stopped player is released.
            mmpPlayer?.Stop();
            mmpPlayer?.Release();
            mmpPlayer = null;
        }
       
    }
    #endregion
}
