' Stand-in for the notetaker's shell program, the start of the suite: it prepares the device folders,
' calls every part's Loader.load(), lists the registered menu items in a window and raises
' On_MenuItemClick of the AppManager that owns the picked item (or the item named by --open <text>). It
' hands the device keys typed below the list to the apps, offers a file to them (--offer <file>) and hands
' another instance's mailto line to the e-mail client (--mailto <line>).
Imports System.IO
Imports System.Reflection

Public Class Shell
    Inherits Form

    Private ReadOnly Tree As New TreeView

    ''' <summary>Where the built assemblies and the parts' shipped data files (data\...) are.</summary>
    Public Shared ReadOnly Property BinFolder() As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    <STAThread()> _
    Public Shared Sub Main(ByVal args() As String)
        PrepareDevice()
        ' The device has no working folder: a relative path is read from its root.
        Directory.SetCurrentDirectory("/")
        LoadParts()
        Dim shell As New Shell
        For i As Integer = 0 To args.Length - 2
            Dim arg As String = args(i + 1)
            Dim job As MethodInvoker = Nothing
            Select Case args(i)
                Case "--open" : job = Sub() Open(arg)
                Case "--offer" : job = Sub() Offer(arg)
                Case "--mailto" : job = Sub() Pronto.Applications.EmailClient.Mailto(arg)
            End Select
            ' Run after the shell's own activation, so an app's form is the one left in front with the keyboard.
            If job IsNot Nothing Then AddHandler shell.Shown, Sub() shell.BeginInvoke(job)
        Next
        Application.Run(shell)
    End Sub

    ''' <summary>Creates the device folders and copies the parts' data files into them: data\Localize to the
    ''' localisation folder, data\User (where missing) to the user folder, data\StorageCard (where missing) to
    ''' the storage card; the program folder gets the built assemblies. The registry gets the device's keys.</summary>
    Public Shared Sub PrepareDevice()
        Dim program As String = Pronto.Strings.Pathes.ProgramFolder()
        For Each folder As String In New String() {program, Pronto.Strings.Pathes.Localize(-1), Pronto.Strings.Pathes.User(), _
                                                   Pronto.Strings.Pathes.StorageCard(), Pronto.Strings.Pathes.Beep()}
            Directory.CreateDirectory(folder)
        Next
        Dim data As String = Path.Combine(BinFolder, "data")
        CopyTree(Path.Combine(data, "Localize"), Pronto.Strings.Pathes.Localize(-1), True)
        CopyTree(Path.Combine(data, "User"), Pronto.Strings.Pathes.User(), False)
        CopyTree(Path.Combine(data, "StorageCard"), Pronto.Strings.Pathes.StorageCard(), False)
        PrepareRegistry()
        For Each f As String In Directory.GetFiles(BinFolder)
            Dim target As String = program & "\" & Path.GetFileName(f)
            If Path.GetFullPath(f) <> Path.GetFullPath(target) Then CopyFile(f, target, True)
        Next
    End Sub

    ''' <summary>The device registry's keys that every unit has, which the parts open without creating them.</summary>
    Private Shared Sub PrepareRegistry()
        For Each key As String In New String() {"Comm\BTPAN1\Parms\TCPIP", "Comm\BTPAN1\Associations", "Comm\BGW1\Parms", _
                                                 "System\CurrentControlSet\Control\Layouts", "Drivers\USB\FunctionDrivers", _
                                                 "Drivers\Unimodem\Init", "Software\Microsoft\Bluetooth\l2cap"}
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key).Close()
        Next
        For Each key As String In New String() {"ControlPanel\Comm", "ControlPanel\Volume"}
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key).Close()
        Next
        Using ident As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Ident")
            If ident.GetValue("Name") Is Nothing Then ident.SetValue("Name", "Pronto")
        End Using
    End Sub

    ''' <summary>Copies a changed file beside its target and then puts it in its place, so that a program
    ''' running the old one (a loaded library) keeps it.</summary>
    Private Shared Sub CopyFile(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean)
        If File.Exists(target) AndAlso (Not overwrite OrElse (New FileInfo(target).Length = New FileInfo(source).Length AndAlso _
                File.GetLastWriteTimeUtc(target) >= File.GetLastWriteTimeUtc(source))) Then Return
        Dim temp As String = target & "." & Process.GetCurrentProcess().Id
        File.Copy(source, temp, True)
        File.Delete(target)
        File.Move(temp, target)
    End Sub

    Private Shared Sub CopyTree(ByVal source As String, ByVal target As String, ByVal overwrite As Boolean)
        If Not Directory.Exists(source) Then Return
        For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim dest As String = Path.Combine(target, f.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            CopyFile(f, dest, overwrite)
        Next
    End Sub

    ''' <summary>Calls Loader.load() of every part in the program folder that has one.</summary>
    Public Shared Sub LoadParts()
        For Each f As String In Directory.GetFiles(BinFolder, "*.dll")
            Dim asm As Assembly
            Try
                asm = Assembly.LoadFrom(f)
                If Not Array.Exists(asm.GetReferencedAssemblies(), Function(n) n.Name = "Pronto") Then Continue For
            Catch ex As Exception
                Continue For
            End Try
            For Each t As Type In asm.GetExportedTypes()
                If t.Name <> "Loader" Then Continue For
                Dim load As MethodInfo = t.GetMethod("load", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                If load Is Nothing Then Continue For
                Try
                    load.Invoke(Nothing, Nothing)
                Catch ex As TargetInvocationException
                    Console.WriteLine("shell: " & t.FullName & ".load failed: " & ex.InnerException.ToString())
                End Try
            Next
        Next
    End Sub

    ''' <summary>Raises On_MenuItemClick for the registered item (or sub-item) with this text.</summary>
    Public Shared Function Open(ByVal text As String) As Boolean
        Dim owner As Pronto.AppManager = Nothing
        Dim mi As MenuItem = Pronto.AppManager.FindMenuItem(text, owner)
        If mi Is Nothing Then
            Console.WriteLine("shell: no menu item " & text)
            Return False
        End If
        owner.MenuItemClick(mi)
        Return True
    End Function

    Public Sub New()
        Me.Text = "Pronto"
        Me.ClientSize = New Drawing.Size(400, 400)
        Tree.Dock = DockStyle.Fill
        Controls.Add(Tree)
        ' The notetaker's device keys (e.g. "B13D2"), typed here and handed to the apps' shown forms.
        Dim keyBox As New TextBox
        keyBox.Dock = DockStyle.Bottom
        Controls.Add(keyBox)
        AddHandler keyBox.KeyDown, Sub(s, e)
                                       If e.KeyCode <> Keys.Enter Then Return
                                       DeviceKeys(keyBox.Text)
                                       keyBox.Clear()
                                   End Sub
        For Each m As Pronto.AppManager In Pronto.AppManager.Registered
            For Each mi As MenuItem In m.MenuItems
                Tree.Nodes.Add(NodeOf(m, mi))
            Next
        Next
        AddHandler Tree.NodeMouseDoubleClick, Sub(s, e) Pick(e.Node)
        AddHandler Tree.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter AndAlso Tree.SelectedNode IsNot Nothing Then Pick(Tree.SelectedNode)
    End Sub

    ''' <summary>Hands device keys to the apps' global key handlers and, unless one consumes them, to the
    ''' FormReaders of the forms that are shown.</summary>
    Public Shared Sub DeviceKeys(ByVal keys As String)
        Dim consumed As Boolean
        For Each m As Pronto.AppManager In Pronto.AppManager.Instances.ToArray()
            If Not m.Owner.IsDisposed Then m.GlobalKey(New Pronto.Keyboard.clsDeviceKeys(keys), consumed)
            If consumed Then Return
        Next
        For Each fr As Pronto.FormReader In Pronto.FormReader.Instances.ToArray()
            If fr.Form.Visible Then fr.DeviceKey(New Pronto.Keyboard.clsDeviceKeys(keys))
        Next
    End Sub

    ''' <summary>Offers a file (by its full name) to the apps until one takes it.</summary>
    Public Shared Function Offer(ByVal file As String) As Boolean
        Dim consumed As Boolean
        For Each m As Pronto.AppManager In Pronto.AppManager.Instances.ToArray()
            If Not m.Owner.IsDisposed Then m.FileOffered(New FileInfo(file).FullName, consumed)
            If consumed Then Return True
        Next
        Console.WriteLine("shell: no app takes " & file)
        Return False
    End Function

    Private Shared Function NodeOf(ByVal owner As Pronto.AppManager, ByVal mi As MenuItem) As TreeNode
        Console.WriteLine("shell: menu item " & mi.Text)
        Dim node As New TreeNode(mi.Text)
        node.Tag = New KeyValuePair(Of Pronto.AppManager, MenuItem)(owner, mi)
        For Each child As MenuItem In mi.MenuItems
            node.Nodes.Add(NodeOf(owner, child))
        Next
        Return node
    End Function

    Private Shared Sub Pick(ByVal node As TreeNode)
        Dim item As KeyValuePair(Of Pronto.AppManager, MenuItem) = DirectCast(node.Tag, KeyValuePair(Of Pronto.AppManager, MenuItem))
        item.Key.MenuItemClick(item.Value)
    End Sub

End Class
