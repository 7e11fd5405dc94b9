' Stand-in for the notetaker shell's FormReader: it reads the focused control of a form aloud
' (printed as "speech: ..." and "braille: ..."), localises forms from the shell's language files and
' keeps an app's user data, by section, in Pathes.User\<file>.
Imports System.Reflection
Imports System.Xml

Namespace Pronto

    Partial Public Class FormReader

        Public Class clsControl
            Public C As Control
            Public Sub New(ByVal c As Control)
                Me.C = c
            End Sub
        End Class

        Public Class clsLocalisationData
            Public speech As String = ""
            Public braille As String = ""
            Public help As String = ""
            Public shortcut As String = ""
            Public AutoSpeech As String = ""
        End Class

        Public Event ON_SpeechOut(ByVal C As clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As ParserControl)
        Public Event ON_BrailleOut(ByVal C As clsControl, ByRef content As String, ByRef label As String)
        Public Event ON_DeviceKey(ByVal c As clsControl, ByVal KeyPara As Keyboard.clsDeviceKeys, ByRef Consumed As Boolean)
        Public Event ON_Key(ByVal C As clsControl, ByVal e As Keyboard.clsPS2Keys)
        Public Event ON_MenuOpened()
        Public Event ON_MenuClosed(ByVal manually As Boolean)

        Private ReadOnly m_Form As Form
        Private ReadOnly m_LocData As New Dictionary(Of Object, clsLocalisationData)
        Public Active As Boolean = True

        ''' <summary>Every FormReader made, so the shell can hand device keys to the forms that are shown.</summary>
        Public Shared ReadOnly Instances As New List(Of FormReader)

        Public Sub New(ByVal form As Form, Optional ByVal autoRead As Boolean = True)
            m_Form = form
            Hook(form)
            Instances.Add(Me)
        End Sub

        Private Sub Hook(ByVal ctl As Control)
            If ctl IsNot m_Form Then
                AddHandler ctl.GotFocus, AddressOf Control_GotFocus
                AddHandler ctl.KeyDown, AddressOf Control_KeyDown
                If TypeOf ctl Is ListBox Then AddHandler DirectCast(ctl, ListBox).SelectedIndexChanged, AddressOf List_SelectedIndexChanged
            End If
            AddHandler ctl.ControlAdded, AddressOf Control_ControlAdded
            For Each child As Control In ctl.Controls
                Hook(child)
            Next
        End Sub

        Private Sub Control_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
            Hook(e.Control)
        End Sub

        Private Sub Control_GotFocus(ByVal sender As Object, ByVal e As EventArgs)
            Announce(DirectCast(sender, Control))
        End Sub

        ''' <summary>A focused list is read again when its selection moves (by the keys or by the app).</summary>
        Private Sub List_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim lb As ListBox = DirectCast(sender, ListBox)
            If lb.Focused AndAlso lb.SelectedIndex >= 0 Then Announce(lb)
        End Sub

        Private Sub Control_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            RaiseEvent ON_Key(New clsControl(DirectCast(sender, Control)), New Keyboard.clsPS2Keys(e.KeyData))
        End Sub

        ''' <summary>Reads a control as the shell does: its label and content, to braille and to speech.</summary>
        Private Sub Announce(ByVal ctl As Control)
            If Not Active OrElse ctl Is Nothing Then Return
            Dim c As New clsControl(ctl)
            Dim label As String = LabelOf(ctl)
            Dim content As String = ContentOf(ctl)
            Dim brContent As String = content, brLabel As String = label
            RaiseEvent ON_BrailleOut(c, brContent, brLabel)
            Output.Braille(Join(brLabel, brContent))
            Dim parser As New ParserControl
            RaiseEvent ON_SpeechOut(c, content, label, parser)
            Output.Speech(Join(label, content))
        End Sub

        Private Shared Function Join(ByVal a As String, ByVal b As String) As String
            If String.IsNullOrEmpty(a) Then Return b
            If String.IsNullOrEmpty(b) Then Return a
            Return a & " " & b
        End Function

        Private Function LabelOf(ByVal ctl As Control) As String
            If m_LocData.ContainsKey(ctl) AndAlso m_LocData(ctl).speech <> "" Then Return m_LocData(ctl).speech
            If TypeOf ctl Is ButtonBase Then Return ""
            ' the label in front of a control is the Label with the next lower tab index in the same container
            Dim best As Label = Nothing
            If ctl.Parent IsNot Nothing Then
                For Each sibling As Control In ctl.Parent.Controls
                    If TypeOf sibling Is Label AndAlso sibling.TabIndex < ctl.TabIndex AndAlso (best Is Nothing OrElse sibling.TabIndex > best.TabIndex) Then
                        best = DirectCast(sibling, Label)
                    End If
                Next
            End If
            ' a label's mnemonic "&" is not read ("&&" is one "&")
            If best IsNot Nothing Then Return If(best.UseMnemonic, System.Text.RegularExpressions.Regex.Replace(best.Text, "&(.?)", "$1"), best.Text)
            Return ""
        End Function

        Private Shared Function ContentOf(ByVal ctl As Control) As String
            If TypeOf ctl Is ListBox Then
                Dim lb As ListBox = DirectCast(ctl, ListBox)
                If lb.SelectedIndex >= 0 Then Return lb.GetItemText(lb.SelectedItem)
                Return ""
            ElseIf TypeOf ctl Is ComboBox Then
                Return DirectCast(ctl, ComboBox).Text
            ElseIf TypeOf ctl Is CheckBox Then
                Dim cb As CheckBox = DirectCast(ctl, CheckBox)
                Return cb.Text & If(cb.Checked, " checked", " not checked")
            End If
            Return ctl.Text
        End Function

        ''' <summary>Reads the focused control again.</summary>
        Public Sub GotInfo()
            Announce(m_Form.ActiveControl)
        End Sub

        Public Sub SpeechOut(ByVal text As String, Optional ByVal interrupt As Boolean = True, Optional ByVal notification As Object = Nothing, Optional ByVal queued As Boolean = False)
            Output.Speech(text)
        End Sub

        Public Sub SetDefaultButton(ByVal bt As IButtonControl)
            m_Form.AcceptButton = bt
        End Sub

        Public Sub SetCancelButton(ByVal bt As IButtonControl)
            m_Form.CancelButton = bt
        End Sub

        Public ReadOnly Property LocalisationData(ByVal ctl As Object) As clsLocalisationData
            Get
                If Not m_LocData.ContainsKey(ctl) Then m_LocData(ctl) = New clsLocalisationData
                Return m_LocData(ctl)
            End Get
        End Property

        Public ReadOnly Property Form() As Form
            Get
                Return m_Form
            End Get
        End Property

        ''' <summary>The shell hands a device key (e.g. "B13D2") to the form.</summary>
        Public Function DeviceKey(ByVal key As Keyboard.clsDeviceKeys) As Boolean
            Dim consumed As Boolean = False
            RaiseEvent ON_DeviceKey(New clsControl(m_Form.ActiveControl), key, consumed)
            Return consumed
        End Function

#Region "localisation files"

        Private Shared Function LoadLocalisation(ByVal file As String) As XmlDocument
            Dim path As String = Strings.Pathes.Localize(-1) & "\" & file
            If Not IO.File.Exists(path) Then Return Nothing
            Dim doc As New XmlDocument
            doc.Load(path)
            Return doc
        End Function

        ''' <summary>Sets the texts of the form's controls and menu items from entries &lt;Control Name="..."&gt;text&lt;/Control&gt;.</summary>
        Public Sub LocalizeControls(ByVal file As String, Optional ByVal extra As Object = Nothing)
            Dim doc As XmlDocument = LoadLocalisation(file)
            If doc Is Nothing Then Return
            For Each node As XmlElement In doc.SelectNodes("//Control[@Name='" & m_Form.Name & "' or not(@Form)]")
                Dim name As String = node.GetAttribute("Name")
                If name = m_Form.Name Then
                    m_Form.Text = node.InnerText
                    Continue For
                End If
                Dim f As FieldInfo = m_Form.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                If f Is Nothing Then Continue For
                Dim target As Object = f.GetValue(m_Form)
                If TypeOf target Is Control Then
                    DirectCast(target, Control).Text = node.InnerText
                ElseIf TypeOf target Is MenuItem Then
                    DirectCast(target, MenuItem).Text = node.InnerText
                End If
            Next
        End Sub

        ''' <summary>Sets the public string fields of a strings object from entries &lt;String Name="..."&gt;text&lt;/String&gt;.</summary>
        Public Shared Sub LocalizeStrings(ByVal strings As Object, ByVal file As String, Optional ByVal section As String = "")
            Dim doc As XmlDocument = LoadLocalisation(file)
            If doc Is Nothing OrElse strings Is Nothing Then Return
            For Each node As XmlElement In doc.SelectNodes("//String")
                Dim f As FieldInfo = strings.GetType().GetField(node.GetAttribute("Name"), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
                If f IsNot Nothing AndAlso f.FieldType Is GetType(String) Then f.SetValue(strings, node.InnerText)
            Next
        End Sub

#End Region

#Region "user data"

        Private Shared ReadOnly UserDataLock As New Object

        Private Shared Function UserFile(ByVal file As String) As String
            Return Strings.Pathes.User() & "\" & file
        End Function

        Private Shared Function LoadUserData(ByVal file As String) As XmlDocument
            Dim doc As New XmlDocument
            If IO.File.Exists(UserFile(file)) Then
                doc.Load(UserFile(file))
            Else
                doc.AppendChild(doc.CreateElement("UserData"))
            End If
            Return doc
        End Function

        Private Shared Function FindSection(ByVal doc As XmlDocument, ByVal section As String, ByVal create As Boolean) As XmlElement
            For Each s As XmlElement In doc.DocumentElement.SelectNodes("Section")
                If s.GetAttribute("Name") = section Then Return s
            Next
            If Not create Then Return Nothing
            Dim n As XmlElement = doc.CreateElement("Section")
            n.SetAttribute("Name", section)
            doc.DocumentElement.AppendChild(n)
            Return n
        End Function

        Private Shared Function FindKey(ByVal section As XmlElement, ByVal key As String, ByVal create As Boolean) As XmlElement
            For Each k As XmlElement In section.SelectNodes("Key")
                If k.GetAttribute("Name") = key Then Return k
            Next
            If Not create Then Return Nothing
            Dim n As XmlElement = section.OwnerDocument.CreateElement("Key")
            n.SetAttribute("Name", key)
            section.AppendChild(n)
            Return n
        End Function

        Private Shared Sub SaveUserData(ByVal doc As XmlDocument, ByVal file As String)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(UserFile(file)))
            doc.Save(UserFile(file))
        End Sub

        ''' <summary>Fills the public fields of obj from the section of the user file; missing keys keep their values.</summary>
        Public Shared Sub ReadUserData(ByVal obj As Object, ByVal file As String, ByVal section As String)
            SyncLock UserDataLock
                Dim sec As XmlElement = FindSection(LoadUserData(file), section, False)
                If sec Is Nothing Then Return
                For Each f As FieldInfo In obj.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public)
                    Dim k As XmlElement = FindKey(sec, f.Name, False)
                    If k Is Nothing Then Continue For
                    Try
                        If f.FieldType.IsEnum Then
                            f.SetValue(obj, [Enum].Parse(f.FieldType, k.InnerText))
                        ElseIf f.FieldType Is GetType(Date) Then
                            f.SetValue(obj, Date.Parse(k.InnerText, Globalization.CultureInfo.InvariantCulture))
                        Else
                            f.SetValue(obj, Convert.ChangeType(k.InnerText, f.FieldType, Globalization.CultureInfo.InvariantCulture))
                        End If
                    Catch ex As Exception
                        ' a value of another type keeps the field's default
                    End Try
                Next
            End SyncLock
        End Sub

        ''' <summary>Writes the public fields of obj into the section of the user file.</summary>
        Public Shared Sub WriteUserData(ByVal obj As Object, ByVal file As String, ByVal section As String)
            SyncLock UserDataLock
                Dim doc As XmlDocument = LoadUserData(file)
                Dim sec As XmlElement = FindSection(doc, section, True)
                For Each f As FieldInfo In obj.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public)
                    Dim v As Object = f.GetValue(obj)
                    If v Is Nothing OrElse Not (f.FieldType.IsPrimitive OrElse f.FieldType.IsEnum OrElse v.GetType() Is GetType(String) OrElse v.GetType() Is GetType(Decimal) OrElse v.GetType() Is GetType(Date)) Then Continue For
                    FindKey(sec, f.Name, True).InnerText = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                Next
                SaveUserData(doc, file)
            End SyncLock
        End Sub

        ''' <summary>Reads one key of a section; the default when it is missing.</summary>
        Public Shared Function ReadUserData(ByVal file As String, ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
            SyncLock UserDataLock
                Dim sec As XmlElement = FindSection(LoadUserData(file), section, False)
                If sec Is Nothing Then Return defaultValue
                Dim k As XmlElement = FindKey(sec, key, False)
                If k Is Nothing Then Return defaultValue
                Return k.InnerText
            End SyncLock
        End Function

        Public Shared Sub WriteUserData(ByVal file As String, ByVal section As String, ByVal key As String, ByVal value As String)
            SyncLock UserDataLock
                Dim doc As XmlDocument = LoadUserData(file)
                FindKey(FindSection(doc, section, True), key, True).InnerText = value
                SaveUserData(doc, file)
            End SyncLock
        End Sub

        Public Shared Sub RemoveUserDataSection(ByVal file As String, ByVal section As String)
            SyncLock UserDataLock
                Dim doc As XmlDocument = LoadUserData(file)
                Dim sec As XmlElement = FindSection(doc, section, False)
                If sec Is Nothing Then Return
                doc.DocumentElement.RemoveChild(sec)
                SaveUserData(doc, file)
            End SyncLock
        End Sub

#End Region

    End Class

End Namespace
