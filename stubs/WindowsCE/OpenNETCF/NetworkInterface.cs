// Stand-in for OpenNETCF.Net.NetworkInformation NetworkInterface / INetworkInterface: the machine's own
// network interfaces, by name. Binding an adapter to its protocols is the device's job: Bind, Unbind and
// Rebind answer plainly. Partial, so other parts' files can add members.
using System.Linq;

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
                .Concat(WirelessZeroConfigNetworkInterface.PoweredAdapters()).ToArray();
        }

        public void Bind() { }
        public void Unbind() { }
        public void Rebind() { }
    }
}
