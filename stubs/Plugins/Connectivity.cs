// Stand-in for Plugin.Connectivity (not served by NuGet): reports whether this machine has a network up.
using System.Net.NetworkInformation;

namespace Plugin.Connectivity
{
    public class ConnectivityImplementation
    {
        public bool IsConnected => NetworkInterface.GetIsNetworkAvailable();
    }

    public static class CrossConnectivity
    {
        public static ConnectivityImplementation Current { get; } = new ConnectivityImplementation();
    }
}
