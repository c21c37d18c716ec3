// Stand-in for the phone: the app's data folder is DEVICE_DATA (a folder under the system's temporary
// folder by default), power saver is on when DEVICE_POWER_SAVER is 1; commands come one a line on input.
using System;
using System.IO;

namespace DeviceStandIn
{
    public static class Program
    {
        public static int Main()
        {
            var phone = new Phone(Environment.GetEnvironmentVariable("DEVICE_DATA") ?? Path.Combine(Path.GetTempPath(), "TheGrandGrimoire-device"),
                Environment.GetEnvironmentVariable("DEVICE_POWER_SAVER") == "1");
            Console.WriteLine(phone.Start());
            string sLine;
            while (phone.Running && (sLine = Console.ReadLine()) != null)
            {
                if (sLine.Trim() == "quit")
                    break;
                if (sLine.Trim().Length > 0)
                    Console.WriteLine(phone.Do(sLine));
            }
            return 0;
        }
    }
}
