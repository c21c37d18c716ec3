using System.Threading.Tasks;
using Android.App;

namespace ErrorReport.Droid
{
    /// <summary>
    /// Shows a message in an Android alert dialog with up to three buttons; the task ends with the
    /// button that was pressed.
    /// </summary>
    public class Show_Dialog
    {
        public enum MessageResult { NONE, OK }

        private readonly Activity mactActivity;

        public Show_Dialog(Activity activity)
        {
            mactActivity = activity;
        }

        public Task<MessageResult> ShowDialog(string sTitle, string sMessage, bool bCancelable, bool bInverseBackground,
            MessageResult mrPositive, MessageResult mrNegative, MessageResult mrNeutral, int iIconAttribute)
        {
            var tcsResult = new TaskCompletionSource<MessageResult>();
            var builder = new AlertDialog.Builder(mactActivity);

            builder.SetIconAttribute(iIconAttribute);
            builder.SetTitle(sTitle);
            builder.SetMessage(sMessage);
            builder.SetInverseBackgroundForced(bInverseBackground);
            builder.SetCancelable(bCancelable);

            // A button is shown only for a result other than NONE.
            if (mrPositive != MessageResult.NONE)
                builder.SetPositiveButton(mrPositive.ToString(), (s, e) => tcsResult.TrySetResult(mrPositive));
            if (mrNegative != MessageResult.NONE)
                builder.SetNegativeButton(mrNegative.ToString(), (s, e) => tcsResult.TrySetResult(mrNegative));
            if (mrNeutral != MessageResult.NONE)
                builder.SetNeutralButton(mrNeutral.ToString(), (s, e) => tcsResult.TrySetResult(mrNeutral));

            builder.Show();
            return tcsResult.Task;
        }
    }
}
