// Stand-in for OpenNETCF.Net.NetworkInformation NetworkInterface / INetworkInterface: the machine's own
// network interfaces, by name, and the device's links: "BTPAN1" while the ProntoHelpers stand-in keeps a
// Bluetooth PAN link, "BluetoothSYN" while ActiveSync (the coredll stand-in's window "ReplLog") runs over
// Bluetooth; each has address and gateway 127.0.0.1. Binding an adapter to its protocols is the device's
// job: Bind, Unbind and Rebind answer plainly. Partial, so other parts' files can add members.
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;

namespace OpenNETCF.Net.NetworkInformation
{
    public partial interface INetworkInterface
    {
        string Name { get; }
    }

    public partial class NetworkInterface : INetworkInterface
    {
        public string Name { get; protected set; }

        protected NetworkInterface(string name) { Name = name; }

        public static INetworkInterface[] GetAllNetworkInterfaces()
        {
            return System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                .Select(n => (INetworkInterface)new NetworkInterface(n.Name))
                .Concat(WirelessZeroConfigNetworkInterface.PoweredAdapters()).Concat(DeviceLinks()).ToArray();
        }

        [DllImport("ProntoHelpers")] private static extern int BTHPANLinkUp();
        [DllImport("coredll")] private static extern System.IntPtr FindWindow(string className, int title);

        private static IEnumerable<INetworkInterface> DeviceLinks()
        {
            if (BTHPANLinkUp() != 0) yield return new LinkInterface("BTPAN1");
            using (var comm = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"ControlPanel\Comm"))
                if (FindWindow("ReplLog", 0) != System.IntPtr.Zero && comm != null && "BTAS".Equals(comm.GetValue("Cnct")))
                    yield return new LinkInterface("BluetoothSYN");
        }

        private class LinkInterface : NetworkInterface
        {
            internal LinkInterface(string name) : base(name) { }
            public override IPAddress CurrentIpAddress { get { return IPAddress.Loopback; } }
            public override IPInterfaceProperties GetIPProperties()
            {
                var p = new IPInterfaceProperties();
                p.GatewayAddresses.Add(new GatewayIPAddressInformation(IPAddress.Loopback));
                return p;
            }
        }

        public void Bind() { }
        public void Unbind() { }
        public void Rebind() { }
    }
}
