/*
 * Opens one book's spell list, searches a spell by name and checks that its detail screen shows
 * the name line, the given field lines and a description heading, once per data row.
 */
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class SpellDetailTests : AppTest
    {
        /// <summary>
        /// Each row gives the book index, the spell, then the detail lines that book's format must
        /// show; params gathers the rest, so rows may differ in length.
        /// </summary>
        [Theory]
        [InlineData(0, "Cinder Storm", "Class: Runebound Archivist Adept Level: 4\n", "Class: Sorcerer Level: 3, Wizard Level: 3\n", "Domain: Fire Level: 4\n", "School: Evocation\n")]
        [InlineData(0, "Warding Circle", "Domain: Fire Level: 2 , Protection Level: 1\n", "School: Abjuration & Conjuration\n", "Area: 10-ft. radius\n", "Spell Resistance: No\n")]
        [InlineData(1, "Thunder Bloom", "Level: 3\n", "Class: Druid, Wizard\n", "SubClass: Storm Domain, Land Circle\n", "Ritual: No\n")]
        [InlineData(1, "Ember Dart", "Level: Cantrip\n", "Class: Wizard\n", "Components: V, S\n", "Range: 60 feet\n")]
        [InlineData(2, "Thorn Lash", "Blood Line: Verdant Level: 1 \n", "Domain: Plant Level: 1 SubDomain: Growth\n", "Class: Druid Level: 1, Witch Level: 2\n")]
        [InlineData(2, "Ash Rain", "Domain: Fire Level: 3\n", "Area: 30-ft. radius\n")]
        [InlineData(3, "Circle of Stillness", "Book: Ley Line Compendium\n", "Level: 8\n", "Ritual: Yes\n", "Radius: 20 feet\n", "Note: Takes ten minutes to draw\n", "PPE: 60\n")]
        [InlineData(3, "Rust Hex", "Curse: Yes\n", "Area Affected: One object\n", "Saving Throw: Standard\n")]
        [InlineData(4, "Soft Mending", "Class: Priest Level: 1, Shaman Level: 2\n", "Saving Throw: Will half\n")]
        public void DetailShowsTheFormatsFields(int iBook, string sSpell, params string[] expected)
        {
            OpenBook(iBook);
            // Drops the six spaces that follow each line break, so an indented field on its own
            // line, such as "Level: 3", matches the expected "Level: 3\n".
            string sScreen = SearchName(sSpell).Replace("\n      ", "\n");
            Assert.Contains("html Name: " + sSpell + "\n", sScreen);
            foreach (string sLine in expected)
                Assert.Contains(sLine, sScreen);
            Assert.Contains("Description:\n", sScreen);
        }
    }
}
