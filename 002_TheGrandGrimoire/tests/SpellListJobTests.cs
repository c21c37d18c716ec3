/*
 * Drives the spell list page through screen steps and checks the text each step returns. It covers
 * opening every book from the select page, filtering, sorting and clearing a search, the Rifts PPE
 * range, a result's detail, the help page and the back button. A search with no filter asks for
 * confirmation first, and a search that finds a single spell shows its detail instead of a list.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class SpellListJobTests : AppTest
    {
        [Fact]
        public void EachBookOpensFromItsHighlightedLogo()
        {
            // Logos in book order, so a logo's index is the index OpenBook takes elsewhere; each
            // is checked in its highlighted form.
            string[] logos = { "Dnd35logo", "Dnd5edLogo", "PathfinderLogo", "RiftsLogo", "WowLogo" };
            StartToSelectPage();
            for (int iBook = 0; iBook < logos.Length; iBook++)
            {
                // The loop relies on the select page coming back at the first book after each
                // return to the main menu, so book n needs n taps on the right arrow.
                for (int i = 0; i < iBook; i++)
                    Do("tap imgRightArrow", "wait 1000");
                Assert.Contains(logos[iBook] + "Highlight.png", Do("tap imgLeftSlide"));
                string sScreen = Do("wait 1000");
                Assert.Contains("== frmSpellListPage ==", sScreen);
                // Book 3 is Rifts, whose page has a PPE From entry where the other books have a
                // class picker.
                Assert.Contains(iBook == 3 ? "entry (txtISPPEFrom) From" : "picker (pkrClass) Class", sScreen);
                Assert.Contains("== frmSelectScreen ==", Do("tap imgMainMenu", "yes"));
            }
        }

        [Fact]
        public void SearchFiltersAloneAndTogether()
        {
            OpenBook(0);
            // Choice 4 of the level picker shows as level 3 (see the help test), so both rows
            // found are level 3 spells.
            string sScreen = Do("pick pkrSpellLevel 4", "tap imgSearch", "wait 200");
            Assert.Contains("17.1 [ ] Cinder Storm (Level: 3)", sScreen);
            Assert.Contains("17.2 [ ] Glass Mirage (Level: 3)", sScreen);

            // Each filter works alone; each of these choices matches one spell.
            Assert.Contains("html Name: Glass Mirage", Do("tap imgClearFields", "wait 1500", "pick pkrClass 1", "tap imgSearch", "wait 200"));
            Assert.Contains("html Name: Bone Chorus", Do("tap imgClearFields", "wait 1500", "pick pkrSchool 5", "tap imgSearch", "wait 200"));
            Do("tap imgClearFields", "wait 1500", "pick pkrSpellLevel 4", "pick pkrClass 5");
            Assert.Contains("html Name: Cinder Storm", SearchName("storm"));
            Assert.Contains("No Spells were found.", Do("pick pkrSchool 4", "tap imgSearch", "wait 200"));
        }

        [Fact]
        public void SearchingAllAsksFirstAndNoMatchSaysSo()
        {
            OpenBook(0);
            Assert.Contains("ALERT : Are you sure you want to search all spells?", Do("tap imgSearch"));
            // Answering no skips the search, so no result list appears.
            Assert.DoesNotContain("lvwSearchSpellList", Do("no", "wait 200"));
            Assert.Contains("17.5 [ ] Warding Circle (Level: 1)", Do("tap imgSearch", "yes", "wait 200"));
            Assert.Contains("label No Spells were found.", SearchName("zzz"));
        }

        [Fact]
        public void RiftsSearchesByPpeRangeAndLevel()
        {
            OpenBook(3);
            // While focused the entry shows no placeholder, so its line ends right after the id;
            // the added line break lets this match even when it is the screen's last line.
            Assert.Contains("entry (txtISPPEFrom)\n", Do("tap txtISPPEFrom") + "\n");
            Assert.Contains("entry (txtISPPEFrom) From", Do("tap imgSpellLogo"));
            Assert.Contains("From can not be greater than To", Do("type txtISPPEFrom 30", "type txtISPPETo 10", "tap imgSearch", "wait 200"));
            // ok closes the range alert before a valid range of 10 to 30 is typed.
            string sScreen = Do("ok", "type txtISPPEFrom 10", "type txtISPPETo 30", "tap imgSearch", "wait 200");
            Assert.Contains("[ ] Rust Hex (Level: 5)", sScreen);
            Assert.Contains("[ ] Wired Charm (Level: 3)", sScreen);
            Assert.DoesNotContain("Kinetic Spark", sScreen);
            Assert.Contains("Level: Special", Do("tap imgClearFields", "wait 1500", "pick pkrSpellLevel 1", "tap imgSearch", "wait 200"));
            // A To too large for a whole number is no range, so every spell is asked for.
            Assert.Contains("Are you sure you want to search all spells?", Do("tap imgClearFields", "wait 1500", "type txtISPPEFrom 10", "type txtISPPETo 99999999999", "tap imgSearch"));
        }

        [Fact]
        public void NamePlaceholderAndClearFields()
        {
            OpenBook(0);
            Assert.Contains("entry (txtNameValue)\n", Do("tap txtNameValue") + "\n");
            Assert.Contains("entry (txtNameValue) Search by Name", Do("tap imgSpellLogo"));
            Do("pick pkrSpellLevel 4", "pick pkrClass 5", "pick pkrSchool 3");
            string sScreen = SearchName("storm");
            Assert.Contains("html Name: Cinder Storm", sScreen);
            // Clearing resets every picker to its title and the name entry to its placeholder, and
            // removes any shown detail.
            sScreen = Do("tap imgClearFields");
            Assert.Contains("picker (pkrSpellLevel) Level", sScreen);
            Assert.Contains("picker (pkrClass) Class", sScreen);
            Assert.Contains("picker (pkrSchool) School", sScreen);
            Assert.Contains("entry (txtNameValue) Search by Name", sScreen);
            Assert.DoesNotContain("html", sScreen);
            Assert.Contains("imgClearFields", Do("wait 1500"));
        }

        [Fact]
        public void ResultsSortByClassLevelNameAndSchool()
        {
            OpenBook(0);
            Do("tap imgSearch", "yes", "wait 200");
            // Each sort starts with a tap on imgSort, which opens the menu of choices; a choice
            // re-sorts the list, and the first row changes with it.
            Assert.Contains("lblSortByLevel", Do("tap imgSort"));
            Assert.Contains("17.1 [ ] Spark Flicker (Level: Cantrip)", Do("tap lblSortByLevel"));
            Assert.Contains("17.1 [ ] Warding Circle (Level: 1)", Do("tap imgSort", "tap imgSortSchool"));
            Assert.Contains("17.1 [ ] Glass Mirage (Level: 3)", Do("tap imgSort", "tap lblSortByClass"));
            string sScreen = Do("tap imgSort", "tap lblSortByName");
            Assert.Contains("label (lblSortByDisplay) Name", sScreen);
            Assert.Contains("17.1 [ ] Bone Chorus (Level: 5)", sScreen);
            // The sort label stands once in the search box, and the custom spells panel is on the page.
            Assert.Single(Phone.Page.Descendants(), e => e.ClassId == "lblSortByDisplay");
            Assert.Single(Phone.Page.Descendants(), e => e.ClassId == "ablCustomSpells");
        }

        [Fact]
        public void ResultRowOpensItsDetailAndBackReturnsToTheList()
        {
            OpenBook(0);
            Do("tap imgSearch", "yes", "wait 200");
            // A result row is tapped by its own text; the detail then replaces the list.
            string sScreen = Do("tap Glass Mirage (Level: 3)");
            Assert.Contains("html Name: Glass Mirage", sScreen);
            Assert.DoesNotContain("lvwSearchSpellList", sScreen);
            sScreen = Do("tap imgSearchBackButton");
            Assert.DoesNotContain("html", sScreen);
            Assert.Contains("17.2 [ ] Cinder Storm (Level: 3)", sScreen);
        }

        [Fact]
        public void HelpKeepsTheFiltersAndCommentOpensTheWebPage()
        {
            OpenBook(0);
            Do("pick pkrSpellLevel 4", "pick pkrClass 5", "type txtNameValue storm");
            Assert.Contains("== frmHelpPage ==", Do("tap imgHelp"));
            // The comment link's address goes to standard output, so that output is caught in a
            // writer; finally restores the old output even if the tap throws, so later output is
            // not lost.
            var console = Console.Out;
            var output = new StringWriter();
            Console.SetOut(output);
            try
            {
                Do("tap Comment.png");
            }
            finally
            {
                Console.SetOut(console);
            }
            Assert.StartsWith("BROWSER https://www.facebook.com/", output.ToString());

            string sScreen = Do("tap BackButon.png");
            // Returning from help keeps the filters: choice 4 of the level picker shows 3 and
            // choice 5 of the class picker shows Wizard.
            Assert.Contains("picker (pkrSpellLevel) 3", sScreen);
            Assert.Contains("picker (pkrClass) Wizard", sScreen);
            Assert.Contains("entry (txtNameValue) storm", sScreen);
            Assert.Contains("picker (pkrClass) Wizard", Do("tap imgHelp", "back"));
        }

        [Fact]
        public void BackClosesSortThenDetailThenAsksToReturn()
        {
            OpenBook(0);
            Do("tap imgSearch", "yes", "wait 200", "tap imgSort");
            // Back closes the open sort menu first, then the detail, and only then asks about
            // leaving the page.
            Assert.DoesNotContain("lblSortByLevel", Do("back"));
            Do("tap Glass Mirage (Level: 3)");
            string sScreen = Do("back");
            Assert.DoesNotContain("html", sScreen);
            Assert.DoesNotContain("imgAddSpellsToFav", sScreen);
            Assert.Contains("Are you sure you want to return to the selection menu?", Do("back"));
            Assert.Contains("== frmSpellListPage ==", Do("no"));
            Assert.Contains("== frmSelectScreen ==", Do("tap imgMainMenu", "yes"));
        }
    }
}
