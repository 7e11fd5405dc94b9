Imports System.Reflection

<Assembly: BluetoothShutdown>

''' <summary>
''' Ends the device's Bluetooth as its shutdown does (BluetoothEx.Dispose) when the runner unloads the test
''' domain. The phone app, which every run that opens the shell builds, brings Bluetooth up; Mono cannot
''' unload a domain while Bluetooth's NDIS notification thread waits in its native call.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public Class BluetoothShutdownAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Private Shared Registered As Boolean

    Public Overrides Sub Before(ByVal methodUnderTest As MethodInfo)
        If Registered Then Return
        Registered = True
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(s, e)
                                                              If SolvoRix.Loader.TheAppPhone IsNot Nothing Then ProntoLib.BluetoothEx.Dispose()
                                                          End Sub
    End Sub

End Class
