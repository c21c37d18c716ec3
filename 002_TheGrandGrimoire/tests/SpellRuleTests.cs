/*
 * Checks two rules beyond the screen. For a book, the database copy that DBFileService makes from
 * the assets follows the version file. The favorites tables keep one row per spell and list,
 * however often the spell is added.
 */
using System.IO;
using Microsoft.Data.Sqlite;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class SpellRuleTests : AppTest
    {
        [Fact]
        public void DatabaseCopyFollowsTheVersionFile()
        {
            Start();
            var service = new global::DBFileLocation.Droid.DBFileService();
            string sDir = Path.Combine(DataDir, "Assets");
            string sBook = Path.Combine(sDir, "SpellListWoW.db"), sVersions = Path.Combine(sDir, "DBVersion.txt");
            // The asset's size in the build output tells a fresh copy apart from the user's text.
            long lAssetSize = new FileInfo(Path.Combine(System.AppContext.BaseDirectory, "Assets", "SpellListWoW.db")).Length;

            Assert.NotNull(service.GetLocalFilePath("SpellListWoW.db", true));
            Assert.Equal(lAssetSize, new FileInfo(sBook).Length);
            // While the recorded version is unchanged, a copy already in the folder is kept.
            File.WriteAllText(sBook, "user copy");
            service.GetLocalFilePath("SpellListWoW.db", true);
            Assert.Equal("user copy", File.ReadAllText(sBook));

            // Recording an older version makes the next open replace the copy.
            File.WriteAllText(sVersions, File.ReadAllText(sVersions).Replace("SpellListWoW.db=1.0.0.0", "SpellListWoW.db=0.9.0.0"));
            // A copy that fails keeps the old version, so the next open copies again.
            File.Delete(sBook);
            // A folder at the book's path makes the copy fail, and GetLocalFilePath then gives
            // null.
            Directory.CreateDirectory(sBook);
            Assert.Null(service.GetLocalFilePath("SpellListWoW.db", true));
            Directory.Delete(sBook);
            File.WriteAllText(sBook, "user copy");
            service.GetLocalFilePath("SpellListWoW.db", true);
            Assert.Equal(lAssetSize, new FileInfo(sBook).Length);
            Assert.Contains("SpellListWoW.db=1.0.0.0", File.ReadAllText(sVersions));
            // GetVersion returns what follows the name in the version file, the equals sign
            // included.
            Assert.Equal("=1.0.0.0", service.GetVersion("DBVersion.txt", "SpellListWoW.db"));

            // With false an existing file is not replaced, so the user's lists survive later
            // opens.
            service.GetLocalFilePath("CustomFavorites.db", false);
            File.WriteAllText(Path.Combine(sDir, "CustomFavorites.db"), "user lists");
            service.GetLocalFilePath("CustomFavorites.db", false);
            Assert.Equal("user lists", File.ReadAllText(Path.Combine(sDir, "CustomFavorites.db")));
        }

        [Fact]
        public void AddingASpellTwiceKeepsOneFavoriteRow()
        {
            OpenBook(1);
            // Makes a favorites list whose name holds an apostrophe; as the message and the row
            // show, the app stores it with a backtick instead.
            Do("tap imgTopBoxNext", "tap imgFavoritesNew", "type txtInputBoxText Cleric's", "tap imgInputBoxOK", "tap imgTopBoxPrev");
            SearchName("Quiet");
            Do("tap imgAddSpellsToFav", "yes", "ok");
            Assert.Contains("Spell added to Cleric`s' list.", Do("tap imgAddSpellsToFav", "yes"));

            using var connection = new SqliteConnection("Filename=" + Path.Combine(DataDir, "Assets", "CustomFavorites.db"));
            connection.Open();
            var command = new SqliteCommand("SELECT FavoritesList.Description, FavoritesList.SpellDB, FavoriteSpells.SpellsListKey FROM FavoritesList " +
                "INNER JOIN FavoriteSpells ON FavoritesList.FavoritesListKey = FavoriteSpells.FavoritesListKey", connection);
            using var reader = command.ExecuteReader();
            Assert.True(reader.Read());
            Assert.Equal(("Cleric`s", 3L, 2L), (reader.GetString(0), reader.GetInt64(1), reader.GetInt64(2)));
            // A second row would mean the second add was stored too.
            Assert.False(reader.Read());
        }
    }
}
