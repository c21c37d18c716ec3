// Stand-in for the phone's runtime: the UI loop with a clock that only moves when told to, the app's
// data folder, and what the screen shows beside the page (dialogs, the chooser, music, started activities).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace StandIn
{
    /// <summary>Something modal on the screen that the user answers with yes, no or ok.</summary>
    public interface IDialog
    {
        string Text { get; }
        void Answer(bool bYes);
    }

    public static class Host
    {
        private static readonly ConcurrentQueue<Action> mqPosted = new ConcurrentQueue<Action>();
        private static readonly List<(long Due, long Order, Action Run)> mlstTimers = new List<(long, long, Action)>();
        private static long mlOrder, mlNow;

        public static string DataDir { get; private set; }
        public static bool PowerSaver { get; private set; }
        public static List<IDialog> Dialogs { get; } = new List<IDialog>();
        public static List<string> Notices { get; } = new List<string>();
        public static string Music { get; set; } = string.Empty;
        /// <summary>The media players that are playing now.</summary>
        public static HashSet<Android.Media.MediaPlayer> Players { get; } = new HashSet<Android.Media.MediaPlayer>();
        /// <summary>Packages the user exempted from battery optimisation in the device's settings.</summary>
        public static HashSet<string> BatteryOptimizationExempt { get; } = new HashSet<string>();
        public static Android.App.Activity Chooser { get; set; }
        public static int ChooserRequest { get; set; }
        public static string ChooserTitle { get; set; }

        /// <summary>Starts the device afresh on a data folder, with the UI loop on the calling thread.</summary>
        public static void Reset(string sDataDir, bool bPowerSaver)
        {
            DataDir = System.IO.Path.GetFullPath(sDataDir);
            System.IO.Directory.CreateDirectory(DataDir);
            // HOME and the documents folder, so that Personal and MyDocuments are the data folder as on a phone.
            Environment.SetEnvironmentVariable("HOME", DataDir);
            Environment.SetEnvironmentVariable("XDG_DOCUMENTS_DIR", DataDir);
            PowerSaver = bPowerSaver;
            mlNow = 0;
            mqPosted.Clear();
            mlstTimers.Clear();
            Dialogs.Clear();
            Notices.Clear();
            Music = string.Empty;
            Players.Clear();
            BatteryOptimizationExempt.Clear();
            Chooser = null;
            Android.App.ActivityThread.Clear();
            SynchronizationContext.SetSynchronizationContext(new LoopContext());
        }

        /// <summary>Starts an activity as Android does: it is recorded as running, then created.</summary>
        public static Android.App.Activity Launch(Type activityType)
        {
            var activity = (Android.App.Activity)Activator.CreateInstance(activityType);
            Android.App.ActivityThread.Launch(activity);
            Pump();
            return activity;
        }

        /// <summary>Answers the open chooser with a picked file, or cancels it when the path is null.</summary>
        public static bool AnswerChooser(string sPath)
        {
            var activity = Chooser;
            if (activity == null)
                return false;
            Chooser = null;
            activity.DeliverResult(ChooserRequest, sPath == null ? Android.App.Result.Canceled : Android.App.Result.Ok,
                sPath == null ? null : new Android.Content.Intent { Data = Android.Net.Uri.Parse(new Uri(System.IO.Path.GetFullPath(sPath)).AbsoluteUri) });
            Pump();
            return true;
        }

        public static void Post(Action run) => mqPosted.Enqueue(run);

        public static void Schedule(TimeSpan tsDelay, Action run) =>
            mlstTimers.Add((mlNow + (long)tsDelay.TotalMilliseconds, mlOrder++, run));

        /// <summary>Runs what the UI loop has been handed until nothing is left.</summary>
        public static void Pump()
        {
            while (mqPosted.TryDequeue(out var run))
                run();
        }

        /// <summary>Moves the clock on, firing each timer as its time comes.</summary>
        public static void Advance(long lMilliseconds)
        {
            long lEnd = mlNow + lMilliseconds;
            Pump();
            while (true)
            {
                var due = mlstTimers.Where(t => t.Due <= lEnd).OrderBy(t => t.Due).ThenBy(t => t.Order).FirstOrDefault();
                if (due.Run == null)
                    break;
                mlstTimers.Remove(due);
                mlNow = Math.Max(mlNow, due.Due);
                due.Run();
                Pump();
            }
            mlNow = lEnd;
        }

        public static void Show(IDialog dlgNew) => Dialogs.Add(dlgNew);

        /// <summary>Answers the dialog on top; false when none is open.</summary>
        public static bool Answer(bool bYes)
        {
            if (Dialogs.Count == 0)
                return false;
            var dlgTop = Dialogs[Dialogs.Count - 1];
            Dialogs.RemoveAt(Dialogs.Count - 1);
            dlgTop.Answer(bYes);
            Pump();
            return true;
        }

        private class LoopContext : SynchronizationContext
        {
            public override void Post(SendOrPostCallback d, object state) => Host.Post(() => d(state));

            public override void Send(SendOrPostCallback d, object state) => d(state);
        }
    }
}
