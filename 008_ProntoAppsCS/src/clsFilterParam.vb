''' <summary>
''' Holds the switches that decide which calendar entries are shown, and persists them through
''' Pronto.FormReader under the XML file and section given to the constructor. Paired Status/Set
''' methods turn the overlapping Boolean flags into one small code and back, so each choice can be
''' shown as a single selection. ShowThisMyApp reads the flags for one entry, checking them in a
''' fixed order and hiding the entry at the first test it fails; CategoriesMatch compares the
''' category lists for it. ShowAll short-circuits every other flag.
''' </summary>
Public Class clsFilterParam
    Public ShowAll As Boolean = True
    Public ShowNonRecurring As Boolean = True
    Public ShowRecurring As Boolean = True
    Public ShowFirstRecurringOnly As Boolean = False
    Public ShowPrivate As Boolean = True
    Public ShowNonPrivate As Boolean = True
    Public ShowContinuations As Boolean = True
    Public ShowSpecifiedCategoriesOnly As Boolean = False
    Public ShownCategories As String = ""
    Public HideSpecifiedCategories As Boolean = False
    Public HiddenCategories As String = ""
    Private MyXMLFile As String
    Private MySection As String

    Friend Sub New(ByVal XMLFile As String, ByVal XMLSection As String)
        MyXMLFile = XMLFile
        MySection = XMLSection
    End Sub

    Friend Sub SaveToXML()
        Pronto.FormReader.WriteUserData(Me, MyXMLFile, MySection)
    End Sub

    Friend Sub ReadFromXML()
        Pronto.FormReader.ReadUserData(Me, MyXMLFile, MySection)
    End Sub

    ''' <summary>
    ''' If both flags are off, the result is 2, the same as "private only", because ShowNonPrivate
    ''' is false.
    ''' </summary>
    Friend Function SensitivityStatus() As Integer
        If ShowPrivate And ShowNonPrivate Then
            SensitivityStatus = 0
        ElseIf ShowNonPrivate Then
            SensitivityStatus = 1
        Else
            SensitivityStatus = 2
        End If
    End Function
    ''' <summary>
    ''' Only codes 0 to 2 are handled; any other value leaves both flags as they were.
    ''' </summary>
    Friend Sub SetSensitivityStat(ByVal SensitivityStatus As Integer)
        Select Case SensitivityStatus
            Case 0 'Private und Nicht-Private
                ShowPrivate = True
                ShowNonPrivate = True
            Case 1 'Nur Nicht-Private
                ShowPrivate = False
                ShowNonPrivate = True
            Case 2 'Nur Private
                ShowPrivate = True
                ShowNonPrivate = False
        End Select
    End Sub


    ''' <summary>
    ''' When both recurring and non-recurring are shown the result is 0, even if
    ''' ShowFirstRecurringOnly is set. Only recurring shown gives 3 or 2, depending on
    ''' ShowFirstRecurringOnly.
    ''' </summary>
    Friend Function RecurrenceStatus() As Integer
        If ShowRecurring And ShowNonRecurring Then
            RecurrenceStatus = 0
        ElseIf ShowNonRecurring Then
            RecurrenceStatus = 1
        ElseIf ShowFirstRecurringOnly Then
            RecurrenceStatus = 3
        Else
            RecurrenceStatus = 2
        End If
    End Function

    ''' <summary>
    ''' Codes outside 0 to 3 leave all three flags unchanged.
    ''' </summary>
    Friend Sub SetRecurrenceStat(ByVal RecurrenceStat As Integer)
        Select Case RecurrenceStat
            Case 0 'alle Appointments
                ShowNonRecurring = True
                ShowRecurring = True
                ShowFirstRecurringOnly = False
            Case 1 'Nur Nicht-Recurring
                ShowNonRecurring = True
                ShowRecurring = False
                ShowFirstRecurringOnly = False
            Case 2 'alle Recurring
                ShowNonRecurring = False
                ShowRecurring = True
                ShowFirstRecurringOnly = False
            Case 3 'nur erster Recurring
                ShowNonRecurring = False
                ShowRecurring = True
                ShowFirstRecurringOnly = True
        End Select
    End Sub

    Friend Function ShowThisMyApp(ByVal myapp As mCalendar.MyApp) As Boolean
        Dim app As InTheHand.WindowsMobile.PocketOutlook.Appointment

        If ShowAll Then Return True

        If Not ShowContinuations Then
            If myapp.IsContinuation Then Return False
        End If

        ' With first-only set, an occurrence is kept only if its day equals the pattern's start
        ' day. For an exception, its original date is used rather than its moved start. The time
        ' of day is ignored.
        If myapp.IsRecurring Then
            If Not ShowRecurring Then Return False
            If ShowFirstRecurringOnly Then
                If myapp.IsException() Then 'es handelt sich um ein Exceptionmodul
                    If myapp.app.RecurrencePattern.PatternStartDate.Date.CompareTo(myapp.exception.OriginalDate.Date) <> 0 Then
                        Return False
                    End If
                Else
                    If myapp.app.RecurrencePattern.PatternStartDate.Date.CompareTo(myapp.OccStart.Date) <> 0 Then
                        Return False
                    End If
                End If
            End If
        Else
            If Not ShowNonRecurring Then Return False
        End If
        ' Sensitivity and categories come from the exception's own item, so a changed exception is
        ' filtered by its own values rather than the series'.
        If myapp.IsException Then
            app = myapp.exception.AppointmentItem
        Else
            app = myapp.app
        End If
        If app.Sensitivity = InTheHand.WindowsMobile.PocketOutlook.Sensitivity.Private Then
            If Not ShowPrivate Then Return False
        Else
            If Not ShowNonPrivate Then Return False
        End If

        ' An empty ShownCategories never matches, so this filter then hides every entry.
        If ShowSpecifiedCategoriesOnly Then
            'Eine der Freigegebenen Kategorien muss im AppointmentCategorie-String sein.
            If Not CategoriesMatch(ShownCategories, app.Categories) Then Return False
        End If

        ' An empty HiddenCategories never matches, so nothing is hidden by it.
        If HideSpecifiedCategories Then
            'Eine der versteckten Kategorien darf nicht im in AppointmentCategorie-String sein.
            If CategoriesMatch(HiddenCategories, app.Categories) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Both lists may be separated by commas or semicolons. Each piece is trimmed and lower-cased,
    ''' and a match needs whole names to be equal, not substrings. For example, "Work; Home" against
    ''' "home,Travel" is True, and "Work" against "Workshop" is False.
    ''' </summary>
    Private Function CategoriesMatch(ByVal cat1 As String, ByVal cat2 As String) As Boolean
        'Prüfen ob eine der Kategorien in cat1 in cat2 vorkommt.
        Dim ALCat1 As New ArrayList
        Dim Category1, Category2 As String

        If cat1 = "" OrElse cat2 = "" Then Return False

        For Each Category1 In cat1.Split(",;".ToCharArray)
            Category1 = Category1.Trim.ToLower
            ALCat1.Add(Category1)
        Next
        For Each Category2 In cat2.Split(",;".ToCharArray)
            Category2 = Category2.Trim.ToLower

            For Each Category1 In ALCat1
                If Category1 = Category2 Then
                    Return True
                End If
            Next

        Next

        Return False
    End Function
End Class
