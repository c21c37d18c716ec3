// Stand-in for Mono.Android's Android.OS, Android.Provider, Android.Runtime, Android.Util, Android.Net and
// Android.Media: a fixed phone (Android 10, 1080 x 1920 px at density 2.625), power saver as the device was
// started, an Android id kept per data folder, and a media player that tells the screen what plays.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using StandIn;

namespace Android.OS
{
    public class Bundle : Java.Lang.Object { }

    public interface IBinder { }

    public enum BuildVersionCodes { N = 24, Q = 29 }

    public static class Build
    {
        public static class VERSION
        {
            public static string Release => "10";
            /// <summary>
            /// Always Android 10 (API 29), whatever machine runs the code.
            /// </summary>
            public static BuildVersionCodes SdkInt => BuildVersionCodes.Q;
        }
    }

    public class PowerManager : Java.Lang.Object
    {
        public bool IsPowerSaveMode => Host.PowerSaver;

        public bool IsIgnoringBatteryOptimizations(string sPackageName) => Host.BatteryOptimizationExempt.Contains(sPackageName);
    }

    public class StatFs : Java.Lang.Object
    {
        private readonly DriveInfo mdiDrive;

        public StatFs(string sPath) => mdiDrive = new DriveInfo(Path.GetPathRoot(Path.GetFullPath(sPath)));

        public long BlockSizeLong => 4096;
        /// <summary>
        /// The block size is fixed at 4096 and free space comes from the host drive, whereas
        /// Android's StatFs reports the filesystem's own block size.
        /// </summary>
        public long AvailableBlocksLong => mdiDrive.AvailableFreeSpace / BlockSizeLong;
    }

    [Obsolete]
    public abstract class AsyncTask : Java.Lang.Object
    {
        protected abstract Java.Lang.Object DoInBackground(params Java.Lang.Object[] @params);
    }
}

namespace Android.Provider
{
    public static class Settings
    {
        public const string ActionIgnoreBatteryOptimizationSettings = "android.settings.IGNORE_BATTERY_OPTIMIZATION_SETTINGS";

        public static class Secure
        {
            public const string AndroidId = "android_id";

            /// <summary>The Android id is made once per data folder and kept.</summary>
            public static string GetString(Android.Content.ContentResolver resolver, string sName)
            {
                string sFile = Path.Combine(Host.DataDir, sName);
                if (!File.Exists(sFile))
                    File.WriteAllText(sFile, Convert.ToHexString(System.Security.Cryptography.RandomNumberGenerator.GetBytes(8)).ToLowerInvariant());
                return File.ReadAllText(sFile);
            }
        }
    }
}

namespace Android.Runtime
{
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue)]
    public sealed class GeneratedEnumAttribute : Attribute { }

    public static class ResourceIdManager
    {
        public static void UpdateIdValues() { }
    }
}

namespace Android.Util
{
    public enum DisplayMetricsDensity { High = 240, D420 = 420 }

    public enum ComplexUnitType { Px = 0, Dip = 1, Sp = 2 }

    public class DisplayMetrics : Java.Lang.Object
    {
        public int WidthPixels => 1080;
        public int HeightPixels => 1920;
        public float Density => 2.625f;
        public DisplayMetricsDensity DensityDpi => DisplayMetricsDensity.D420;
    }

    public class ArrayMap : Java.Lang.Object
    {
        private readonly List<KeyValuePair<Java.Lang.Object, Java.Lang.Object>> mlstEntries = new List<KeyValuePair<Java.Lang.Object, Java.Lang.Object>>();

        /// <summary>
        /// Put always appends, so a repeated key adds a second entry; Android's ArrayMap replaces
        /// the value.
        /// </summary>
        public void Put(Java.Lang.Object key, Java.Lang.Object value) => mlstEntries.Add(new KeyValuePair<Java.Lang.Object, Java.Lang.Object>(key, value));

        public void Clear() => mlstEntries.Clear();

        public ICollection Values() => mlstEntries.Select(e => e.Value).ToList();

        public Java.Lang.Object ValueAt(int iIndex) => mlstEntries[iIndex].Value;
    }
}

namespace Android.Net
{
    public class Uri : Java.Lang.Object
    {
        private readonly System.Uri muriValue;

        private Uri(System.Uri uriValue) => muriValue = uriValue;

        public string Path => muriValue.LocalPath;

        public static Uri Parse(string sUri) => new Uri(new System.Uri(sUri));
    }
}

namespace Android.Media
{
    /// <summary>Plays an asset: the screen shows what plays and when it stops.</summary>
    public class MediaPlayer : Java.Lang.Object
    {
        private string msSource;

        public event EventHandler Prepared;

        public void SetDataSource(Java.IO.FileDescriptor fd, long lOffset, long lLength) => msSource = Path.GetFileName(fd.Path);

        public void Prepare()
        {
            if (msSource == null)
                throw new Java.Lang.Exception("IllegalStateException: no data source");
            Prepared?.Invoke(this, EventArgs.Empty);
        }

        public void Start()
        {
            Host.Players.Add(this);
            Host.Music = "playing " + msSource;
        }

        /// <summary>The music stops only when no other player is still playing.</summary>
        public void Stop()
        {
            Host.Players.Remove(this);
            if (Host.Players.Count == 0)
                Host.Music = "stopped " + msSource;
        }

        public void Release() => Host.Players.Remove(this);
    }
}
