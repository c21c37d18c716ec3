/*
 * Swaps in a renderer for clsTransparentWebView that makes the native Android WebView's background
 * transparent and hides its vertical scroll bar. The change is made in OnElementChanged after the
 * base renderer has set up Control. Any exception there is formatted, reported through
 * ErrorReportService and not rethrown.
 */
using Android.Content;
using Android.Graphics;
using ErrorReport.Droid;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(TheGrandGrimoire.TransparentWebViewXamForms.clsTransparentWebView), typeof(TransparentWebViewXF.Droid.TransparentWebViewRenderer))]
namespace TransparentWebViewXF.Droid
{
    public class TransparentWebViewRenderer : WebViewRenderer
    {
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();

        public TransparentWebViewRenderer(Context context) : base(context)
        {
            // Child element packaging is off; the base WebView renderer supplies the native view.
            AutoPackage = false;
        }

        protected override void OnElementChanged(ElementChangedEventArgs<WebView> e)
        {
            // The base call comes first because it sets up Control, which the lines below change.
            base.OnElementChanged(e);
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            ///
            /// This converts the webview to a transparent
            /// renderer and does error handling.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 

            try
            {
                // This runs on every element change, so a reused renderer keeps the transparent
                // background.
                Control.SetBackgroundColor(Android.Graphics.Color.Transparent);
                Control.VerticalScrollBarEnabled = false;
            }
            catch (Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: TransparentWebViewRenderer.cs\n";
                sError += "Routine: OnElementChanged";
                mersError.UploadError(sError);
            }
        }
    }
}
