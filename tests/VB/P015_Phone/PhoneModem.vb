Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The modem stand-in (stubs/servers/modem) on a pseudo-terminal that COM1 is mapped to, and the phone
''' app that the Loader built, opened from the shell's item "Phone".
''' </summary>
Public Class PhoneModem
    Implements IDisposable

    Private ReadOnly Proc As Process

    Public Sub New()
        Dim script As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", "servers", "modem", "modem.py"))
        Dim info As New ProcessStartInfo("python3", """" & script & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Proc = Process.Start(info)
        Environment.SetEnvironmentVariable("PRONTO_COM1", Proc.StandardOutput.ReadLine().Substring(6))
        Ui.Open("Phone")
    End Sub

    ''' <summary>Tells the modem what happens on the phone's side: "ring &lt;number&gt;", "sms|store &lt;number&gt; &lt;text&gt;".</summary>
    Public Sub Tell(ByVal line As String)
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(line & vbLf)
        Proc.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
        Proc.StandardInput.BaseStream.Flush()
    End Sub

    ''' <summary>The modem's state: "call ...", "stored &lt;i&gt; &lt;status&gt; &lt;number&gt; &lt;text&gt;", "sent &lt;number&gt; &lt;parts&gt; &lt;text&gt;" (texts unquoted).</summary>
    Public Function State() As List(Of String)
        Tell("state")
        Dim lines As New List(Of String)
        Do
            Dim line As String = Proc.StandardOutput.ReadLine()
            If line = "end" Then Return lines
            Dim quote As Integer = line.IndexOf("""")
            If quote > 0 Then line = line.Substring(0, quote) & Regex.Unescape(line.Substring(quote + 1, line.Length - quote - 2))
            lines.Add(line)
        Loop
    End Function

    ''' <summary>A member (control, form, field) of an object, public or not.</summary>
    Public Shared Function Part(Of T)(ByVal owner As Object, ByVal name As String) As T
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
        Dim type As Type = owner.GetType()
        Do
            Dim p As PropertyInfo = type.GetProperty(name, flags)
            If p IsNot Nothing Then Return DirectCast(p.GetValue(owner, Nothing), T)
            Dim f As FieldInfo = type.GetField(name, flags)
            If f IsNot Nothing Then Return DirectCast(f.GetValue(owner), T)
            type = type.BaseType
        Loop
    End Function

    Public ReadOnly Property Phone() As Form
        Get
            Return SolvoRix.Loader.TheAppPhone
        End Get
    End Property

    Public Function Info() As String()
        Return Ui.Run(Function() Part(Of ListBox)(Phone, "InfoListBox").Items.Cast(Of String)().ToArray())
    End Function

    Public Function Status() As String
        Return Ui.Run(Function() Part(Of TextBox)(Phone, "StatusTextBox").Text)
    End Function

    ''' <summary>Waits until the info list has a line that starts so.</summary>
    Public Sub WaitForInfo(ByVal start As String)
        Assert.True(Ui.WaitFor(Function() Info().Any(Function(l) l.StartsWith(start))), "info " & start)
    End Sub

    Public Sub Click(ByVal owner As Object, ByVal name As String)
        Ui.Run(Sub() Part(Of Button)(owner, name).PerformClick())
    End Sub

    ''' <summary>Makes profile nr a serial profile in "mobile phone profiles..." and picks it in the phone's settings.</summary>
    Public Sub UseSerialProfile(ByVal nr As Integer, ByVal name As String)
        Ui.Open("mobile phone profiles...")
        Ui.Run(Sub()
                   Dim profiles As Form = Application.OpenForms("frmConnectionConfig")
                   Part(Of ListBox)(profiles, "ProfileNrListBox").SelectedIndex = nr - 1
                   Part(Of TextBox)(profiles, "ProfileNameTextBox").Text = name
                   Part(Of ListBox)(profiles, "PortListBox").SelectedIndex = 1
                   Part(Of Button)(profiles, "ButtonOK").PerformClick()
               End Sub)
        ChooseProfile(nr)
    End Sub

    Public Sub ChooseProfile(ByVal nr As Integer)
        Click(Phone, "SettingButton")
        Ui.Run(Sub()
                   Dim settings As Form = Part(Of Form)(Phone, "varfrmAppPhoneConfig")
                   Part(Of ListBox)(settings, "ProfilListBox").SelectedIndex = nr
                   Part(Of Button)(settings, "OKButton").PerformClick()
               End Sub)
    End Sub

    ''' <summary>The status line once the phone is connected and has answered the signal and battery polls.</summary>
    Public Const Ready As String = "signal strength 21 of 31  Battery 85 % connected "

    ''' <summary>Connects the phone through a serial profile unless it is connected.</summary>
    Public Sub Connected()
        If Not Status().EndsWith(" connected ") Then UseSerialProfile(1, "modem")
        Assert.True(Ui.WaitFor(Function() Status() = Ready), Status())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Status().EndsWith(" connected ") Then Click(Phone, "PortSwitchButton")
        Proc.Kill()
        Proc.WaitForExit()
    End Sub

End Class

<CollectionDefinition("Phone")>
Public Class PhoneCollection
    Implements ICollectionFixture(Of PhoneModem)
End Class
