/*
 * Drives favorites lists through screen commands. A free user is held to one list, which can be
 * renamed, filled from a shown spell or from checked search rows, filtered by level and emptied.
 * An owner keeps several lists and picks the one to add to.
 */
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class FavoritesJobTests : AppTest
    {
        /// <summary>
        /// Taps new, types the name and confirms, then returns the screen text after OK.
        /// </summary>
        private string NewList(string sName) => Do("tap imgFavoritesNew", "type txtInputBoxText " + sName, "tap imgInputBoxOK");

        [Fact]
        public void FreeUserKeepsOneListAndFillsViewsAndEmptiesIt()
        {
            OpenBook(0);
            Assert.Contains("image (imgTopBoxPrev)", Do("tap imgTopBoxNext"));
            Assert.Contains("picker (pkrFavoritesList) Select Favorite", NewList("Mage"));
            // A free user is refused a second new list.
            Assert.Contains("only allowed one Character Favorite", Do("tap imgFavoritesNew"));
            // Entry 0 of the picker is Select Favorite, so 1 picks the first list.
            Do("ok", "pick pkrFavoritesList 1");
            Assert.Contains("lblInputBoxMessage", Do("tap imgFavEditName"));
            Assert.Contains("picker (pkrFavoritesList) Sage", Do("type txtInputBoxText Sage", "tap imgInputBoxOK"));

            // The shown spell, then the checked rows, go to the only list.
            Do("tap imgTopBoxPrev");
            SearchName("Glass");
            Assert.Contains("Add spell to Sage's list?", Do("tap imgAddSpellsToFav"));
            Assert.Contains("Spell added to Sage's list.", Do("yes"));
            // This goes back, clears the fields and searches with nothing typed; yes answers the
            // question that follows, and the result rows come up for the next line to check.
            Do("ok", "tap imgSearchBackButton", "tap imgClearFields", "wait 1500", "tap imgSearch", "yes", "wait 200");
            Assert.Contains("Add selected spells to Sage's list?", Do("check Bone Chorus (Level: 5)", "check Spark Flicker (Level: Cantrip)", "tap imgAddSpellsToFav"));
            Do("yes", "ok");

            string sScreen = Do("tap imgTopBoxNext");
            // Each level heading takes its own numbered row above its spells, so three spells fill
            // six rows.
            Assert.Contains("12.1 [ ] LEVEL: CANTRIP\n      12.2 [ ] Spark Flicker\n      12.3 [ ] LEVEL: 3\n      12.4 [ ] Glass Mirage\n      12.5 [ ] LEVEL: 5\n      12.6 [ ] Bone Chorus\n", sScreen);
            Assert.Contains("picker (pkrFavSpellLevels) Spell Levels: All", sScreen);
            // A tick dropped by a reload is not removed with the later ones.
            Do("check Bone Chorus");
            // Picking entry 2 of the level filter leaves Glass Mirage alone at 12.1, with no
            // heading row, so Bone Chorus and its tick drop out.
            sScreen = Do("pick pkrFavSpellLevels 2");
            Assert.Contains("12.1 [ ] Glass Mirage\n", sScreen);
            Assert.DoesNotContain("Bone Chorus", sScreen);

            sScreen = Do("tap Glass Mirage");
            Assert.Contains("html Name: Glass Mirage", sScreen);
            Assert.DoesNotContain("lvwFavSpellList", sScreen);
            Assert.Contains("12.1 [ ] Glass Mirage", Do("tap imgFavBackButton"));

            Do("check Glass Mirage");
            Assert.Contains("remove selected spells", Do("tap imgFavSpellDelete"));
            Assert.DoesNotContain("Glass Mirage", Do("yes"));
            // With Glass Mirage gone, its LEVEL: 3 heading goes too, so Bone Chorus moves up from
            // 12.6 to 12.4.
            Assert.Contains("12.4 [ ] Bone Chorus", Do("pick pkrFavSpellLevels 0"));
            Do("check Spark Flicker", "check Bone Chorus", "tap imgFavSpellDelete");
            Assert.DoesNotContain("12.1", Do("yes"));
            Assert.Contains("Are you sure", Do("tap imgFavoritesDelete"));
            Assert.Contains("Favorite -'Sage' has been removed.", Do("yes"));
            sScreen = Do("ok");
            Assert.Contains("picker (pkrFavoritesList) Select Favorite", sScreen);
            Assert.DoesNotContain("Sage", sScreen);
        }

        [Fact]
        public void OwnerHasManyListsAndIsAskedWhichOneToAddTo()
        {
            Subscribe();
            Do("tap imgLeftSlide", "wait 1000", "tap imgTopBoxNext");
            NewList("Bard");
            Assert.Contains("picker (pkrFavoritesList) Select Favorite", NewList("Wizard"));
            Do("tap imgTopBoxPrev");
            SearchName("Cinder");
            // With more than one list, the owner is asked to choose from a picker numbered from 0.
            Assert.Contains("PICKER 0 Bard | 1 Wizard", Do("tap imgAddSpellsToFav"));
            Assert.Contains("Spell added to Wizard's list.", Do("pick pkrSelectFavChar 1"));
            Do("ok");
            SearchName("Glass");
            Do("tap imgAddSpellsToFav");
            Assert.Contains("Spell added to Wizard's list.", Do("pick pkrSelectFavChar 1"));
            // Entry 0 of pkrFavoritesList is Select Favorite, so 2 opens Wizard, which holds both
            // added spells.
            Assert.Contains("11.2 [ ] Cinder Storm\n      11.3 [ ] Glass Mirage\n", Do("ok", "tap imgTopBoxNext", "pick pkrFavoritesList 2"));
            // An owner can make a third list without any error.
            Assert.DoesNotContain("Err#", NewList("Cleric"));
        }
    }
}
