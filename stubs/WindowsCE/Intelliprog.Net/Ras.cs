// Stand-in for the device library Intelliprog.Net (RAS dialler of Windows CE): the phone book of RAS
// entries is kept while the program runs, the device's dial-up modem is listed, and dialling an entry
// goes through the connection states to Connected (no line is really dialled); Hangup disconnects.
using System;
using System.Collections.Generic;

namespace Intelliprog.Net
{
    public enum RasConnState
    {
        OpenPort = 0, PortOpened, ConnectDevice, DeviceConnected, AllDevicesConnected, Authenticate,
        AuthNotify, AuthRetry, AuthCallback, AuthChangePassword, AuthProject, AuthLinkSpeed, AuthAck,
        ReAuthenticate, Authenticated, PrepareForCallback, WaitForModemReset, WaitForCallback, Projected,
        Interactive = 0x1000, RetryAuthentication, CallbackSetByCaller, PasswordExpired,
        Connected = 0x2000, Disconnected
    }

    public enum RasError
    {
        NoError = 0
    }

    public class DeviceInfo
    {
        public string DeviceName;
        public string DeviceType;
        public DeviceInfo(string name, string type) { DeviceName = name; DeviceType = type; }
    }

    public class RasDialParams
    {
        public string EntryName = "";
        public string UserName = "";
        public string Password = "";
        public string Domain = "";
    }

    public class ConnectionStatus
    {
        public RasConnState State;
        public RasError RasError;
    }

    public class RasEntry : IDisposable
    {
        // the states a dial passes, one every StepMs
        static readonly RasConnState[] DialStates = {
            RasConnState.OpenPort, RasConnState.PortOpened, RasConnState.ConnectDevice, RasConnState.DeviceConnected,
            RasConnState.AllDevicesConnected, RasConnState.Authenticate, RasConnState.Authenticated, RasConnState.Connected };
        const int StepMs = 200;

        public string Name = "";
        public string PhoneNumber = "";
        public string AreaCode = "";
        public int CountryCode;
        public int Options;
        public string IPAddress = "", IPAddressDns = "", IPAddressDnsAlt = "", IPAddressWins = "", IPAddressWinsAlt = "";
        public string DeviceName = "";
        public string DeviceType = "";

        internal RasDialParams DialParams = new RasDialParams();
        DateTime dialStart;
        bool dialling;

        public RasDialParams GetDialParams() { return DialParams; }

        /// <summary>Dials the entry; 0 = started (async) or connected.</summary>
        public int Dial(bool async)
        {
            dialStart = async ? DateTime.Now : DateTime.Now.AddMilliseconds(-StepMs * DialStates.Length);
            dialling = true;
            return 0;
        }

        public ConnectionStatus Status
        {
            get
            {
                ConnectionStatus s = new ConnectionStatus();
                if (!dialling) { s.State = RasConnState.Disconnected; return s; }
                int step = (int)((DateTime.Now - dialStart).TotalMilliseconds / StepMs);
                s.State = DialStates[Math.Min(step, DialStates.Length - 1)];
                return s;
            }
        }

        public void Hangup() { dialling = false; }

        public void Dispose() { dialling = false; }
    }

    public static class Ras
    {
        static readonly List<RasEntry> entries = new List<RasEntry>();

        /// <summary>The device's RAS devices: the Bluetooth dial-up modem.</summary>
        public static DeviceInfo[] Devices
        {
            get { return new DeviceInfo[] { new DeviceInfo("BluetoothDUN", "modem") }; }
        }

        public static RasEntry[] Entries
        {
            get { lock (entries) return entries.ToArray(); }
        }

        /// <summary>Adds the entry to the phone book (an entry of the same name is replaced).</summary>
        public static RasEntry CreateEntry(RasEntry entry, RasDialParams dialParams)
        {
            lock (entries)
            {
                entries.RemoveAll(e => string.Equals(e.Name, entry.Name, StringComparison.OrdinalIgnoreCase));
                entry.DialParams = dialParams ?? new RasDialParams();
                entries.Add(entry);
            }
            return entry;
        }

        public static bool DeleteEntry(RasEntry entry)
        {
            lock (entries) return entries.Remove(entry);
        }
    }
}
