using TheGrandGrimoire.Droid;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using ErrorReport.Droid;
using Android.Text;
using Android.Content;

[assembly: ExportRenderer(typeof(TheGrandGrimoire.HtmlFormattedLabelXamForms.clsHtmlFormattedLabel), typeof(clsHtmlFormattedLabelRenderer))]
namespace TheGrandGrimoire.Droid
{
    /// <summary>
    /// Label renderer for clsHtmlFormattedLabel that converts HTML source into styled Android text.
    /// </summary>
    public class clsHtmlFormattedLabelRenderer : LabelRenderer
    {
        // Fields
        ErrorReportService mersError = new ErrorReportService();
        /// <summary>
        /// Initializes a new instance of the <see cref="clsHtmlFormattedLabelRenderer"/> class.
        /// </summary>
        /// <param name="context">context.</param>
        public clsHtmlFormattedLabelRenderer(Context context) : base(context)
        {
            AutoPackage = false;
        }

        /// <summary>
        /// Shows the element's HTML source as rendered text.
        /// </summary>
        protected override void OnElementChanged(ElementChangedEventArgs<Label> e)
        {
            base.OnElementChanged(e);

            if (e.NewElement != null)
            {
                Control.SetText(FromHtml(Element.Text), Android.Widget.TextView.BufferType.Spannable);
            }
        }

        /// <summary>
        /// Converts to rendered HTML string.
        /// </summary>
        /// <returns>Rendered HTML string.</returns>
        /// <param name="source">HTML sourced string.</param>
        #pragma warning disable 618
        ISpanned FromHtml(string source)
        {
            // API 24 added the overload that takes flags. Older versions use the single-argument
            // call, which is obsolete, so warning 618 is disabled.
            if (Android.OS.Build.VERSION.SdkInt >= Android.OS.BuildVersionCodes.N)
            {
                return Android.Text.Html.FromHtml(source, FromHtmlOptions.ModeLegacy);
            }
            return Android.Text.Html.FromHtml(source);
        }
        #pragma warning restore 618
    }
}
