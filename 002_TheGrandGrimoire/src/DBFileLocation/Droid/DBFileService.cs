/*
 * Gives the shared app a SQLite connection to a database kept in writable storage and copied out
 * of the APK's bundled assets. GetLocalFilePath creates an Assets folder under the personal
 * folder. For spell databases it compares the version line for the file in the bundled
 * DBVersion.txt with the one in the copy on disk, and that decides whether the database is
 * overwritten. It then passes the path to Open, which only builds the connection object. Each
 * method reports exceptions through ErrorReportService and returns null or an empty string instead
 * of throwing.
 */
using System;
using System.IO;
using System.Diagnostics.CodeAnalysis;
using Microsoft.Data.Sqlite;
using Xamarin.Forms;
using TheGrandGrimoire;
using ErrorReport.Droid;
using Android.OS;
using Android.App;
using Android.Content;
using TheGrandGrimoire.DBFileLocation;

[assembly: Xamarin.Forms.Dependency(typeof(DBFileLocation.Droid.DBFileService))]
namespace DBFileLocation.Droid
{
    /// <summary>
    /// Implements clsIDBFile, and the assembly Dependency attribute registers it so that shared
    /// code can resolve it on Android.
    /// </summary>
    public class DBFileService : clsIDBFile
    {
        // Fields
        ErrorReportService mersError = new ErrorReportService();
        /// <summary>
        /// The application context, taken when the service is created; its Assets give read access
        /// to files packed in the APK.
        /// </summary>
        Context mctxContext = Android.App.Application.Context;

        /// <summary>
        /// Retrieves the local file path on the device of the db file to be used
        /// </summary>
        public SqliteConnection GetLocalFilePath(string sFile, bool bSpellDB)
        {
            bool bUpdateDB = false;
            bool bFound = false;
            int iCount;
            string sDir;
            string sFilePath;
            string sVerPath;
            string sResults;
            string sRecord;
            string sRecord2;
            string[] sDiskVerFile = null;
            string[] sVerFile;
            SqliteConnection connDB = null;

            try
            {
                // Assets can only be read as streams, so the database is copied into this folder
                // to give SQLite a file path.
                sDir = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), "Assets");
                if (!Directory.Exists(sDir)) { Directory.CreateDirectory(sDir); }  //Create the static Assets folder if needed.

                sFilePath = Path.Combine(sDir, sFile);
                // DBVersion.txt holds one line per database in the form name=version, and the name
                // is matched against sFile.
                sVerPath = Path.Combine(sDir, "DBVersion.txt");
                if (bSpellDB)
                {
                    // This is the bundled DBVersion.txt. When no copy exists on disk yet, it is
                    // written out whole and bUpdateDB forces a first copy of the database.
                    // sDiskVerFile stays null in that case, so the version file is not written
                    // again at the end.
                    Stream streamVerFile = mctxContext.Assets.Open("DBVersion.txt");
                    if (!File.Exists(sVerPath))
                    {
                        FileStream writeStreamVer = File.Create(sVerPath);
                        streamVerFile.CopyTo(writeStreamVer);
                        writeStreamVer.Close();
                        bUpdateDB = true;
                    }
                    else
                    {
                        StreamReader sReader = new StreamReader(streamVerFile);
                        sResults = sReader.ReadToEnd();
                        sReader.Close();

                        //Read in the current version file on disk.
                        string sDiskResults = File.ReadAllText(sVerPath).Replace("\r\n", "\n");
                        // Both texts are normalised to \n before splitting, so that files with
                        // CRLF endings do not leave a trailing \r on each version.
                        sResults = sResults.Replace("\r\n", "\n");

                        sDiskVerFile = sDiskResults.Split('\n');
                        sVerFile = sResults.Split('\n');
                        // Each on-disk line starting with sFile is compared with every bundled
                        // line starting with sFile. Substring(sFile.Length + 1) skips the name and
                        // one separator, so "x.db=1.2" gives "1.2". A line that is exactly sFile
                        // throws there, and the call ends in the catch with a null connection.
                        for (iCount = 0; iCount < sDiskVerFile.Length; iCount++)
                        {
                            sRecord = sDiskVerFile[iCount];
                            if (sRecord.StartsWith(sFile))
                            {
                                bFound = true;
                                for (int jCount = 0; jCount < sVerFile.Length; jCount++)
                                {
                                    sRecord2 = sVerFile[jCount];
                                    if (sRecord2.StartsWith(sFile))
                                    {
                                        // A differing version replaces just that line, and
                                        // triggers a fresh copy of the database below; the
                                        // on-disk file records it once the copy is made.
                                        if (!sRecord.Substring(sFile.Length + 1).Equals(sRecord2.Substring(sFile.Length + 1)))
                                        {
                                            sDiskVerFile[iCount] = sVerFile[jCount];
                                            bUpdateDB = true; //Setup the databases again.
                                        }
                                    }
                                }
                            }
                        }
                        if (!bFound)
                        {
                            Array.Resize(ref sDiskVerFile, sDiskVerFile.Length + 1);
                            sDiskVerFile[sDiskVerFile.Length - 1] = sFile + "=0.0.0.0";
                            File.WriteAllLines(sVerPath, sDiskVerFile);
                        }
                    }
                    streamVerFile.Close();
                }

                // The non-short-circuit | evaluates both sides, and either a missing file or a
                // changed version overwrites the database with the bundled asset, losing any
                // changes made to it on the device.
                if (!File.Exists(sFilePath) | bUpdateDB)
                {
                    // extract file to disk location
                    using Stream streamInRCFile = mctxContext.Assets.Open(sFile);
                    using FileStream writeStreamRC = File.Create(sFilePath);

                    streamInRCFile.CopyTo(writeStreamRC);
                    streamInRCFile.Close ();
                    writeStreamRC.Close ();
                    // The version file is updated only after the copy succeeds, so a copy that
                    // throws leaves the old version recorded and is tried again on the next call.
                    if (bUpdateDB && sDiskVerFile != null) File.WriteAllLines(sVerPath, sDiskVerFile);
                }

                // Open only constructs the connection, so the caller must open it; if anything
                // above threw, connDB stays null.
                connDB = Open(sFilePath);
            }
            catch (Exception ex)
            {
                // Failures are reported, not rethrown, so callers must check for a null
                // connection.
                string sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: DBFileService.cs\n";
                sError += "Routine: GetLocalFilePath";
                mersError.UploadError(sError);
            }

            return connDB;
        }

        /// <summary>
        /// Switch to a database connection
        /// </summary>
        /// <returns></returns>
        public SqliteConnection Open(string ConnectionString = "")
        {
            SqliteConnection Connection = null;

            try
            {
                // The path is wrapped as a Filename= connection string. Only ArgumentException is
                // caught here, so other exceptions go on to the caller.
                Connection = new SqliteConnection("Filename=" + ConnectionString);
            }
            catch (ArgumentException ex)
            {
                string sError = "Error: " + ex.HResult.ToString() + " \n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: DBFileService.cs\n";
                sError += "Routine: Open";
                mersError.UploadError(sError);
            }

            return Connection;
        }

        /// <summary>
        /// Gets the version number for the db passed in.
        /// </summary>
        /// <param name="sFileVer"></param>
        /// <param name="sHeader"></param>
        /// <returns></returns>
        public string GetVersion(string sFileVer, string sHeader)
        {
            // Returned unchanged when no line matches the header or when reading fails.
            string sVersion = String.Empty;

            string sLine;

            try
            {
                using StreamReader sr = new StreamReader(mctxContext.Assets.Open(sFileVer));

                while (!sr.EndOfStream)
                {
                    sLine = sr.ReadLine();
                    // Header matching ignores case, and the first matching line wins.
                    if (sLine.ToUpper().StartsWith(sHeader.ToUpper()))
                    {
                        // The result starts at the '=' itself, so "DB=1.0" gives "=1.0". A
                        // matching line with no '=' makes IndexOf return -1 and Substring throw,
                        // and the method then returns an empty string.
                        sVersion = sLine.Substring(sLine.IndexOf("="));
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                string sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: DBFileService.cs\n";
                sError += "Routine: GetVersion";
                mersError.UploadError(sError);
            }

            return sVersion;
        }

        /// <summary>
        /// Checks for available storage space
        /// </summary>
        /// <returns><c>true</c>, if storage was availabled, <c>false</c> otherwise.</returns>
        /// <param name="sFile">S file.</param>
        private bool AvailableStorage(string sFile)
        {
            // StatFs reports on the file system that holds the given path; the free bytes are
            // block size times available blocks, compared with 43000.
            StatFs stat = new StatFs(sFile);
            long lngBlockSize = stat.BlockSizeLong;
            long lngBlockCount = stat.AvailableBlocksLong;
            if (lngBlockSize * lngBlockCount > 43000)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
