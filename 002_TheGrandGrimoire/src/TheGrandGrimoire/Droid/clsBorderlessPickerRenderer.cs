using System;
using Android.Content;
using Android.Graphics;
using Android.Widget;
using Android.Views;
using Android.App;
using ErrorReport.Droid;
using Android.Graphics.Drawables;
using TheGrandGrimoire.Droid;
using Xamarin.Forms.Platform.Android;
using Xamarin.Forms;

[assembly: ExportRenderer(typeof(TheGrandGrimoire.clsBorderlessPicker), typeof(clsBorderlessPickerRenderer))]
namespace TheGrandGrimoire.Droid
{
    /// <summary>
    /// Renders clsBorderlessPicker without background, margins or padding, and shrinks its font
    /// until the widest expected item fits.
    /// </summary>
    public class clsBorderlessPickerRenderer : PickerRenderer
    {
        static Typeface tfTextTypeface;
        static string sTextTypefaceName;
        ErrorReportService mersError = new ErrorReportService();

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        public static void Init()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TheGrandGrimoire.Droid.clsBorderlessPickerRenderer"/> class.
        /// </summary>
        /// <param name="context">Context.</param>
        public clsBorderlessPickerRenderer(Context context) : base(context)
        {
            AutoPackage = false;
        }

        /// <summary>
        /// Called when [element changed].
        /// </summary>
        /// <param name="e">E.</param>
        protected override void OnElementChanged(ElementChangedEventArgs<Picker> e)
        {
            base.OnElementChanged(e);

            try
            {
                if (e.OldElement == null)
                {
                    Control.Background = null;

                    // The same zero-margin parameters are put on both the renderer and the native
                    // control so neither adds spacing.
                    ViewGroup.MarginLayoutParams lp =
                        new ViewGroup.MarginLayoutParams(Control.LayoutParameters);
                    lp.SetMargins(0, 0, 0, 0);
                    this.LayoutParameters = lp;
                    Control.LayoutParameters = lp;
                    Control.SetPadding(0, 0, 0, 0);
                    this.SetPadding(0, 0, 0, 0);
                    clsBorderlessPicker element = (clsBorderlessPicker)Element;
                    element.ResizeFontToFit += OnElementFontResizeRequested;
                }
            }
            catch (Exception ex)
            {
                string sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: BorderlessPickerRenderer.cs\n";
                sError += "Routine: OnElementChanged";
                mersError.UploadError(sError);
            }
        }

        /// <summary>
        /// Called when [element font resize requested].
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">E.</param>
        void OnElementFontResizeRequested(object sender, EventArgs e)
        {
            clsBorderlessPicker pkrCurrent;
            int iMaxChars;
            double dblCurrentSize;
            double dblMaxWidth;
            double dblSize;
            string sText;

            try
            {
                pkrCurrent = (clsBorderlessPicker)sender;

                iMaxChars = pkrCurrent.MaxWidthItem;
                dblCurrentSize = pkrCurrent.CurrentFontSize;

                // A run of "W" characters, MaxWidthItem long, stands in for the widest possible
                // item; for example 5 gives "WWWWW".
                sText = new string('W', iMaxChars);

                dblMaxWidth = pkrCurrent.WidthRequest;

                dblSize = MeasureTextSize(sText, pkrCurrent.WidthRequest, dblCurrentSize, "Arial").Width;
                // The size drops one unit per pass until the text fits. MeasureTextSize is given
                // WidthRequest as an AtMost limit, so text that does not fit measures the whole
                // width.
                while (dblSize >= (int)dblMaxWidth)
                {
                    dblCurrentSize--;
                    dblSize = MeasureTextSize(sText, pkrCurrent.WidthRequest, dblCurrentSize, "Arial").Width;
                }

                // The size is truncated to a whole number, for example 13.7 becomes 13, and the
                // control and element are kept in agreement.
                pkrCurrent.CurrentFontSize = (int)dblCurrentSize;
                Control.TextSize = (int)dblCurrentSize;

            }
            catch (Exception ex)
            {
                sText = "Error: " + ex.HResult.ToString() + "\n";
                sText += "Description: " + ex.Message + "\n";
                sText += "Source: " + ex.Source + "\n";
                sText += "Module: BorderlessPickerRenderer.cs\n";
                sText += "Routine: OnElementFontResizeRequested";
                mersError.UploadError(sText);
            }
        }

        /// <summary>
        /// Determines how wide the text was based on the font
        /// </summary>
        /// <returns>The text size.</returns>
        /// <param name="sText">S text.</param>
        /// <param name="dblWidth">Dbl width.</param>
        /// <param name="dblFontSize">Dbl font size.</param>
        /// <param name="sFontName">S font name.</param>
        Size MeasureTextSize(string sText, double dblWidth,
            double dblFontSize, string sFontName = null)
        {
            TextView textView;
            int widthSpec;
            int heightSpec;
            Size Results;
            string sError;


            try
            {
                textView = new TextView(Android.App.Application.Context);
                textView.Typeface = GetTypeface(sFontName);
                textView.SetText(sText, TextView.BufferType.Normal);
                // The size is applied in raw pixels, so the value compared above is a pixel
                // measure, not scaled sp.
                textView.SetTextSize(Android.Util.ComplexUnitType.Px, (float)dblFontSize);
                // AtMost caps the measured width at the whole of dblWidth, while Unspecified lets
                // the height grow freely.
                widthSpec = Android.Views.View.MeasureSpec.MakeMeasureSpec((int)dblWidth, MeasureSpecMode.AtMost);
                heightSpec = Android.Views.View.MeasureSpec.MakeMeasureSpec(0, MeasureSpecMode.Unspecified);
                textView.Measure(widthSpec, heightSpec);
                Results = new Size(textView.MeasuredWidth, textView.MeasuredHeight);
            }
            catch (Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: BorderlessPickerRenderer.cs\n";
                sError += "Routine: MeasureTextSize";
                mersError.UploadError(sError);
                // A failed measure returns a zero Size.
                Results = default(Size);
            }
            return Results;
        }

        /// <summary>
        /// Gets the type of the typeface.
        /// </summary>
        /// <returns>The typeface.</returns>
        /// <param name="sFontName">S font name.</param>
        static Typeface GetTypeface(string sFontName)
        {
            if (sFontName == null)
            {
                return Typeface.Default;
            }
            // The typeface of the last font name is cached for all instances; a different name
            // makes a new one.
            if (tfTextTypeface == null || sFontName != sTextTypefaceName)
            {
                tfTextTypeface = Typeface.Create(sFontName, TypefaceStyle.Normal);
                sTextTypefaceName = sFontName;
            }
            return tfTextTypeface;
        }
    }
}
