' Stand-in for the notetaker shell's system information (Pronto.Tools): free and total memory of this
' machine, in KB, and the size of the object store (this machine's root file system).
Namespace Pronto.Tools

    Public Class Memory

        Public Shared Function FreeRamInKb() As Long
            Return CLng(New Microsoft.VisualBasic.Devices.ComputerInfo().AvailablePhysicalMemory \ 1024UL)
        End Function

        Public Shared Sub PhysicalRam(ByRef total As Long, ByRef free As Long)
            Dim info As New Microsoft.VisualBasic.Devices.ComputerInfo()
            total = CLng(info.TotalPhysicalMemory \ 1024UL)
            free = CLng(info.AvailablePhysicalMemory \ 1024UL)
        End Sub

        Public Shared Sub VirtualRam(ByRef total As Long, ByRef free As Long)
            Dim info As New Microsoft.VisualBasic.Devices.ComputerInfo()
            total = CLng(info.TotalVirtualMemory \ 1024UL)
            free = CLng(info.AvailableVirtualMemory \ 1024UL)
        End Sub

    End Class

    Public Class ObjectStore

        Public Shared Sub StoreInformation(ByRef total As Long, ByRef free As Long)
            Dim drive As New IO.DriveInfo(IO.Path.GetPathRoot(Environment.CurrentDirectory))
            total = drive.TotalSize \ 1024
            free = drive.AvailableFreeSpace \ 1024
        End Sub

    End Class

End Namespace
