/*
 * Android renderer for clsBorderlessEntry that removes the native background and padding from the
 * text box and lets the shared element ask for the soft keyboard to be hidden. When the first
 * element attaches, OnElementChanged subscribes HideKeyboard to the element's HideKeyboardEvent.
 * HideKeyboard then works through the context passed to the constructor.
 */
using System;
using System.ComponentModel;
using Android.Content;
using Android.Graphics.Drawables;
using Android.Views;
using Android.Views.InputMethods;
using ErrorReport.Droid;
using TheGrandGrimoire.Droid;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(TheGrandGrimoire.clsBorderlessEntry), typeof(clsBorderlessEntryRenderer))]
namespace TheGrandGrimoire.Droid
{
    public class clsBorderlessEntryRenderer : EntryRenderer
    {
        // Fields
        Context mconCurrent;
        ErrorReportService mersError = new ErrorReportService();

        /// <summary>
        /// The context is kept because HideKeyboard needs it as an Activity to find the focused
        /// view.
        /// </summary>
        public clsBorderlessEntryRenderer(Context context) : base(context)
        {
            AutoPackage = false;
            mconCurrent = context;
        }
            
        /// <summary>
        /// Sets up how the entry should look and behave
        /// </summary>
        protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
        {
            base.OnElementChanged(e);

            try
            {
                // Setup runs only when the renderer gets its first element, so the handler is
                // added once per renderer.
                if (e.OldElement == null)
                {
                    // Clearing the background removes the native underline and border drawn around
                    // the text.
                    Control.Background = null;
                    clsBorderlessEntry entry = (clsBorderlessEntry)Element;
                    Control.SetPadding(0, 0, 0, 0);
                    entry.HideKeyboardEvent += HideKeyboard;
                }
            }
            catch (Exception ex)
            {
                string sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: BorderlessEntryRenderer.cs\n";
                sError += "Routine: OnElementChanged";
                mersError.UploadError(sError);
            }
        }

        /// <summary>
        /// Hides the keyboard
        /// </summary>
        public void HideKeyboard(object sender, EventArgs e)
        {
            InputMethodManager imm;
            Android.Views.View view;
            Android.App.Activity act;

            try
            {
                // If the context is not an Activity, act is null, the next line throws, and the
                // failure is reported instead of the keyboard being hidden.
                act = mconCurrent as Android.App.Activity;
                view = act.CurrentFocus;

                imm = mconCurrent.GetSystemService(Context.InputMethodService) as InputMethodManager;

                // With no focused view there is no window token to pass, so nothing is hidden.
                if (imm != null && view != null)
                {
                    imm.HideSoftInputFromWindow(view.WindowToken, HideSoftInputFlags.None);
                }
            }
            catch (Exception ex)
            {
                string sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: BorderlessEntryRenderer.cs\n";
                sError += "Routine: OnElementChanged";
                mersError.UploadError(sError);
            }
        }

    }
}
