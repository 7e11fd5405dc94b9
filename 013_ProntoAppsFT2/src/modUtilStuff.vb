''' <summary>
''' Shared names and codes for the FM radio: the localization and options XML file names, the radio
''' mode values, and custom window message ids. It is followed by a resource accessor that builds
''' the assembly's resource manager on first use.
''' </summary>
Module modUtilStuff

    Public Const FMRADIO_LOC_XML_FILE_NAME As String = "FMRadio.xml"
    Public Const FMRADIO_OPTIONS_XML_FILE_NAME As String = "FMROptions.xml"

    ''' <summary>
    ''' WM_APP (0x8000) starts the Windows range for application-defined messages, so the ids below
    ''' cannot clash with system messages.
    ''' </summary>
    Private Const WM_APP As Integer = &H8000

    Public Enum eFMRadioMode
        STOPPED = 0
        RUNNING = 1
        MUTE = 2
    End Enum


    Public Enum eMyMsgs
        ''' <summary>
        ''' The ids run from WM_APP+1 to WM_APP+7. For example, UM_SCAN_COMPLETED is 0x8003, which
        ''' is 32771.
        ''' </summary>
        UM_SCAN_STARTED = WM_APP + 1
        UM_PERCENT_COMPLETED = WM_APP + 2
        UM_SCAN_COMPLETED = WM_APP + 3
        UM_SCAN_ERROR = WM_APP + 4
        UM_PRESET_STATION_SAVE_TO_XML = WM_APP + 5
        UM_PRESET_STATION_SAVE_ERROR = WM_APP + 6
        UM_PRESET_STATION_STATION_DATA_FILLED = WM_APP + 7
    End Enum

End Module
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module Resources

        Private resourceMan As System.Resources.ResourceManager
        Private resourceCulture As System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As System.Resources.ResourceManager
            Get
                ' The first read creates a manager for the "ProntoAppsFT2.Resources" base name and
                ' caches it. Later reads return the cached instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As System.Resources.ResourceManager = New System.Resources.ResourceManager("ProntoAppsFT2.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

    End Module

End Namespace
