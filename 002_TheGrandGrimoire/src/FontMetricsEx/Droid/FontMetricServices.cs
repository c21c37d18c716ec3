using Android.Graphics;
using Android.Widget;
using ErrorReport.Droid;
using TheGrandGrimoire.FontMetricsEx;
using Xamarin.Forms;

[assembly: Xamarin.Forms.Dependency(typeof(FontMetricsEx.Droid.FontMetricServices))]
namespace FontMetricsEx.Droid
{
    /// <summary>
    /// Measures how large text renders in a TextView of a given maximum width.
    /// </summary>
    public class FontMetricServices : clsIFontMetrics
    {
        static Android.Graphics.Typeface tfTextTypeface;
        static string sTextTypefaceName;
        /// <summary>
        /// This measures a text to size.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="width"></param>
        /// <param name="fontSize"></param>
        /// <param name="fontName"></param>
        public Size MeasureTextSize(string text, double width, double fontSize, string fontName = null)
        {
            var textView = new TextView(Android.App.Application.Context);
            textView.Typeface = GetTypeface(fontName);
            textView.SetText(text, TextView.BufferType.Normal);
            // fontSize is taken as raw pixels, not scaled sp.
            textView.SetTextSize(Android.Util.ComplexUnitType.Px, (float)fontSize);

            // AtMost lets the text wrap at width; the unspecified height yields the full wrapped
            // height.
            var widthMeasureSpec = Android.Views.View.MeasureSpec.MakeMeasureSpec((int)width, Android.Views.MeasureSpecMode.AtMost);
            var heightMeasureSpec = Android.Views.View.MeasureSpec.MakeMeasureSpec(0, Android.Views.MeasureSpecMode.Unspecified);
            textView.Measure(widthMeasureSpec, heightMeasureSpec);

            return new Size(textView.MeasuredWidth, textView.MeasuredHeight);
        }

        /// <summary>
        /// This controls the font type.
        /// </summary>
        /// <param name="sFontName"></param>
        /// <returns></returns>
        static Android.Graphics.Typeface GetTypeface(string sFontName)
        {
            if (sFontName == null)
            {
                return Android.Graphics.Typeface.Default;
            }

            // The typeface of the last font name is cached; a different name makes a new one.
            // Null always gives the default.
            if (tfTextTypeface == null || sFontName != sTextTypefaceName)
            {
                tfTextTypeface = Android.Graphics.Typeface.Create(sFontName, Android.Graphics.TypefaceStyle.Normal);
                sTextTypefaceName = sFontName;
            }

            return tfTextTypeface;
        }
    }
}
