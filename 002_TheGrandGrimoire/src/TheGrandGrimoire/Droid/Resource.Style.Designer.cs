#pragma warning disable 1591

namespace TheGrandGrimoire.Droid {

    public partial class Resource {

        public partial class Style {

            public const int MyTheme = 2130903040;

            static Style() {
                Android.Runtime.ResourceIdManager.UpdateIdValues();
            }

            private Style() {
            }
        }
    }
}
#pragma warning restore 1591
