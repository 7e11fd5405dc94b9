' Modules that callers import (015 frmLineCalculator and frmEditRASExt, 012
' frmBluetoothDeviceProperty) without using a member of them.
Public Module International
End Module

Public Module ProntoTools
End Module

Public Module StringTools
End Module

Public Module DateTimeTools
End Module

Public Module FileTools
End Module

Public Module Win32
End Module

Namespace Shell
    Public Module DeviceInfo
    End Module
End Namespace
