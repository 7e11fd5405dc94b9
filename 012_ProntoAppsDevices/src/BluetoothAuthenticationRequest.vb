Imports ProntoLib
Imports ProntoLib.BluetoothEx

Public Class BluetoothAuthenticationRequest
#Region "Variables"
    ' Localization
    Public Const C_BLUETOOTHMANAGER_LANGFILE As String = "BLUETOOTHMANAGER_LANG.XML" ' localization file
    ''' <summary>
    ''' Stays Nothing until the first request. Accept or Refuse before then throws inside the Try,
    ''' so TimerHide is never started.
    ''' </summary>
    Private BTDevice As BluetoothDevice ' device that is requesting pairing to us
    Private Class BluetoothAuthenticationRequest_Strings ' Class of strings for localization
        Public strUnknownDevice As String = " unknown device"
    End Class
    Private str As BluetoothAuthenticationRequest_Strings ' Instance of my strings class
    Private AcceptPairing As Boolean
#End Region

    ''' <summary>
    ''' WithEvents is required for the Handles clause on ON_SpeechOut.
    ''' </summary>
    Private WithEvents FormReader As Pronto.FormReader

    Public Sub New()
        MyBase.New()

        'Inizializzazione della parte Visuale
        InitializeComponent()

        'Inizializzazione delle parti di codice.
        MyNew()

    End Sub

    Private Sub MyNew()

        ' Any failure here is swallowed. The handler is attached first, so pairing requests still
        ' show this dialog.
        Try

            ' Istanzio i miei strings
            Me.str = New BluetoothAuthenticationRequest_Strings
            'add handler for the pairing request event
            AddHandler BluetoothEx.OnPairingRequest, AddressOf Me.OnPairingRequest
            'Inizializzo il FormReader che mi serve per la gestione della lettura automatica dei titoli
            FormReader = New Pronto.FormReader(Me, False)

            ' Carico file di linguaggio
            With FormReader
                .LocalizeControls(Me.C_BLUETOOTHMANAGER_LANGFILE, Nothing)
                .LocalizeStrings(Me.str, Me.C_BLUETOOTHMANAGER_LANGFILE, "")

                'Proprieta per i bottoni
                .SetDefaultButton(Me.AcceptButton)
                .SetCancelButton(Me.RefuseButton)

            End With

            'set PINTextBox to non-literary context to improve password management and security
            Me.PINTextBox.NonLiteraryContext = True

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Raised by BluetoothEx for each incoming request. The dialog is shown even if reading the
    ''' device fails, and then RequestDeviceTextBox keeps the previous request's text.
    ''' </summary>
    Private Sub OnPairingRequest(ByVal Device As BluetoothDevice)
        Try
            'set accept pairing to false
            Me.AcceptPairing = False
            'set the device
            Me.BTDevice = Device
            'set device name
            If Me.BTDevice.Name.Length = 0 Then
                RequestDeviceTextBox.Text = str.strUnknownDevice
            Else
                Me.RequestDeviceTextBox.Text = Me.BTDevice.Name
            End If
        Catch ex As Exception
        End Try
        'show the form
        Me.Show()
        'bring the form to front
        Me.BringToFront()
        'set focus to RequestDeviceTextBox
        RequestDeviceTextBox.Focus()
    End Sub

    Private Sub AcceptButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcceptButton.Click

        OnAccept()

    End Sub

    Private Sub OnAccept()
        Try
            ' This is set before Authenticate, so it stays True even when Authenticate throws.
            Me.AcceptPairing = True

            'authenticate the device
            Me.BTDevice.Authenticate(True, Me.PINTextBox.Text)

            'Devo nascondere il form dopo un certo periodo di tempo.
            Me.TimerHide.Enabled = True

        Catch ex As Exception
        End Try
    End Sub

    Private Sub RefuseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RefuseButton.Click

        OnRefuse()

    End Sub

    Private Sub OnRefuse()
        Try
            Me.AcceptPairing = False

            'reject authentication
            Me.BTDevice.Authenticate(False, "")

            'Devo nascondere il form dopo un certo periodo di tempo.
            Me.TimerHide.Enabled = True

        Catch ex As Exception
        End Try
    End Sub
    Private Sub OnRequestDevice()
        Try
            'focus to RequestDeviceTextBox
            Me.RequestDeviceTextBox.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnPIN()
        Try
            'focus to PINTextBox
            Me.PINTextBox.Focus()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub TimerHide_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerHide.Tick
        ' Disabling the timer after hiding makes each Accept or Refuse hide the dialog once.
        Me.Hide()
        Me.TimerHide.Enabled = False
    End Sub

    Private Sub FormReader_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As Pronto.ParserControl) Handles FormReader.ON_SpeechOut

        Try
            Dim testo As String ' Incapsulo il testo dell'evento

            testo = Nothing
            ' Concateno content e label
            If content IsNot Nothing Then testo = content
            ' Content and label are joined with no separator, e.g. "Device" and "X" give
            ' "DeviceX". If both are Nothing, testo stays Nothing and StartsWith throws, which the
            ' Catch swallows, so the speech is left unchanged.
            If label IsNot Nothing Then testo = testo & label

            ' The spoken control is matched by its Left:Top position, not by reference, so moving
            ' RequestDeviceTextBox or putting another control at its spot changes what gets read.
            If C.C.Left.ToString & ":" & C.C.Top.ToString = RequestDeviceTextBox.Left.ToString & ":" & RequestDeviceTextBox.Top.ToString Then
                ' Sto entrando nella descrizione del bottone: lo intercetto e inserisco la mia descrizione

                If testo.StartsWith(Me.LabelInfo.Text) Then
                    ' Sono nell'etichetta informativa: non leggo nulla
                    content = Nothing
                    label = Nothing
                ElseIf testo.StartsWith(FormReader.LocalisationData(RequestDeviceTextBox)(Pronto.Enums.FormReaderPropertyIndex.speech)) Then

                    ' plus-i-speech
                    testo = Me.LabelInfo.Text & " " & testo
                    content = testo
                    label = Nothing

                End If

            End If


        Catch ex As Exception
        End Try

    End Sub

End Class
