// 017 ProntoLib example: the caller's side of its jobs on the device stand-ins (README, "017 ProntoLib").
using ProntoLib;

var display = new Braille();                       // built-in display of the Pronto 40
display.SetText("abc 12");
Console.WriteLine("display dots: " + BitConverter.ToString(I2C.ReadPICBuffer(1, 6)));

var host = new BrailleProtocolEvvelioInbound(display);   // a PC switches the protocol on
host.OnPacketAvailable += p => Console.WriteLine("to the PC: " + BitConverter.ToString(p));
host.AddInputStream(new byte[] { 0x1B, 0x15, 1 });

Radio.On();
Radio.SetFrequency(94.3);
Radio.Seek(true);
Console.WriteLine("radio: " + Radio.TunePosition + " MHz, tuned " + Radio.Tuned + ", stereo " + Radio.Stereo);

var cfg = new XMLCfgFile();
cfg.OpenConfigInfo("/tmp/example.xml");
cfg.WriteConfigInfo("general", "ident", "my Pronto");
cfg.SaveConfigInfo();
Console.WriteLine("settings: " + System.IO.File.ReadAllText("/tmp/example.xml").Replace("\n", " "));
Console.WriteLine("device: " + (int)Utilities.DeviceType + ", licence accepted: " +
    Utilities.VerifyLicense(new Utilities.LicenseInfo { ProductID = "X", LicenseFile = "/tmp/example.xml" }));
