// Stand-in for Xamarin.Forms.Platform.Android: Forms.Init hands Xamarin.Forms the device's services and
// registers the app's renderers and dependency services; LoadApplication shows MainPage, makes the app's
// renderers for its elements, sends Appearing and Disappearing, shows alerts and picker dialogs, and answers
// focus requests as Android's renderers do.
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Android.OS;
using Android.Widget;
using StandIn;
using Xamarin.Forms.Internals;
using Context = Android.Content.Context;

namespace Xamarin.Forms
{
    /// <summary>
    /// Forms.Init always sets the idiom to Phone here, while Xamarin.Forms chooses Tablet on
    /// devices with a large enough screen.
    /// </summary>
    public static class Forms
    {
        public static void Init(Context activity, Bundle bundle)
        {
            Device.PlatformServices = new Platform.Android.AndroidPlatformServices();
            Device.Info = new Platform.Android.PhoneInfo();
            Device.SetIdiom(TargetIdiom.Phone);
            DependencyService.Register<ISystemResourcesProvider, Platform.Android.SystemResources>();
            Registrar.RegisterAll(new[] { typeof(Platform.Android.ExportRendererAttribute) });
        }
    }
}

namespace Xamarin.Forms.Platform.Android
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class ExportRendererAttribute : HandlerAttribute
    {
        public ExportRendererAttribute(Type handler, Type target) : base(handler, target) { }
    }

    public class ElementChangedEventArgs<TElement> : EventArgs where TElement : Element
    {
        public ElementChangedEventArgs(TElement oldElement, TElement newElement)
        {
            OldElement = oldElement;
            NewElement = newElement;
        }

        public TElement OldElement { get; }
        public TElement NewElement { get; }
    }

    public interface IVisualElementRenderer : IRegisterable
    {
        VisualElement Element { get; }
        global::Android.Views.View View { get; }
        void SetElement(VisualElement element);
    }

    public abstract class VisualElementRenderer<TElement> : global::Android.Views.ViewGroup, IVisualElementRenderer where TElement : VisualElement
    {
        protected VisualElementRenderer(Context context) : base(context) { }

        public TElement Element { get; private set; }
        VisualElement IVisualElementRenderer.Element => Element;
        public global::Android.Views.View View => this;
        /// <summary>
        /// AutoPackage only holds a value in this stub; Xamarin.Forms reads it to decide whether
        /// the renderer packages its child elements itself.
        /// </summary>
        protected bool AutoPackage { get; set; } = true;

        /// <summary>
        /// Unlike Xamarin.Forms, this SetElement does not subscribe to the element's
        /// PropertyChanged, so a renderer sees only element swaps; a Label's text, for example, is
        /// copied once and never refreshed.
        /// </summary>
        public void SetElement(VisualElement element)
        {
            var elOld = Element;
            Element = (TElement)element;
            OnElementChanged(new ElementChangedEventArgs<TElement>(elOld, Element));
        }

        protected virtual void OnElementChanged(ElementChangedEventArgs<TElement> e) { }
    }

    public abstract class ViewRenderer<TView, TNativeView> : VisualElementRenderer<TView> where TView : View where TNativeView : global::Android.Views.View
    {
        protected ViewRenderer(Context context) : base(context) { }

        public TNativeView Control { get; private set; }

        protected void SetNativeControl(TNativeView control)
        {
            if (Control != null)
                RemoveView(Control);
            Control = control;
            AddView(control);
        }
    }

    public class EntryRenderer : ViewRenderer<Entry, EditText>
    {
        public EntryRenderer(Context context) : base(context) { }

        protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
        {
            if (e.NewElement != null && Control == null)
                SetNativeControl(new EditText(Context));
        }
    }

    public class PickerRenderer : ViewRenderer<Picker, EditText>
    {
        public PickerRenderer(Context context) : base(context) { }

        protected override void OnElementChanged(ElementChangedEventArgs<Picker> e)
        {
            if (e.NewElement != null && Control == null)
                SetNativeControl(new EditText(Context));
        }
    }

    public class LabelRenderer : ViewRenderer<Label, TextView>
    {
        public LabelRenderer(Context context) : base(context) { }

        protected override void OnElementChanged(ElementChangedEventArgs<Label> e)
        {
            if (e.NewElement == null)
                return;
            if (Control == null)
                SetNativeControl(new TextView(Context));
            Control.Text = e.NewElement.Text ?? string.Empty;
        }
    }

    public class WebViewRenderer : ViewRenderer<WebView, global::Android.Webkit.WebView>
    {
        public WebViewRenderer(Context context) : base(context) { }

        protected override void OnElementChanged(ElementChangedEventArgs<WebView> e)
        {
            if (e.NewElement != null && Control == null)
                SetNativeControl(new global::Android.Webkit.WebView(Context));
        }
    }

    /// <summary>
    /// Derives from a plain Activity rather than AppCompatActivity, and nothing here reads
    /// TabLayoutResource or ToolbarResource.
    /// </summary>
    public class FormsAppCompatActivity : global::Android.App.Activity
    {
        public static int TabLayoutResource { get; set; }
        public static int ToolbarResource { get; set; }

        protected void LoadApplication(Application application) => Platform.Load(this, application);
    }

    /// <summary>Shows the application's MainPage on the device and keeps its elements joined to the platform.</summary>
    public static class Platform
    {
        private static readonly ConditionalWeakTable<VisualElement, IVisualElementRenderer> RendererOf = new ConditionalWeakTable<VisualElement, IVisualElementRenderer>();
        private static readonly ConditionalWeakTable<VisualElement, object> Joined = new ConditionalWeakTable<VisualElement, object>();
        private static readonly EventInfo FocusRequest = typeof(VisualElement).GetEvent("FocusChangeRequested");
        private static Context mctxActivity;
        private static Application mappCurrent;
        private static Page mpgShown;

        public static VisualElement Focused { get; private set; }

        public static IVisualElementRenderer GetRenderer(VisualElement element) =>
            RendererOf.TryGetValue(element, out var renderer) ? renderer : null;

        internal static void Load(Context activity, Application application)
        {
            if (mctxActivity != null)
                MessagingCenter.Unsubscribe<Page, AlertArguments>(mctxActivity, Page.AlertSignalName);
            mctxActivity = activity;
            mappCurrent = application;
            mpgShown = null;
            Focused = null;
            // Alerts become entries in Host.Dialogs instead of Android AlertDialogs; Host.Answer
            // resolves the DisplayAlert task through Alert.Answer.
            MessagingCenter.Subscribe<Page, AlertArguments>(activity, Page.AlertSignalName, (pg, args) => Host.Show(new Alert(args)));
            application.PropertyChanged += (s, e) =>
            {
                if (s == mappCurrent && e.PropertyName == nameof(Application.MainPage))
                    ShowMainPage();
            };
            ShowMainPage();
        }

        private static void ShowMainPage()
        {
            var pgNew = mappCurrent.MainPage;
            if (pgNew == mpgShown)
                return;
            var pgOld = mpgShown;
            mpgShown = pgNew;
            Focused = null;
            Host.Dialogs.RemoveAll(d => d is PickerDialog);
            pgOld?.SendDisappearing();
            if (pgNew == null)
                return;
            pgNew.DescendantAdded += (s, e) => Join(e.Element);
            Join(pgNew);
            pgNew.SendAppearing();
        }

        /// <summary>Enables an element and its children on the platform and makes the app's renderer for each.</summary>
        private static void Join(Element element)
        {
            if (element is VisualElement ve && !Joined.TryGetValue(ve, out _))
            {
                Joined.Add(ve, null);
                ve.IsPlatformEnabled = true;
                FocusRequest.AddEventHandler(ve, Delegate.CreateDelegate(FocusRequest.EventHandlerType, typeof(Platform).GetMethod(nameof(OnFocusRequested), BindingFlags.NonPublic | BindingFlags.Static)));
                var renderer = Registrar.Registered.GetHandlerForObject<IVisualElementRenderer>(ve, mctxActivity);
                if (renderer != null)
                {
                    RendererOf.Add(ve, renderer);
                    renderer.SetElement(ve);
                }
            }
            foreach (var child in ((IElementController)element).LogicalChildren.ToList())
                Join(child);
        }

        private static void OnFocusRequested(object sender, EventArgs e)
        {
            bool bFocus = (bool)e.GetType().GetProperty("Focus").GetValue(e);
            SetFocus((VisualElement)sender, bFocus);
            // Result is always set to true, so Focus() succeeds for any joined element, including
            // one with no renderer; in Xamarin.Forms only a renderer that takes the focus reports
            // success.
            e.GetType().GetProperty("Result").SetValue(e, true);
        }

        /// <summary>Focuses an element (a picker opens its dialog) and takes the focus from the one that had it.</summary>
        public static void SetFocus(VisualElement element, bool bFocus)
        {
            if (bFocus)
            {
                if (Focused != null && Focused != element)
                    SetFocus(Focused, false);
                Focused = element;
                element.SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, true);
                if (element is Picker pkr)
                    Host.Show(new PickerDialog(pkr));
            }
            else
            {
                if (Focused == element)
                    Focused = null;
                Host.Dialogs.RemoveAll(d => d is PickerDialog p && p.Picker == element);
                element.SetValueFromRenderer(VisualElement.IsFocusedPropertyKey, false);
            }
        }

        private sealed class Alert : IDialog
        {
            private readonly AlertArguments margs;

            public Alert(AlertArguments args) => margs = args;

            public string Text => $"ALERT {margs.Title}: {margs.Message} [{string.Join("/", new[] { margs.Accept, margs.Cancel }.Where(b => b != null))}]";

            public void Answer(bool bYes) => margs.SetResult(bYes && margs.Accept != null);
        }

        public sealed class PickerDialog : IDialog
        {
            public PickerDialog(Picker pkr) => Picker = pkr;

            public Picker Picker { get; }

            public string Text => "PICKER " + string.Join(" | ", Picker.Items.Select((s, i) => $"{i} {s}"));

            public void Answer(bool bYes) => SetFocus(Picker, false);
        }
    }

    internal sealed class AndroidPlatformServices : IPlatformServices
    {
        /// <summary>
        /// Always false here, whereas Xamarin.Forms on Android checks whether the caller is on the
        /// main looper thread.
        /// </summary>
        public bool IsInvokeRequired => false;
        /// <summary>
        /// Always Light here; on Android the theme follows the device's night mode.
        /// </summary>
        public OSAppTheme RequestedTheme => OSAppTheme.Light;
        public string RuntimePlatform => Device.Android;

        public void BeginInvokeOnMainThread(Action action) => Host.Post(action);

        public Ticker CreateTicker() => new LoopTicker();

        public Assembly[] GetAssemblies() => AppDomain.CurrentDomain.GetAssemblies();

        public string GetHash(string input) => GetMD5Hash(input);

        public string GetMD5Hash(string input) => Convert.ToHexString(MD5.HashData(Encoding.UTF8.GetBytes(input)));

        public double GetNamedSize(NamedSize size, Type targetElementType, bool useOldSizes) => size switch
        {
            NamedSize.Micro => 10,
            NamedSize.Small => 14,
            NamedSize.Medium => 17,
            NamedSize.Large => 22,
            _ => 14,
        };

        public Color GetNamedColor(string name) => Color.Default;

        public Task<Stream> GetStreamAsync(Uri uri, CancellationToken cancellationToken) => new HttpClient().GetStreamAsync(uri, cancellationToken);

        public IIsolatedStorageFile GetUserStoreForApplication() => new AppStorage();

        /// <summary>
        /// Records a notice instead of starting an Android activity that opens the URI.
        /// </summary>
        public void OpenUriAction(Uri uri) => Host.Notices.Add("BROWSER " + uri);

        /// <summary>Runs the callback on the UI loop each interval while it returns true.</summary>
        public void StartTimer(TimeSpan interval, Func<bool> callback)
        {
            void Tick()
            {
                if (callback())
                    Host.Schedule(interval, Tick);
            }
            Host.Schedule(interval, Tick);
        }

        public void QuitApplication() { }

        /// <summary>
        /// No native view is measured here, as it would be on Android: the size is the element's
        /// WidthRequest and HeightRequest, clamped at zero (an unset -1 gives 0).
        /// </summary>
        public SizeRequest GetNativeSize(VisualElement view, double widthConstraint, double heightConstraint) =>
            new SizeRequest(new Size(Math.Max(view.WidthRequest, 0), Math.Max(view.HeightRequest, 0)));

        /// <summary>
        /// Frames arrive only when Host.Advance moves the clock, every 16 ms, not from Android's
        /// frame callbacks.
        /// </summary>
        private sealed class LoopTicker : Ticker
        {
            private bool mbEnabled;

            protected override void EnableTimer()
            {
                mbEnabled = true;
                Host.Schedule(TimeSpan.FromMilliseconds(16), Signal);
            }

            protected override void DisableTimer() => mbEnabled = false;

            private void Signal()
            {
                if (!mbEnabled)
                    return;
                SendSignals(16);
                Host.Schedule(TimeSpan.FromMilliseconds(16), Signal);
            }
        }
    }

    /// <summary>The app's isolated storage: a folder in the device's data folder.</summary>
    internal sealed class AppStorage : IIsolatedStorageFile
    {
        private static string PathOf(string sPath) => Path.Combine(Host.DataDir, "isolated", sPath);

        public Task CreateDirectoryAsync(string path) => Task.FromResult(Directory.CreateDirectory(PathOf(path)));

        public Task<bool> GetDirectoryExistsAsync(string path) => Task.FromResult(Directory.Exists(PathOf(path)));

        public Task<bool> GetFileExistsAsync(string path) => Task.FromResult(File.Exists(PathOf(path)));

        public Task<DateTimeOffset> GetLastWriteTimeAsync(string path) => Task.FromResult(new DateTimeOffset(File.GetLastWriteTimeUtc(PathOf(path))));

        public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access) => OpenFileAsync(path, mode, access, FileShare.Read);

        public Task<Stream> OpenFileAsync(string path, FileMode mode, FileAccess access, FileShare share) =>
            Task.FromResult<Stream>(new FileStream(PathOf(path), mode, access, share));
    }

    internal sealed class PhoneInfo : DeviceInfo
    {
        /// <summary>
        /// The screen is fixed to 1080 x 1920 px at scale 2.625, not read from the display.
        /// </summary>
        public override Size PixelScreenSize => new Size(1080, 1920);
        public override Size ScaledScreenSize => new Size(1080 / 2.625, 1920 / 2.625);
        public override double ScalingFactor => 2.625;
    }

    internal sealed class SystemResources : ISystemResourcesProvider
    {
        /// <summary>
        /// Returns an empty dictionary, so the built-in Device.Styles that Xamarin.Forms supplies
        /// on Android are missing.
        /// </summary>
        public IResourceDictionary GetSystemResources() => new ResourceDictionary();
    }
}
