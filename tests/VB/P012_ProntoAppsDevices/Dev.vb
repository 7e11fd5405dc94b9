Imports System.Linq
Imports System.Reflection

''' <summary>
''' Works the interface settings app (012) as the user does: finds its shown forms and their controls
''' by name, clicks buttons and reads texts, all on the interface thread.
''' </summary>
Public NotInheritable Class Dev

    ''' <summary>Waits until a form of type T is shown and returns it.</summary>
    Public Shared Function Shown(Of T As Form)() As T
        Dim f As T = Nothing
        Assert.True(Ui.WaitFor(Function()
                                   f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   Return f IsNot Nothing
                               End Function), GetType(T).Name & " shown")
        Return f
    End Function

    ''' <summary>
    ''' Picks a shell menu item whose form may open a message box on the way (answered with OK).
    ''' </summary>
    Public Shared Sub OpenAnswering(ByVal item As String)
        Dim done As Boolean = False
        Ui.Post(Sub()
                    ProntoShell.Shell.Open(item)
                    done = True
                End Sub)
        Do Until Ui.Run(Function() done)
            If Ui.Run(Function() Application.OpenForms.OfType(Of Pronto.StandardDialogs.MsgBox.MessageForm)().Any()) Then Ui.Answer("OK")
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The window system here (Xvfb without a window manager) activates no form; this raises the
    ''' form's Activated event as the device does when the user brings it to the front.
    ''' </summary>
    Public Shared Sub Activate(ByVal f As Form)
        Ui.Run(Sub() GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {EventArgs.Empty}))
    End Sub

    Public Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    Public Shared Sub Click(ByVal f As Form, ByVal button As String)
        Ui.Run(Sub() Ctl(Of Button)(f, button).PerformClick())
    End Sub

    ''' <summary>Clicks a button that opens a modal message box.</summary>
    Public Shared Sub ClickToBox(ByVal f As Form, ByVal button As String)
        Ui.Post(Sub() Ctl(Of Button)(f, button).PerformClick())
    End Sub

    ''' <summary>Ticks or unticks a check box as a click does (under Mono only a click or CheckState raises
    ''' CheckStateChanged).</summary>
    Public Shared Sub Tick(ByVal f As Form, ByVal box As String, ByVal value As Boolean)
        Ui.Run(Sub() Ctl(Of CheckBox)(f, box).CheckState = If(value, CheckState.Checked, CheckState.Unchecked))
    End Sub

    ''' <summary>Picks an item of the form's menu by its text.</summary>
    Public Shared Sub Menu(ByVal f As Form, ByVal text As String)
        Ui.Run(Sub() f.Menu.MenuItems.Cast(Of MenuItem)().SelectMany(Function(m) m.MenuItems.Cast(Of MenuItem)()).First(Function(m) m.Text = text).PerformClick())
    End Sub

    Public Shared Sub SetText(ByVal f As Form, ByVal box As String, ByVal text As String)
        Ui.Run(Sub() Ctl(Of Control)(f, box).Text = text)
    End Sub

    Public Shared Function Text(ByVal f As Form, ByVal ctlName As String) As String
        Return Ui.Run(Function() Ctl(Of Control)(f, ctlName).Text)
    End Function

    ''' <summary>The texts of a list box's items.</summary>
    Public Shared Function Items(ByVal f As Form, ByVal list As String) As String()
        Return Ui.Run(Function()
                          Dim lb As ListBox = Ctl(Of ListBox)(f, list)
                          Return lb.Items.Cast(Of Object)().Select(Function(i) lb.GetItemText(i)).ToArray()
                      End Function)
    End Function

    Public Shared Sub SelectItem(ByVal f As Form, ByVal list As String, ByVal text As String)
        Ui.Run(Sub()
                   Dim lb As ListBox = Ctl(Of ListBox)(f, list)
                   lb.SelectedIndex = Array.IndexOf(lb.Items.Cast(Of Object)().Select(Function(i) lb.GetItemText(i)).ToArray(), text)
               End Sub)
    End Sub

    Public Shared Function WaitText(ByVal f As Form, ByVal ctlName As String, ByVal expected As String, Optional ByVal timeoutMs As Integer = 30000) As String
        Ui.WaitFor(Function() Ctl(Of Control)(f, ctlName).Text = expected, timeoutMs)
        Return Text(f, ctlName)
    End Function

End Class
