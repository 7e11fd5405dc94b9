// Stand-in for the device library Intelliprog.Net (RAS dialler of Windows CE): the phone book of RAS
// entries is kept where Windows CE keeps it, in the registry under HKEY_CURRENT_USER\Comm\RasBook (one key
// per entry; Mono keeps its registry in ~/.mono/registry), the device's dial-up modem is listed, and
// dialling an entry goes through the connection states to Connected (no line is really dialled); Hangup
// disconnects.
using System;
using System.Collections.Generic;
using Microsoft.Win32;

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
            // A synchronous dial returns at once here, with the start time moved back by the whole
            // run of states (8 × 200 ms) so that Status reads Connected straight away and never
            // reports an error; a real synchronous RAS dial blocks until the link is up or has
            // failed.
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
        const string Book = @"Comm\RasBook";
        static readonly List<RasEntry> entries = Load();

        static List<RasEntry> Load()
        {
            List<RasEntry> list = new List<RasEntry>();
            using (RegistryKey book = Registry.CurrentUser.CreateSubKey(Book))
                foreach (string key in book.GetSubKeyNames())
                    using (RegistryKey k = book.OpenSubKey(key))
                    {
                        RasEntry e = new RasEntry();
                        e.Name = (string)k.GetValue("Name", key);
                        e.PhoneNumber = (string)k.GetValue("PhoneNumber", "");
                        e.AreaCode = (string)k.GetValue("AreaCode", "");
                        e.CountryCode = (int)k.GetValue("CountryCode", 0);
                        e.Options = (int)k.GetValue("Options", 0);
                        e.DeviceName = (string)k.GetValue("DeviceName", "");
                        e.DeviceType = (string)k.GetValue("DeviceType", "");
                        e.DialParams.EntryName = e.Name;
                        e.DialParams.UserName = (string)k.GetValue("UserName", "");
                        e.DialParams.Password = (string)k.GetValue("Password", "");
                        e.DialParams.Domain = (string)k.GetValue("Domain", "");
                        list.Add(e);
                    }
            return list;
        }

        static void Save(RasEntry e)
        {
            using (RegistryKey k = Registry.CurrentUser.CreateSubKey(Book + "\\" + e.Name))
            {
                k.SetValue("Name", e.Name);
                k.SetValue("PhoneNumber", e.PhoneNumber ?? "");
                k.SetValue("AreaCode", e.AreaCode ?? "");
                k.SetValue("CountryCode", e.CountryCode);
                k.SetValue("Options", e.Options);
                k.SetValue("DeviceName", e.DeviceName ?? "");
                k.SetValue("DeviceType", e.DeviceType ?? "");
                k.SetValue("UserName", e.DialParams.UserName ?? "");
                k.SetValue("Password", e.DialParams.Password ?? "");
                k.SetValue("Domain", e.DialParams.Domain ?? "");
            }
        }

        static void Remove(RasEntry e)
        {
            using (RegistryKey book = Registry.CurrentUser.CreateSubKey(Book))
                book.DeleteSubKeyTree(e.Name, false);
        }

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
                foreach (RasEntry old in entries.FindAll(e => string.Equals(e.Name, entry.Name, StringComparison.OrdinalIgnoreCase)))
                {
                    entries.Remove(old);
                    Remove(old);
                }
                entry.DialParams = dialParams ?? new RasDialParams();
                entries.Add(entry);
                Save(entry);
            }
            return entry;
        }

        public static bool DeleteEntry(RasEntry entry)
        {
            lock (entries)
            {
                if (!entries.Remove(entry)) return false;
                Remove(entry);
                return true;
            }
        }
    }
}
