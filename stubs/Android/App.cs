// Stand-in for Mono.Android's Android.App and Android.Content: one app context whose files live in the
// device's data folder, activities started by the device, and alert dialogs shown on its screen; with the
// framework attribute id that a dialog's icon names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.Util;
using Android.Views;
using StandIn;

namespace Android
{
    public sealed class Resource
    {
        public sealed class Attribute
        {
            public const int AlertDialogIcon = 16843605;
        }
    }
}

namespace Android.App
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ActivityAttribute : Attribute
    {
        public string Label { get; set; }
        public string Icon { get; set; }
        public string Theme { get; set; }
        public bool MainLauncher { get; set; }
        public ConfigChanges ConfigurationChanges { get; set; }
        public ScreenOrientation ScreenOrientation { get; set; }
    }

    public enum Result { Canceled = 0, Ok = -1 }

    public class Application : ContextWrapper
    {
        public static Context Context { get; } = new Application();
    }

    public class Activity : ContextWrapper
    {
        public Resources Resources { get; } = new Resources();
        public Window Window { get; } = new Window();
        /// <summary>
        /// Always null in this stub; on Android it is the view that has focus, or null when none
        /// does.
        /// </summary>
        public View CurrentFocus => null;

        /// <summary>
        /// The theme id is ignored here, whereas Android applies the theme to the activity.
        /// </summary>
        public void SetTheme(int iResId) { }

        protected virtual void OnCreate(Bundle savedInstanceState) { }

        protected virtual void OnActivityResult(int requestCode, Result resultCode, Intent data) { }

        public virtual void OnRequestPermissionsResult(int requestCode, string[] permissions, Permission[] grantResults) { }

        /// <summary>
        /// This stub only records the intent's action as a notice, whereas Android would start the
        /// activity.
        /// </summary>
        public void StartActivity(Intent intent) => Host.Notices.Add("ACTIVITY " + intent.Action);

        /// <summary>
        /// Nothing is started and no result comes back by itself, whereas Android starts the
        /// activity and later calls OnActivityResult.
        /// </summary>
        public void StartActivityForResult(Intent intent, int requestCode)
        {
            Host.Chooser = this;
            Host.ChooserRequest = requestCode;
            Host.ChooserTitle = intent.Title ?? intent.Action;
        }

        internal void PerformCreate(Bundle bundle) => OnCreate(bundle);

        internal void DeliverResult(int requestCode, Result resultCode, Intent data) => OnActivityResult(requestCode, resultCode, data);
    }

    /// <summary>The running activities, read by code that looks them up through Java reflection.</summary>
    public sealed class ActivityThread : Java.Lang.Object
    {
        private static readonly ActivityThread sCurrent = new ActivityThread();
        private readonly ArrayMap mActivities = new ArrayMap();

        public static ActivityThread currentActivityThread() => sCurrent;

        internal static void Launch(Activity activity)
        {
            sCurrent.mActivities.Put(activity, new ActivityClientRecord(activity));
            activity.PerformCreate(new Bundle());
        }

        internal static void Clear() => sCurrent.mActivities.Clear();

        private sealed class ActivityClientRecord : Java.Lang.Object
        {
            private readonly Activity activity;
            private readonly bool paused = false;

            public ActivityClientRecord(Activity activityRunning) => activity = activityRunning;
        }
    }

    public class AlertDialog : Java.Lang.Object, IDialog
    {
        private string msTitle, msMessage;
        private readonly List<(string Text, bool Positive, EventHandler<DialogClickEventArgs> Click)> mlstButtons = new List<(string, bool, EventHandler<DialogClickEventArgs>)>();

        public string Text => $"DIALOG {msTitle}: {msMessage} [{string.Join("/", mlstButtons.Select(b => b.Text))}]";

        public void Show() => Host.Show(this);

        /// <summary>Yes and ok press the positive button, no the other one.</summary>
        public void Answer(bool bYes)
        {
            var button = mlstButtons.FirstOrDefault(b => b.Positive == bYes);
            button.Click?.Invoke(this, new DialogClickEventArgs());
        }

        public class Builder
        {
            private readonly AlertDialog mdlgNew = new AlertDialog();

            public Builder(Context context) { }

            public Builder SetTitle(string sTitle) { mdlgNew.msTitle = sTitle; return this; }

            public Builder SetMessage(string sMessage) { mdlgNew.msMessage = sMessage; return this; }

            /// <summary>
            /// Cancelable and icon settings are ignored here, unlike Android's builder, which
            /// applies them to the dialog.
            /// </summary>
            public Builder SetCancelable(bool bCancelable) => this;

            public Builder SetInverseBackgroundForced(bool bForced) => this;

            public Builder SetIconAttribute(int iAttribute) => this;

            public Builder SetPositiveButton(string sText, EventHandler<DialogClickEventArgs> handler) { mdlgNew.mlstButtons.Add((sText, true, handler)); return this; }

            public Builder SetNegativeButton(string sText, EventHandler<DialogClickEventArgs> handler) { mdlgNew.mlstButtons.Add((sText, false, handler)); return this; }

            /// <summary>
            /// A neutral button is kept like a negative one here, so no can press it, whereas
            /// Android shows it as a separate third button.
            /// </summary>
            public Builder SetNeutralButton(string sText, EventHandler<DialogClickEventArgs> handler) { mdlgNew.mlstButtons.Add((sText, false, handler)); return this; }

            public AlertDialog Show()
            {
                mdlgNew.Show();
                return mdlgNew;
            }
        }
    }
}

namespace Android.Content
{
    public enum FileCreationMode { Private = 0 }

    public class DialogClickEventArgs : EventArgs { }

    public class Context : Java.Lang.Object
    {
        public const string PowerService = "power";
        public const string InputMethodService = "input_method";

        public Context ApplicationContext => Android.App.Application.Context;
        public string PackageName => Manifest.Package;
        public PackageManager PackageManager { get; } = new PackageManager();
        public AssetManager Assets { get; } = new AssetManager();
        public ContentResolver ContentResolver { get; } = new ContentResolver();

        public ISharedPreferences GetSharedPreferences(string sName, FileCreationMode mode) =>
            new SharedPreferences(Path.Combine(Host.DataDir, "shared_prefs", sName + ".xml"));

        public Java.Lang.Object GetSystemService(string sName) => sName switch
        {
            PowerService => new PowerManager(),
            InputMethodService => new Android.Views.InputMethods.InputMethodManager(),
            _ => null,
        };
    }

    public class ContextWrapper : Context { }

    public class Intent : Java.Lang.Object
    {
        public const string ActionGetContent = "android.intent.action.GET_CONTENT";
        public const string ActionChooser = "android.intent.action.CHOOSER";

        public string Action { get; private set; }
        public string Type { get; private set; }
        public Android.Net.Uri Data { get; set; }
        internal string Title { get; private set; }

        public Intent SetType(string sType) { Type = sType; return this; }

        public Intent SetAction(string sAction) { Action = sAction; return this; }

        public static Intent CreateChooser(Intent target, string sTitle) =>
            new Intent { Action = ActionChooser, Type = target.Type, Title = $"{sTitle} ({target.Type})" };
    }

    public class ContentResolver : Java.Lang.Object
    {
        /// <summary>
        /// Opens the URI's path as a plain file, whereas Android resolves the URI through its
        /// content provider.
        /// </summary>
        public Stream OpenInputStream(Android.Net.Uri uri) => File.OpenRead(uri.Path);
    }

    public interface ISharedPreferences
    {
        string GetString(string sKey, string sDefault);
        int GetInt(string sKey, int iDefault);
        bool GetBoolean(string sKey, bool bDefault);
        ISharedPreferencesEditor Edit();
    }

    public interface ISharedPreferencesEditor
    {
        ISharedPreferencesEditor PutString(string sKey, string sValue);
        ISharedPreferencesEditor PutInt(string sKey, int iValue);
        ISharedPreferencesEditor PutBoolean(string sKey, bool bValue);
        bool Commit();
    }

    /// <summary>Typed values in an XML file, as Android keeps them; a value read as another type throws.</summary>
    internal sealed class SharedPreferences : ISharedPreferences, ISharedPreferencesEditor
    {
        private readonly string msFile;
        private readonly Dictionary<string, (string Type, string Value)> mdicValues = new Dictionary<string, (string, string)>();

        public SharedPreferences(string sFile)
        {
            msFile = sFile;
            if (File.Exists(sFile))
                foreach (var xe in XDocument.Load(sFile).Root.Elements())
                    mdicValues[(string)xe.Attribute("name")] = (xe.Name.LocalName, (string)xe.Attribute("value") ?? xe.Value);
        }

        private string Read(string sKey, string sType) =>
            !mdicValues.TryGetValue(sKey, out var value) ? null
            : value.Type == sType ? value.Value
            : throw new Java.Lang.ClassCastException($"{sKey} is a {value.Type}, not a {sType}");

        public string GetString(string sKey, string sDefault) => Read(sKey, "string") ?? sDefault;

        public int GetInt(string sKey, int iDefault) => Read(sKey, "int") is string s ? int.Parse(s) : iDefault;

        public bool GetBoolean(string sKey, bool bDefault) => Read(sKey, "boolean") is string s ? bool.Parse(s) : bDefault;

        /// <summary>
        /// Edit returns the preferences themselves, so a Put is seen by reads before Commit,
        /// whereas Android keeps edits apart until they are committed.
        /// </summary>
        public ISharedPreferencesEditor Edit() => this;

        public ISharedPreferencesEditor PutString(string sKey, string sValue) { mdicValues[sKey] = ("string", sValue); return this; }

        public ISharedPreferencesEditor PutInt(string sKey, int iValue) { mdicValues[sKey] = ("int", iValue.ToString()); return this; }

        public ISharedPreferencesEditor PutBoolean(string sKey, bool bValue) { mdicValues[sKey] = ("boolean", bValue ? "true" : "false"); return this; }

        public bool Commit()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(msFile));
            new XDocument(new XElement("map", mdicValues.Select(kv => kv.Value.Type == "string"
                ? new XElement("string", new XAttribute("name", kv.Key), kv.Value.Value)
                : new XElement(kv.Value.Type, new XAttribute("name", kv.Key), new XAttribute("value", kv.Value.Value))))).Save(msFile);
            return true;
        }
    }

    /// <summary>The app's Properties/AndroidManifest.xml, copied beside the assets.</summary>
    internal static class Manifest
    {
        private static readonly XNamespace Android = "http://schemas.android.com/apk/res/android";
        private static readonly XElement Root = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "AndroidManifest.xml")).Root;

        public static string Package => (string)Root.Attribute("package");
        public static string VersionName => (string)Root.Attribute(Android + "versionName");
    }
}

namespace Android.Content.PM
{
    [Flags]
    public enum ConfigChanges { Orientation = 128, ScreenSize = 1024 }

    public enum ScreenOrientation { Portrait = 1 }

    public enum Permission { Granted = 0, Denied = -1 }

    public enum PackageInfoFlags { None = 0 }

    public class PackageInfo : Java.Lang.Object
    {
        public string VersionName { get; internal set; }
    }

    public class PackageManager : Java.Lang.Object
    {
        public PackageInfo GetPackageInfo(string sPackageName, PackageInfoFlags flags) =>
            sPackageName == Manifest.Package ? new PackageInfo { VersionName = Manifest.VersionName }
            : throw new Java.Lang.Exception("NameNotFoundException: " + sPackageName);
    }
}

namespace Android.Content.Res
{
    /// <summary>The app's assets: the files copied to the build output under Assets/.</summary>
    public class AssetManager : Java.Lang.Object
    {
        private static string PathOf(string sName) =>
            File.Exists(Path.Combine(AppContext.BaseDirectory, "Assets", sName)) ? Path.Combine(AppContext.BaseDirectory, "Assets", sName)
            : throw new Java.IO.FileNotFoundException(sName);

        public Stream Open(string sName) => File.OpenRead(PathOf(sName));

        public AssetFileDescriptor OpenFd(string sName)
        {
            string sPath = PathOf(sName);
            return new AssetFileDescriptor(new Java.IO.FileDescriptor(sPath), new FileInfo(sPath).Length);
        }
    }

    public class AssetFileDescriptor : Java.Lang.Object
    {
        public Java.IO.FileDescriptor FileDescriptor { get; }
        public long StartOffset => 0;
        public long Length { get; }

        internal AssetFileDescriptor(Java.IO.FileDescriptor fd, long lLength)
        {
            FileDescriptor = fd;
            Length = lLength;
        }

        /// <summary>The descriptor holds only the asset's path here, so there is nothing to free.</summary>
        public void Close() { }
    }

    public class Resources : Java.Lang.Object
    {
        public DisplayMetrics DisplayMetrics { get; } = new DisplayMetrics();
    }
}
