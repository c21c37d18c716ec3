#pragma warning disable 1591

namespace TheGrandGrimoire.Droid {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xamarin.Android.Build.Tasks", "12.1.0.11")]
    public partial class Resource {
        static Resource() {
            global::Android.Runtime.ResourceIdManager.UpdateIdValues();
        }

        public partial class Layout {

            public const int Tabbar = 2130837504;

            public const int Toolbar = 2130837505;

            private Layout() {
            }
        }
    }
}
