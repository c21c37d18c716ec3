// Stand-in for Mono.Android's views and widgets: a tree of native views that the device screen reads,
// text measured from its length and size, and Html.FromHtml as the text with its tags removed.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Util;

namespace Android.Views
{
    public enum WindowFeatures { ActionBar = 8 }

    [Flags]
    public enum WindowManagerFlags { Fullscreen = 1024 }

    public enum StatusBarVisibility { Visible = 0 }

    [Flags]
    public enum SystemUiFlags { LowProfile = 1, HideNavigation = 2, Fullscreen = 4, Immersive = 2048, ImmersiveSticky = 4096 }

    public enum MeasureSpecMode { Unspecified = 0, Exactly = 0x40000000, AtMost = int.MinValue }

    public enum ViewStates { Visible = 0, Invisible = 4, Gone = 8 }

    public class Window : Java.Lang.Object
    {
        public View DecorView { get; } = new View(null);

        /// <summary>
        /// Always returns true and changes nothing, where Android's RequestFeature turns the
        /// feature on for the window.
        /// </summary>
        public bool RequestFeature(WindowFeatures feature) => true;

        public void SetFlags(WindowManagerFlags flags, WindowManagerFlags mask) { }
    }

    public class View : Java.Lang.Object
    {
        public View(Context context) => Context = context;

        public Context Context { get; }
        public ViewGroup.LayoutParams LayoutParameters { get; set; } = new ViewGroup.LayoutParams();
        public Drawable Background { get; set; }
        public Color BackgroundColor { get; private set; }
        public bool VerticalScrollBarEnabled { get; set; } = true;
        public ViewStates Visibility { get; set; }
        public Java.Lang.Object Tag { get; set; }
        public StatusBarVisibility SystemUiVisibility { get; set; }
        /// <summary>
        /// Always null here, as if the view were never attached to a window, so
        /// HideSoftInputFromWindow below always returns false.
        /// </summary>
        public IBinder WindowToken => null;
        public int MeasuredWidth { get; protected set; }
        public int MeasuredHeight { get; protected set; }

        public event EventHandler Click;

        /// <summary>
        /// Padding is dropped, so unlike Android it takes no part in measuring.
        /// </summary>
        public void SetPadding(int iLeft, int iTop, int iRight, int iBottom) { }

        public void SetBackgroundColor(Color clrBackground) => BackgroundColor = clrBackground;

        public void SetMinimumWidth(int iWidth) { }

        public void SetMinimumHeight(int iHeight) { }

        public bool PerformClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
            return Click != null;
        }

        public void Measure(int iWidthSpec, int iHeightSpec) => OnMeasure(iWidthSpec, iHeightSpec);

        protected virtual void OnMeasure(int iWidthSpec, int iHeightSpec)
        {
            MeasuredWidth = MeasureSpec.GetSize(iWidthSpec);
            MeasuredHeight = MeasureSpec.GetSize(iHeightSpec);
        }

        public static class MeasureSpec
        {
            public static int MakeMeasureSpec(int iSize, MeasureSpecMode mode) => (iSize & 0x3FFFFFFF) | (int)mode;

            public static int GetSize(int iSpec) => iSpec & 0x3FFFFFFF;

            public static MeasureSpecMode GetMode(int iSpec) => (MeasureSpecMode)(iSpec & ~0x3FFFFFFF);
        }
    }

    public class ViewGroup : View
    {
        private readonly List<View> mlstChildren = new List<View>();

        public ViewGroup(Context context) : base(context) { }

        public IReadOnlyList<View> Children => mlstChildren;

        public void AddView(View child) => AddView(child, child.LayoutParameters);

        public void AddView(View child, LayoutParams lpChild)
        {
            child.LayoutParameters = lpChild;
            mlstChildren.Add(child);
        }

        public void RemoveView(View child) => mlstChildren.Remove(child);

        public class LayoutParams : Java.Lang.Object { }

        public class MarginLayoutParams : LayoutParams
        {
            public MarginLayoutParams(LayoutParams source) { }

            public void SetMargins(int iLeft, int iTop, int iRight, int iBottom) { }
        }
    }
}

namespace Android.Views.InputMethods
{
    public enum HideSoftInputFlags { None = 0 }

    public class InputMethodManager : Java.Lang.Object
    {
        public bool HideSoftInputFromWindow(IBinder windowToken, HideSoftInputFlags flags) => windowToken != null;
    }
}

namespace Android.Widget
{
    using Android.Views;

    public class TextView : View
    {
        public TextView(Context context) : base(context) { }

        public string Text { get; set; } = string.Empty;
        public Typeface Typeface { get; set; } = Typeface.Default;
        /// <summary>In pixels; Android's default is 14 sp.</summary>
        public float TextSize { get; set; } = 14 * 2.625f;

        public enum BufferType { Normal, Spannable, Editable }

        public void SetText(string sText, BufferType type) => Text = sText ?? string.Empty;

        public void SetText(Android.Text.ISpanned text, BufferType type) => Text = text.ToString();

        /// <summary>
        /// Any unit but Px is scaled by one fixed factor of 2.625, where Android converts by the
        /// unit's kind and the display's metrics.
        /// </summary>
        public void SetTextSize(ComplexUnitType unit, float fSize) => TextSize = unit == ComplexUnitType.Px ? fSize : fSize * 2.625f;

        /// <summary>
        /// The color is not kept.
        /// </summary>
        public void SetTextColor(Color clrText) { }

        public void SetHighlightColor(Color clrHighlight) { }

        /// <summary>
        /// The style is dropped and only the family name carries over, unlike Android, which gives
        /// a bold face for Bold.
        /// </summary>
        public void SetTypeface(Typeface tfFace, TypefaceStyle style) => Typeface = Typeface.Create(tfFace?.Name, style);

        /// <summary>A glyph's width as a share of the text size: wide capitals, narrow small letters and punctuation.</summary>
        private static double GlyphWidth(char c) =>
            c == 'W' || c == 'M' ? 0.9 : char.IsUpper(c) || char.IsDigit(c) ? 0.65 : char.IsLower(c) ? 0.5 : 0.3;

        /// <summary>Each line is as wide as its glyphs and 1.2 of the text size high; the text wraps at an AtMost or Exactly width.</summary>
        protected override void OnMeasure(int iWidthSpec, int iHeightSpec)
        {
            var widths = Text.Split('\n').Select(l => l.Sum(GlyphWidth) * TextSize).ToList();
            int iLimit = MeasureSpec.GetSize(iWidthSpec);
            bool bBounded = MeasureSpec.GetMode(iWidthSpec) != MeasureSpecMode.Unspecified;
            double dblWidth = bBounded ? Math.Min(widths.Max(), iLimit) : widths.Max();
            // Wrapping goes by width ratio, not by word breaks: a 250-pixel line under a 100-pixel
            // AtMost limit counts as 3 lines.
            int iLines = widths.Sum(w => dblWidth > 0 ? Math.Max(1, (int)Math.Ceiling(w / dblWidth)) : 1);
            MeasuredWidth = (int)Math.Ceiling(MeasureSpec.GetMode(iWidthSpec) == MeasureSpecMode.Exactly ? iLimit : dblWidth);
            MeasuredHeight = (int)Math.Ceiling(iLines * TextSize * 1.2);
        }
    }

    public class EditText : TextView
    {
        public EditText(Context context) : base(context) { }
    }

    public class CompoundButton : TextView
    {
        private bool mbChecked;

        public CompoundButton(Context context) : base(context) { }

        public bool Checked
        {
            get => mbChecked;
            set
            {
                if (mbChecked == value)
                    return;
                mbChecked = value;
                CheckedChange?.Invoke(this, new CheckedChangeEventArgs());
            }
        }

        public event EventHandler<CheckedChangeEventArgs> CheckedChange;

        public class CheckedChangeEventArgs : EventArgs { }
    }

    public class CheckBox : CompoundButton
    {
        public CheckBox(Context context) : base(context) { }
    }

    public class ScrollView : ViewGroup
    {
        public ScrollView(Context context) : base(context) { }
    }

    public class GridLayout : ViewGroup
    {
        public GridLayout(Context context) : base(context) { }

        public int ColumnCount { get; set; }
        public int RowCount { get; set; }

        /// <summary>Cells are taken in the order views are added, so a spec only has to exist.</summary>
        public static Spec InvokeSpec(int iStart, int iSize) => new Spec();

        public class Spec : Java.Lang.Object { }

        public new class LayoutParams : MarginLayoutParams
        {
            public LayoutParams(Spec rowSpec, Spec columnSpec) : base(null) { }
        }
    }
}

namespace Android.Webkit
{
    public class WebView : Android.Views.ViewGroup
    {
        // A web view starts opaque white, as Android's does.
        public WebView(Context context) : base(context) => SetBackgroundColor(new Android.Graphics.Color(255, 255, 255, 255));
    }
}

namespace Android.Graphics
{
    public enum TypefaceStyle { Normal = 0, Bold = 1 }

    public struct Color
    {
        public Color(int iRed, int iGreen, int iBlue, int iAlpha)
        {
            R = (byte)iRed;
            G = (byte)iGreen;
            B = (byte)iBlue;
            A = (byte)iAlpha;
        }

        public byte A { get; }
        public byte R { get; }
        public byte G { get; }
        public byte B { get; }

        public static Color Transparent => new Color(0, 0, 0, 0);
    }

    public class Typeface : Java.Lang.Object
    {
        private Typeface(string sName) => Name = sName;

        internal string Name { get; }

        public static Typeface Default { get; } = new Typeface("sans-serif");

        public static Typeface Create(string sFamilyName, TypefaceStyle style) => new Typeface(sFamilyName ?? Default.Name);
    }
}

namespace Android.Graphics.Drawables
{
    public class Drawable : Java.Lang.Object { }
}

namespace Android.Text
{
    public interface ISpanned { }

    public enum FromHtmlOptions { ModeLegacy = 0 }

    public static class Html
    {
        /// <summary>The text with white space folded and its tags removed, line breaks for br and paragraph ends, entities decoded.</summary>
        public static ISpanned FromHtml(string sSource, FromHtmlOptions flags)
        {
            // Only plain text is kept, while Android's FromHtml returns styled spans for tags such
            // as b and i.
            string sText = Regex.Replace(sSource ?? string.Empty, @"\s+", " ");
            sText = Regex.Replace(sText, @"<\s*br\s*/?\s*>|</\s*p\s*>", "\n", RegexOptions.IgnoreCase);
            sText = Regex.Replace(sText, "<[^>]*>", string.Empty);
            return new Spanned(System.Net.WebUtility.HtmlDecode(sText));
        }

        [Obsolete]
        public static ISpanned FromHtml(string sSource) => FromHtml(sSource, FromHtmlOptions.ModeLegacy);

        private sealed class Spanned : Java.Lang.Object, ISpanned
        {
            private readonly string msText;

            public Spanned(string sText) => msText = sText;

            public override string ToString() => msText;
        }
    }
}
