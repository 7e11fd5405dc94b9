' Stand-in for the notetaker shell's AppManager: an app registers its menu items here, and the shell
' (stubs/ProntoShell) lists them and raises On_MenuItemClick of the AppManager that owns the picked item.
Namespace Pronto

    Partial Public Class AppManager

        Public Enum MenuSection
            Main
            Start
            Program
            OtherApps
            ApplicationsSection
            ApplicationsAndProMotion
            ApplicationDefined
            TOOLS
        End Enum

        ''' <summary>Every AppManager that registered a menu item, in the order of registration.</summary>
        Public Shared ReadOnly Registered As New List(Of AppManager)

        ''' <summary>Every AppManager made, so that the shell can hand device keys and files to every app.</summary>
        Public Shared ReadOnly Instances As New List(Of AppManager)

        Public ReadOnly Owner As Form
        Public ReadOnly MenuItems As New List(Of MenuItem)

        Public Event On_MenuItemClick(ByVal mi As MenuItem)
        Public Event On_RequestSuspend(ByRef deny As Boolean)
        Public Event On_Suspending()
        Public Event On_WakeUp()
        Public Event On_ClockChanged()
        Public Event On_TimezoneChanged()
        Public Event On_GlobalKeys(ByVal key As Keyboard.clsDeviceKeys, ByRef consumed As Boolean)
        Public Event On_FileOffered(ByVal SelectedFile As String, ByVal MarkedFiles As ArrayList, ByRef consumed As Boolean)

        Public Sub New(ByVal owner As Form)
            Me.Owner = owner
            Instances.Add(Me)
        End Sub

        Public Function AddMenuItem(ByVal text As String, ByVal section As MenuSection, ByVal priority As Integer) As MenuItem
            Dim mi As New MenuItem
            mi.Text = text
            Return AddMenuItem(mi, section, priority)
        End Function

        Public Function AddMenuItem(ByVal mi As MenuItem, ByVal section As MenuSection, ByVal priority As Integer) As MenuItem
            MenuItems.Add(mi)
            If Not Registered.Contains(Me) Then Registered.Add(Me)
            Return mi
        End Function

        ''' <summary>The shell picks a registered item (or one of its sub-items).</summary>
        Public Sub MenuItemClick(ByVal mi As MenuItem)
            RaiseEvent On_MenuItemClick(mi)
        End Sub

        ''' <summary>The shell offers a file to the apps.</summary>
        Public Sub FileOffered(ByVal file As String, ByRef consumed As Boolean)
            RaiseEvent On_FileOffered(file, New ArrayList, consumed)
        End Sub

        ''' <summary>The shell hands a device key to the apps.</summary>
        Public Sub GlobalKey(ByVal key As Keyboard.clsDeviceKeys, ByRef consumed As Boolean)
            RaiseEvent On_GlobalKeys(key, consumed)
        End Sub

        Public Sub AutoPowerOff_ResetCounter()
        End Sub

        ''' <summary>Finds a registered item or sub-item by its text (the text before any key hint matches too).</summary>
        Public Shared Function FindMenuItem(ByVal text As String, ByRef owner As AppManager) As MenuItem
            For Each m As AppManager In Registered
                For Each mi As MenuItem In m.MenuItems
                    Dim found As MenuItem = FindIn(mi, text)
                    If found IsNot Nothing Then
                        owner = m
                        Return found
                    End If
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function FindIn(ByVal mi As MenuItem, ByVal text As String) As MenuItem
            If String.Compare(mi.Text, text, True) = 0 OrElse mi.Text.StartsWith(text & " ", StringComparison.OrdinalIgnoreCase) Then Return mi
            For Each child As MenuItem In mi.MenuItems
                Dim found As MenuItem = FindIn(child, text)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

    End Class

End Namespace
