// Stand-in for the phone: prepares the data folder, starts the app's launcher activity, shows the current page
// as text (one numbered line a visible element) and takes typed touches. Tests drive the app through it too.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Android.App;
using Android.Widget;
using StandIn;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Application = Xamarin.Forms.Application;
using CheckBox = Xamarin.Forms.CheckBox;
using Switch = Xamarin.Forms.Switch;

namespace DeviceStandIn
{
    public class Phone
    {
        private readonly string msDataDir;
        private readonly bool mbPowerSaver;
        private readonly List<(string Number, Element Element)> mlstShown = new List<(string, Element)>();
        private readonly List<(string Number, Android.Widget.CheckBox Box, TextView Text)> mlstRows = new List<(string, Android.Widget.CheckBox, TextView)>();

        public Phone(string sDataDir, bool bPowerSaver = false)
        {
            msDataDir = sDataDir;
            mbPowerSaver = bPowerSaver;
        }

        public bool Running { get; private set; }

        public Page Page => Application.Current?.MainPage;

        /// <summary>Prepares the data folder and starts the activity the app marks as its launcher.</summary>
        public string Start()
        {
            Host.Reset(msDataDir, mbPowerSaver);
            Host.Launch(LauncherActivity());
            Running = true;
            return Screen();
        }

        /// <summary>
        /// A device starts the activity its manifest marks as launcher; here every loadable DLL in
        /// the program folder that references the Android assembly is searched for a type whose
        /// ActivityAttribute has MainLauncher set, and Single throws unless exactly one is found.
        /// </summary>
        private static Type LauncherActivity() =>
            Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
                .Select(f => { try { return Assembly.LoadFrom(f); } catch (BadImageFormatException) { return null; } })
                .Where(a => a != null && a.GetReferencedAssemblies().Any(r => r.Name == typeof(Activity).Assembly.GetName().Name))
                .SelectMany(a => a.GetTypes())
                .Single(t => t.GetCustomAttribute<ActivityAttribute>()?.MainLauncher == true);

        /// <summary>Carries out one typed command and returns the screen after it.</summary>
        public string Do(string sCommand)
        {
            var words = sCommand.Trim().Split(' ', 2);
            string sArgs = words.Length > 1 ? words[1].Trim() : string.Empty;
            string sResult;
            try
            {
                sResult = Run(words[0].ToLowerInvariant(), sArgs);
                Host.Pump();
            }
            catch (Exception ex)
            {
                sResult = "ERROR " + ex.Message;
            }
            return (sResult.Length > 0 ? sResult + "\n" : string.Empty) + Screen();
        }

        private string Run(string sVerb, string sArgs)
        {
            switch (sVerb)
            {
                case "screen":
                    return string.Empty;
                case "wait":
                    Host.Advance(long.Parse(sArgs, CultureInfo.InvariantCulture));
                    return string.Empty;
                case "yes":
                case "ok":
                case "no":
                    return Host.Answer(sVerb != "no") ? string.Empty : "no dialog is open";
                case "back":
                    if (Host.Answer(false))
                        return string.Empty;
                    // When the page does not handle Back, the app counts as closed, and Program's
                    // loop stops reading commands.
                    if (!Page.SendBackButtonPressed())
                        Running = false;
                    return Running ? string.Empty : "the app was closed";
                case "gallery":
                    return Host.AnswerChooser(sArgs == "cancel" ? null : sArgs) ? string.Empty : "no chooser is open";
            }
            if (Host.Dialogs.Any(d => !(d is Platform.PickerDialog)) && sVerb != "pick")
                return "answer the open dialog first";
            string sName = sArgs;
            string sRest = string.Empty;
            if (sVerb == "swipe" || sVerb == "pan" || sVerb == "type" || sVerb == "pick")
            {
                int i = sVerb == "pan" ? sArgs.LastIndexOf(' ', Math.Max(sArgs.LastIndexOf(' ') - 1, 0)) : sVerb == "type" ? sArgs.IndexOf(' ') : sArgs.LastIndexOf(' ');
                sName = i < 0 ? sArgs : sArgs.Substring(0, i);
                sRest = i < 0 ? string.Empty : sArgs.Substring(i + 1);
            }
            var row = mlstRows.FirstOrDefault(r => r.Number == sName || r.Text.Text == sName);
            if (row.Text != null && (sVerb == "tap" || sVerb == "check"))
            {
                if (sVerb == "tap")
                    row.Text.PerformClick();
                else
                    row.Box.Checked = !row.Box.Checked;
                return string.Empty;
            }
            var element = Find(sName) ?? throw new ArgumentException("nothing on the screen is named " + sName);
            var view = element as View;
            switch (sVerb)
            {
                case "tap":
                    return Tap(element);
                case "check" when element is CheckBox chk:
                    chk.IsChecked = !chk.IsChecked;
                    return string.Empty;
                case "swipe":
                    var direction = sRest.ToLowerInvariant() == "left" ? SwipeDirection.Left : SwipeDirection.Right;
                    foreach (var sgr in view.GestureRecognizers.OfType<SwipeGestureRecognizer>().Where(s => s.Direction.HasFlag(direction)).ToList())
                        sgr.SendSwiped(view, direction);
                    return string.Empty;
                case "pan":
                    var totals = sRest.Split(' ').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
                    foreach (IPanGestureController pgr in view.GestureRecognizers.OfType<PanGestureRecognizer>().ToList())
                    {
                        pgr.SendPanStarted(view, 1);
                        pgr.SendPan(view, totals[0], totals[1], 1);
                        pgr.SendPanCompleted(view, 1);
                    }
                    return string.Empty;
                case "type" when element is Entry ent:
                    Platform.SetFocus(ent, true);
                    ent.Text = sRest;
                    return string.Empty;
                case "enter" when element is Entry ent:
                    ((IEntryController)ent).SendCompleted();
                    return string.Empty;
                case "pick" when element is Picker pkr:
                    pkr.SelectedIndex = int.Parse(sRest, CultureInfo.InvariantCulture);
                    Platform.SetFocus(pkr, false);
                    return string.Empty;
                case "toggle" when element is Switch swt:
                    swt.IsToggled = !swt.IsToggled;
                    return string.Empty;
            }
            return $"cannot {sVerb} {sName}";
        }

        /// <summary>A touch: buttons click, entries and pickers take the focus, anything else fires its tap recognizers.</summary>
        private static string Tap(Element element)
        {
            switch (element)
            {
                // Clicked is sent straight to the button, without the Pressed and Released events
                // that a touch on a device raises first.
                case Button btn:
                    ((IButtonController)btn).SendClicked();
                    return string.Empty;
                case Entry _:
                case Picker _:
                    Platform.SetFocus((VisualElement)element, true);
                    return string.Empty;
                case CheckBox chk:
                    chk.IsChecked = !chk.IsChecked;
                    return string.Empty;
            }
            if (Platform.Focused != null)
                Platform.SetFocus(Platform.Focused, false);
            var taps = ((View)element).GestureRecognizers.OfType<TapGestureRecognizer>().ToList();
            foreach (var tgr in taps)
                tgr.SendTapped((View)element);
            return taps.Count == 0 ? "nothing happens" : string.Empty;
        }

        private Element Find(string sName)
        {
            var shown = mlstShown.Select(s => s.Element).ToList();
            return mlstShown.FirstOrDefault(s => s.Number == sName).Element
                ?? shown.FirstOrDefault(e => e.ClassId == sName)
                ?? shown.FirstOrDefault(e => string.Equals(Describe(e).Text, sName, StringComparison.OrdinalIgnoreCase))
                ?? shown.FirstOrDefault(e => e is Image img && img.Source is FileImageSource fis
                    && (fis.File == sName || Path.GetFileNameWithoutExtension(fis.File) == sName));
        }

        /// <summary>The current page, one numbered line a visible element, then what is open over it.</summary>
        public string Screen()
        {
            var sb = new StringBuilder();
            mlstShown.Clear();
            mlstRows.Clear();
            if (Page != null)
            {
                sb.AppendLine($"== {Page.GetType().Name} ==");
                Show(Page, sb);
            }
            foreach (var dlg in Host.Dialogs)
                sb.AppendLine(dlg.Text);
            if (Host.Chooser != null)
                sb.AppendLine("CHOOSER " + Host.ChooserTitle);
            foreach (string sNotice in Host.Notices)
                sb.AppendLine(sNotice);
            Host.Notices.Clear();
            if (Host.Music.Length > 0)
                sb.AppendLine("MUSIC " + Host.Music);
            return sb.ToString().TrimEnd();
        }

        private void Show(Element element, StringBuilder sb)
        {
            if (element is VisualElement ve && !ve.IsVisible)
                return;
            var (sKind, sText) = Describe(element);
            if (sKind != null)
            {
                string sNumber = (mlstShown.Count + 1).ToString(CultureInfo.InvariantCulture);
                mlstShown.Add((sNumber, element));
                string sId = string.IsNullOrEmpty(element.ClassId) ? string.Empty : $" ({element.ClassId})";
                sb.AppendLine($"{sNumber,3} {sKind}{sId} {sText}".TrimEnd().Replace("\n", "\n      "));
                if (element is VisualElement veRows && Platform.GetRenderer(veRows)?.View is Android.Views.ViewGroup vgNative)
                    ShowRows(sNumber, vgNative, sb);
                return;
            }
            foreach (var child in ((IElementController)element).LogicalChildren)
                Show(child, sb);
        }

        /// <summary>A list's rows, from the check boxes and texts its renderer put in a grid.</summary>
        private void ShowRows(string sNumber, Android.Views.ViewGroup vgNative, StringBuilder sb)
        {
            var grid = Descendants(vgNative).OfType<GridLayout>().FirstOrDefault();
            if (grid == null)
                return;
            for (int i = 0; i + 1 < grid.Children.Count; i += 2)
            {
                var row = ($"{sNumber}.{i / 2 + 1}", (Android.Widget.CheckBox)grid.Children[i], (TextView)grid.Children[i + 1]);
                mlstRows.Add(row);
                string sBox = row.Item2.Visibility == Android.Views.ViewStates.Visible ? (row.Item2.Checked ? "[x] " : "[ ] ") : string.Empty;
                sb.AppendLine($"      {row.Item1} {sBox}{row.Item3.Text}");
            }
        }

        private static IEnumerable<Android.Views.View> Descendants(Android.Views.View native) =>
            new[] { native }.Concat(native is Android.Views.ViewGroup vg ? vg.Children.SelectMany(Descendants) : Enumerable.Empty<Android.Views.View>());

        /// <summary>What kind of element a line shows and its text; no kind for containers, whose children are shown instead.</summary>
        private static (string Kind, string Text) Describe(Element element)
        {
            var native = element is VisualElement ve ? Platform.GetRenderer(ve)?.View : null;
            switch (element)
            {
                case Label lbl when native != null:
                    return ("html", Descendants(native).OfType<TextView>().FirstOrDefault()?.Text);
                case Label lbl:
                    return ("label", lbl.Text);
                case Image img:
                    return ("image", img.Source is FileImageSource fis ? fis.File : img.Source is UriImageSource uis ? uis.Uri.ToString() : img.Source == null ? string.Empty : "(stream)");
                case Entry ent:
                    return ("entry", ent.Text);
                case Picker pkr:
                    return ("picker", pkr.SelectedItem?.ToString());
                case Button btn:
                    return ("button", btn.Text);
                case Switch swt:
                    return ("switch", swt.IsToggled ? "on" : "off");
                case BoxView box:
                    return ("box", box.Color.ToHex());
                case CheckBox chk:
                    return ("checkbox", chk.IsChecked ? "[x]" : "[ ]");
                case WebView web:
                    return ("web", (web.Source as UrlWebViewSource)?.Url ?? (web.Source as HtmlWebViewSource)?.Html);
                case Layout _:
                case Page _:
                    return (null, null);
            }
            if (native != null && Descendants(native).OfType<Android.Gms.Ads.AdView>().FirstOrDefault() is Android.Gms.Ads.AdView adv)
                return ("ad", $"{adv.AdSize} {adv.AdUnitId}");
            if (native != null && Descendants(native).OfType<GridLayout>().Any())
                return ("list", string.Empty);
            return (element.GetType().Name, string.Empty);
        }
    }
}
