/*
 * Writes a string, an int and a bool through RegistryService and reads each back with its type; a
 * key that was never written reads as null and does not throw.
 */
using Xunit;

namespace TheGrandGrimoire.Droid.Tests
{
    public class RegistryServiceTests : AppTest
    {
        [Fact]
        public void ReadsBackEachStoredTypeAndNothingForAMissingKey()
        {
            Start();
            var registry = new global::RegistryEditor.Droid.RegistryService();
            registry.WriteValue("Text", "#FF0000");
            registry.WriteValue("Number", 6);
            registry.WriteValue("Flag", true);

            Assert.Equal("#FF0000", registry.ReadValue("Text"));
            Assert.Equal(6, registry.ReadValue("Number"));
            Assert.Equal(true, registry.ReadValue("Flag"));
            Assert.Null(registry.ReadValue("Missing"));
        }
    }
}
