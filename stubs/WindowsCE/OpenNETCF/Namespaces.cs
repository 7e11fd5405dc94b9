// Stand-in for the OpenNETCF Smart Device Framework: namespaces the code imports without using a type
// from them (OpenNETCF, OpenNETCF.Net, OpenNETCF.Net.Bluetooth, OpenNETCF.Win32, OpenNETCF.WindowsCE,
// OpenNETCF.WindowsCE.Forms). Each holds one internal marker, so that the Imports resolve.
namespace OpenNETCF { internal static class NamespaceMarker { } }
namespace OpenNETCF.Net { internal static class NamespaceMarker { } }
namespace OpenNETCF.Net.Bluetooth { internal static class NamespaceMarker { } }
namespace OpenNETCF.Win32 { internal static class NamespaceMarker { } }
namespace OpenNETCF.WindowsCE { internal static class NamespaceMarker { } }
namespace OpenNETCF.WindowsCE.Forms { internal static class NamespaceMarker { } }
