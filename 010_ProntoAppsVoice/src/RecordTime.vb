''' <summary>
''' A dialog for entering a recording time in minutes. It accepts only whole numbers from MIN_TIME
''' to MAX_TIME. Callers pass and receive the time in milliseconds. Show turns a millisecond value
''' into minutes for the text box. On OK, the text is parsed and checked against the range. A valid
''' value is raised through OnDialogResult in milliseconds and the dialog hides; a bad value shows a
''' localized message and keeps the dialog open. Voice_Strings supplies that message, and
''' Voice_Settings holds the recording defaults.
''' </summary>
Public Class RecordTime

#Region "Constants"
    ''' <summary>
    ''' Milliseconds per minute, used to convert between the minutes the user sees and the
    ''' milliseconds callers use.
    ''' </summary>
    Const MINUTE As Integer = 60000
#End Region

#Region "Variables"
    ''' <summary>
    ''' Inclusive bounds in minutes, used both in the OK check and in the error text.
    ''' </summary>
    Private MIN_TIME As Integer = 10
    Private MAX_TIME As Integer = 120
    Private WithEvents oFR As Pronto.FormReader

#End Region

#Region "Events"
    Public Event OnDialogResult(ByVal dialogResult As DialogResult,
    ByVal value As Integer)

    Public Event OnWrongValue(ByVal minVal As Integer, ByVal maxVal As Integer)

#End Region

#Region "Subs"
    Private str As Voice_Strings
    Public Sub New(ByVal strings As Voice_Strings)
        InitializeComponent()
        Init()
        ' str is set after Init runs, so Init must not use it; ErrorOccured is its first user.
        str = strings
    End Sub

    Public Sub Init()
        oFR = New Pronto.FormReader(Me, False)

        oFR.LocalizeControls("Voice.xml", Nothing)

        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnCancel)

        ' Init and prepare txtTime - NumericTextBox
        txtRecTime.Text = "10"
    End Sub

    ''' <summary>
    ''' value is in milliseconds; for example, 600000 / 60000 puts "10" in the text box.
    ''' </summary>
    Public Sub Show(ByVal value As Integer)
        txtRecTime.Focus()
        Try
            txtRecTime.Text = CStr(value / MINUTE)
        Catch ex As Exception
        End Try
        MyBase.Show()
    End Sub

#End Region

#Region "EventHandlers"
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        DialogResult = Windows.Forms.DialogResult.OK

        Dim intValue As Integer
        Try
            ' Integer.Parse throws on empty or non-numeric text, and the catch turns that into the
            ' range message.
            intValue = Integer.Parse(txtRecTime.Text)
        Catch ex As Exception
            ErrorOccured()
            Exit Sub
        End Try

        ' if value is not within the valid time range
        If (intValue < MIN_TIME Or intValue > MAX_TIME) Then
            ErrorOccured()
            Exit Sub
        End If

        ' For example, 15 minutes is raised as 15 * 60000 = 900000 ms.
        RaiseEvent OnDialogResult(Windows.Forms.DialogResult.OK, intValue * MINUTE)
        Me.Hide()
    End Sub

    Private Sub ErrorOccured()
        txtRecTime.Focus()
        ' Fills {0} and {1} in Msg_Invalid_Time_Value with 10 and 120.
        Dim strError As String = String.Format(str.Msg_Invalid_Time_Value, MIN_TIME, MAX_TIME)
        Pronto.StandardDialogs.MsgBox.Show(strError, strError, _
        Pronto.StandardDialogs.MsgBox.enButtons.Ok, _
        Pronto.StandardDialogs.MsgBox.enDefaultBt.SecondButton, Nothing)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel hides the dialog without raising OnDialogResult, so listeners only receive
        ' accepted values.
        Me.Hide()
    End Sub

#End Region

End Class

#Region "Voice_Strings"
Public Class Voice_Strings
    Public VoiceFoldername As String = "VOICE"
    Public VoicePath As String = Pronto.Strings.Pathes.StorageCard

    Public Msg_CouldntCreateFolder As String = "could not create folder"

    Public Msg_CouldntFindStorageCard As String = "Storagecard could not be found!"


    Public MB_DeleteFile As String = "Delete _FILE_ ?"

    Public Msg_FileDeleted As String = "voicemessage deleted"
    Public Msg_CouldntDeleteFile As String = "voicemessage couldn't be deleted!"
    Public Msg_NoFileSelected As String = "no file selected"

    Public Sp_Voicerecorder As String = "voicerecorder"

    Public Msg_CardIDOverride As String = "CardID.wav exists. Override?"
    Public Msg_CardWriteProtected As String = "The card is write protected"

    Public Msg_Invalid_Time_Value As String = "Please insert a valid value between {0} and {1}"

End Class
#End Region

#Region "Voice_Settings"
Public Class Voice_Settings
    Public Quality As Integer = 0   'normal=0; good=1; very good =2

    Public NormalBitRate As Integer = 96
    Public NormalSampleRate As Integer = 44100

    Public GoodBitRate As Integer = 128
    Public GoodSampleRate As Integer = 44100

    Public VeryGoodBitRate As Integer = 192
    Public VeryGoodSampleRate As Integer = 48000

    ''' <summary>
    ''' 600000 ms is ten minutes, the dialog's lower bound.
    ''' </summary>
    Public RecordTime As Integer = 600000
End Class
#End Region
