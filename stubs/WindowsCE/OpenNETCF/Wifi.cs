// Stand-in for the OpenNETCF Smart Device Framework's Wi-Fi classes (OpenNETCF.Net.NetworkInformation):
// the notetaker's internal wireless adapter "BGW1" under Wireless Zero Config. It is listed while the
// chip's power, which ProntoLib.WLAN.Power switches, is on. It keeps the preferred-network list, sees the nearby access points listed in the file
// AccessPoints.txt beside this assembly, and associates with the first preferred network that is nearby
// and whose authentication and encryption fit; with the right key it gets its IP details (address and
// gateway 127.0.0.1), with a wrong one it stays without an address. Ping hands on to .NET's Ping.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

namespace OpenNETCF.Net.NetworkInformation
{
    public enum AuthenticationMode { Open = 0, Shared = 1, AutoSwitch = 2, WPA = 3, WPAPSK = 4, WPAAdHoc = 5, WPA2 = 6, WPA2PSK = 7 }
    public enum WEPStatus { WEPEnabled = 0, WEPDisabled = 1, EncryptionDisabled = 1, WEPKeyAbsent = 2, WEPNotSupported = 3, TKIPEnabled = 4, TKIPKeyAbsent = 5, AESEnabled = 6, AESKeyAbsent = 7 }
    public enum EAPType { MD5 = 4, TLS = 13, PEAP = 25, MSCHAPv2 = 26 }
    public enum InfrastructureMode { AdHoc = 0, Infrastructure = 1, AutoUnknown = 2 }
    public enum StrengthType { NotAWirelessAdapter, NoSignal, VeryLow, Low, Good, VeryGood, Excellent }

    public class EAPParameters
    {
        public bool Enable8021x;
        public EAPType EapType;
        public int EapFlags;
        public IntPtr AuthData;
        public int AuthDataLen;
    }

    public class SignalStrength
    {
        public SignalStrength(int decibels, bool wireless = true) { Decibels = decibels; Wireless = wireless; }
        public int Decibels { get; private set; }
        private bool Wireless;
        public StrengthType Strength
        {
            get
            {
                if (!Wireless) return StrengthType.NotAWirelessAdapter;
                if (Decibels > -57) return StrengthType.Excellent;
                if (Decibels > -68) return StrengthType.VeryGood;
                if (Decibels > -72) return StrengthType.Good;
                if (Decibels > -80) return StrengthType.Low;
                if (Decibels > -90) return StrengthType.VeryLow;
                return StrengthType.NoSignal;
            }
        }
    }

    public class RadioConfiguration
    {
        public RadioConfiguration(int channel) { Frequency = channel > 0 ? (2407 + 5 * channel) * 1000 : 0; }
        /// <summary>kHz</summary>
        public int Frequency { get; private set; }
    }

    /// <summary>An access point of AccessPoints.txt: name | MAC | channel | dBm | authentication | privacy | mode | key.</summary>
    public class AccessPoint
    {
        public string Name { get; internal set; }
        public System.Net.NetworkInformation.PhysicalAddress PhysicalAddress { get; internal set; }
        public int Channel { get; internal set; }
        public SignalStrength SignalStrength { get; internal set; }
        public AuthenticationMode AuthenticationMode { get; internal set; }
        public WEPStatus Privacy { get; internal set; }
        public InfrastructureMode InfrastructureMode { get; internal set; }
        internal string Key = "";
        public override string ToString() { return Name; }
    }

    public class AccessPointCollection : IEnumerable
    {
        private readonly WirelessZeroConfigNetworkInterface m_Adapter;
        private readonly bool m_Nearby;
        private List<AccessPoint> m_List;

        internal AccessPointCollection(WirelessZeroConfigNetworkInterface adapter, bool nearby)
        {
            m_Adapter = adapter;
            m_Nearby = nearby;
            Refresh();
        }

        public WirelessNetworkInterface AssociatedAdapter { get { return m_Adapter; } }
        public int Count { get { return m_List.Count; } }
        public IEnumerator GetEnumerator() { return m_List.ToArray().GetEnumerator(); }

        public void Refresh()
        {
            m_List = m_Nearby ? WirelessZeroConfigNetworkInterface.ReadNearby() : WirelessZeroConfigNetworkInterface.Preferred(m_Adapter.Name);
        }
    }

    public class GatewayIPAddressInformation
    {
        public GatewayIPAddressInformation(IPAddress address) { Address = address; }
        public IPAddress Address { get; private set; }
    }

    public class GatewayIPAddressInformationCollection : List<GatewayIPAddressInformation> { }

    public class IPInterfaceProperties
    {
        public List<IPAddress> DhcpServerAddresses { get; } = new List<IPAddress>();
        public GatewayIPAddressInformationCollection GatewayAddresses { get; } = new GatewayIPAddressInformationCollection();
        public List<IPAddress> WinsServersAddresses { get; } = new List<IPAddress>();
    }

    public partial interface INetworkInterface
    {
        IPAddress CurrentIpAddress { get; }
        IPInterfaceProperties GetIPProperties();
    }

    public partial class NetworkInterface
    {
        public virtual IPAddress CurrentIpAddress { get { return IPAddress.Any; } }
        public virtual IPAddress CurrentSubnetMask { get { return IPAddress.Any; } }
        public virtual int Speed { get { return 0; } }
        public virtual DateTime DhcpLeaseObtained { get { return DateTime.MinValue; } }
        public virtual DateTime DhcpLeaseExpires { get { return DateTime.MinValue; } }
        public virtual System.Net.NetworkInformation.OperationalStatus InterfaceOperationalStatus { get { return System.Net.NetworkInformation.OperationalStatus.Unknown; } }
        public virtual System.Net.NetworkInformation.PhysicalAddress GetPhysicalAddress() { return System.Net.NetworkInformation.PhysicalAddress.None; }
        public virtual IPInterfaceProperties GetIPProperties() { return new IPInterfaceProperties(); }
        /// <summary>
        /// Null in this stub for adapters that don't override it, and the other members above give
        /// fixed empty values; the real class reports the adapter's own addresses, lease times,
        /// status and counters.
        /// </summary>
        public virtual System.Net.NetworkInformation.IPv4InterfaceStatistics GetIPv4Statistics() { return null; }
        public virtual void Refresh() { }
    }

    public class WirelessNetworkInterface : NetworkInterface
    {
        protected WirelessNetworkInterface(string name) : base(name) { }
        public virtual SignalStrength SignalStrength { get { return new SignalStrength(-100); } }
        public virtual string AssociatedAccessPoint { get { return null; } }
        public virtual RadioConfiguration RadioConfiguration { get { return new RadioConfiguration(0); } }
    }

    public class WirelessZeroConfigNetworkInterface : WirelessNetworkInterface
    {
        private static readonly string[] DeviceAdapters = { "BGW1" };
        /// <summary>
        /// The preferred lists live only in this process's memory, so they are empty in every new
        /// process; Wireless Zero Config keeps its preferred networks in the device's
        /// configuration, where they outlast the process.
        /// </summary>
        private static readonly Dictionary<string, List<AccessPoint>> PreferredLists = new Dictionary<string, List<AccessPoint>>();
        private static readonly Dictionary<string, DateTime> Associated = new Dictionary<string, DateTime>();

        private WirelessZeroConfigNetworkInterface(string name) : base(name) { }

        /// <summary>The device's Wi-Fi adapters while the chip's power (ProntoLib.WLAN.Power) is on, for
        /// GetAllNetworkInterfaces.</summary>
        public static INetworkInterface[] PoweredAdapters()
        {
            var wlan = Type.GetType("ProntoLib.WLAN, ProntoLib");
            if (wlan != null && !(bool)wlan.GetProperty("Power").GetValue(null, null)) return new INetworkInterface[0];
            return DeviceAdapters.Select(n => (INetworkInterface)new WirelessZeroConfigNetworkInterface(n)).ToArray();
        }

        internal static List<AccessPoint> ReadNearby()
        {
            var list = new List<AccessPoint>();
            string file = Path.Combine(Path.GetDirectoryName(typeof(AccessPoint).Assembly.Location), "AccessPoints.txt");
            if (!File.Exists(file)) return list;
            foreach (string line in File.ReadAllLines(file))
            {
                string[] f = line.Split('|').Select(s => s.Trim()).ToArray();
                if (line.TrimStart().StartsWith("#") || f.Length < 7) continue;
                list.Add(new AccessPoint
                {
                    Name = f[0],
                    PhysicalAddress = System.Net.NetworkInformation.PhysicalAddress.Parse(f[1].ToUpperInvariant()),
                    Channel = int.Parse(f[2]),
                    SignalStrength = new SignalStrength(int.Parse(f[3])),
                    AuthenticationMode = (AuthenticationMode)Enum.Parse(typeof(AuthenticationMode), f[4], true),
                    Privacy = (WEPStatus)Enum.Parse(typeof(WEPStatus), f[5], true),
                    InfrastructureMode = (InfrastructureMode)Enum.Parse(typeof(InfrastructureMode), f[6], true),
                    Key = f.Length > 7 ? f[7] : ""
                });
            }
            return list;
        }

        internal static List<AccessPoint> Preferred(string adapter)
        {
            lock (PreferredLists)
            {
                if (!PreferredLists.ContainsKey(adapter)) PreferredLists[adapter] = new List<AccessPoint>();
                return PreferredLists[adapter];
            }
        }

        public AccessPointCollection PreferredAccessPoints { get { return new AccessPointCollection(this, false); } }
        public AccessPointCollection NearbyAccessPoints { get { return new AccessPointCollection(this, true); } }

        /// <summary>Adds (or replaces) a preferred network; index 1 puts it first.</summary>
        public bool AddPreferredNetwork(string SSID, bool infrastructureMode, string key, int index, AuthenticationMode authMode, WEPStatus privacyMode, EAPParameters eapParams)
        {
            if (string.IsNullOrEmpty(SSID)) return false;
            var list = Preferred(Name);
            lock (PreferredLists)
            {
                list.RemoveAll(a => a.Name == SSID);
                list.Insert(Math.Max(0, Math.Min(index - 1, list.Count)), new AccessPoint
                {
                    Name = SSID, AuthenticationMode = authMode, Privacy = privacyMode, Key = key ?? "",
                    InfrastructureMode = infrastructureMode ? InfrastructureMode.Infrastructure : InfrastructureMode.AdHoc
                });
            }
            return true;
        }

        public bool RemovePreferredNetwork(string SSID)
        {
            lock (PreferredLists) return Preferred(Name).RemoveAll(a => a.Name == SSID) > 0;
        }

        /// <summary>The nearby access point of the first preferred network whose settings fit, and whether its key fits.</summary>
        private AccessPoint Association(out bool keyFits)
        {
            keyFits = false;
            List<AccessPoint> preferred;
            lock (PreferredLists) preferred = Preferred(Name).ToList();
            var nearby = ReadNearby();
            foreach (var p in preferred)
            {
                var ap = nearby.FirstOrDefault(n => n.Name == p.Name && n.AuthenticationMode == p.AuthenticationMode && n.Privacy == p.Privacy);
                if (ap == null) continue;
                string hex = string.Concat(ap.Key.Select(c => ((int)c).ToString("X2")));
                keyFits = ap.Key == p.Key || string.Equals(hex, p.Key, StringComparison.OrdinalIgnoreCase);
                lock (Associated) if (!Associated.ContainsKey(Name + ap.Name)) Associated[Name + ap.Name] = DateTime.Now;
                return ap;
            }
            lock (Associated) Associated.Clear();
            return null;
        }

        private bool Connected { get { return Association(out bool keyFits) != null && keyFits; } }

        public override string AssociatedAccessPoint { get { var ap = Association(out bool k); return ap == null ? "" : ap.Name; } }
        public override SignalStrength SignalStrength { get { var ap = Association(out bool k); return ap == null ? new SignalStrength(-100) : ap.SignalStrength; } }
        public override RadioConfiguration RadioConfiguration { get { var ap = Association(out bool k); return new RadioConfiguration(ap == null ? 0 : ap.Channel); } }
        public override IPAddress CurrentIpAddress { get { return Connected ? IPAddress.Loopback : IPAddress.Any; } }
        public override IPAddress CurrentSubnetMask { get { return Connected ? IPAddress.Parse("255.0.0.0") : IPAddress.Any; } }
        /// <summary>
        /// A fixed rate while associated with the right key; a real adapter reports the link rate
        /// its driver gives.
        /// </summary>
        public override int Speed { get { return Connected ? 54000000 : 0; } }
        public override System.Net.NetworkInformation.OperationalStatus InterfaceOperationalStatus { get { return Connected ? System.Net.NetworkInformation.OperationalStatus.Up : System.Net.NetworkInformation.OperationalStatus.Down; } }
        /// <summary>
        /// A fixed address in this stub; the real adapter reports the MAC of its own chip.
        /// </summary>
        public override System.Net.NetworkInformation.PhysicalAddress GetPhysicalAddress() { return new System.Net.NetworkInformation.PhysicalAddress(new byte[] { 0x02, 0, 0, 0, 0x12, 0x01 }); }

        public override DateTime DhcpLeaseObtained
        {
            get
            {
                var ap = Association(out bool keyFits);
                lock (Associated) return ap != null && keyFits ? Associated[Name + ap.Name] : DateTime.MinValue;
            }
        }
        public override DateTime DhcpLeaseExpires { get { return Connected ? DhcpLeaseObtained.AddDays(1) : DateTime.MinValue; } }

        public override IPInterfaceProperties GetIPProperties()
        {
            var p = new IPInterfaceProperties();
            if (!Connected) return p;
            p.DhcpServerAddresses.Add(IPAddress.Loopback);
            p.GatewayAddresses.Add(new GatewayIPAddressInformation(IPAddress.Loopback));
            return p;
        }

        /// <summary>The traffic of this machine's loopback, where the adapter's addresses lead.</summary>
        public override System.Net.NetworkInformation.IPv4InterfaceStatistics GetIPv4Statistics()
        {
            return System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                .First(n => n.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Loopback).GetIPv4Statistics();
        }
    }

    public class PingOptions
    {
        public bool DontFragment { get; set; }
        public int Ttl { get; set; } = 128;
    }

    public class PingReply
    {
        internal PingReply(System.Net.NetworkInformation.PingReply r) { Status = r.Status; RoundTripTime = r.RoundtripTime; Address = r.Address; }
        public System.Net.NetworkInformation.IPStatus Status { get; private set; }
        public long RoundTripTime { get; private set; }
        public IPAddress Address { get; private set; }
    }

    public class Ping
    {
        public PingReply Send(IPAddress address, byte[] buffer, int timeout, PingOptions options)
        {
            using (var p = new System.Net.NetworkInformation.Ping())
                return new PingReply(p.Send(address, timeout, buffer, new System.Net.NetworkInformation.PingOptions(options.Ttl, options.DontFragment)));
        }
    }
}
