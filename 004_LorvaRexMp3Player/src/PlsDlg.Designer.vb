Partial Class PlsDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lsFiles As System.Windows.Forms.ListBox
    Friend WithEvents btPlay As System.Windows.Forms.Button
    Friend WithEvents btClose As System.Windows.Forms.Button
    Friend WithEvents mnMain As System.Windows.Forms.MainMenu
    Friend WithEvents miPlMenu As System.Windows.Forms.MenuItem
    Friend WithEvents miPlAdd As System.Windows.Forms.MenuItem
    Friend WithEvents miPlAddFile As System.Windows.Forms.MenuItem
    Friend WithEvents miPlAddDir As System.Windows.Forms.MenuItem
    Friend WithEvents miPlRemSel As System.Windows.Forms.MenuItem
    Friend WithEvents miPlNew As System.Windows.Forms.MenuItem
    Friend WithEvents miPlOpen As System.Windows.Forms.MenuItem
    Friend WithEvents miPlSave As System.Windows.Forms.MenuItem
    Friend WithEvents cbAutoAdvance As System.Windows.Forms.CheckBox
    Friend WithEvents cbConinuosPlay As System.Windows.Forms.CheckBox
    Friend WithEvents lbFileList As System.Windows.Forms.Label
    Friend WithEvents miPlPlaylist As System.Windows.Forms.MenuItem
    Friend WithEvents miPlEdit As System.Windows.Forms.MenuItem
    Friend WithEvents miPlMove As System.Windows.Forms.MenuItem
    Friend WithEvents miPlMoveUp As System.Windows.Forms.MenuItem
    Friend WithEvents miPlMoveDown As System.Windows.Forms.MenuItem
    Friend WithEvents miPlMoveFirst As System.Windows.Forms.MenuItem
    Friend WithEvents miPlMoveLast As System.Windows.Forms.MenuItem
    Friend WithEvents lbTitle As System.Windows.Forms.Label
    Friend WithEvents tbTitle As Pronto.Controls.TextBox
    Friend WithEvents cbRandom As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lsFiles = New System.Windows.Forms.ListBox
        Me.btPlay = New System.Windows.Forms.Button
        Me.btClose = New System.Windows.Forms.Button
        Me.mnMain = New System.Windows.Forms.MainMenu
        Me.miPlMenu = New System.Windows.Forms.MenuItem
        Me.miPlPlaylist = New System.Windows.Forms.MenuItem
        Me.miPlNew = New System.Windows.Forms.MenuItem
        Me.miPlOpen = New System.Windows.Forms.MenuItem
        Me.miPlSave = New System.Windows.Forms.MenuItem
        Me.miPlEdit = New System.Windows.Forms.MenuItem
        Me.miPlAdd = New System.Windows.Forms.MenuItem
        Me.miPlAddFile = New System.Windows.Forms.MenuItem
        Me.miPlAddDir = New System.Windows.Forms.MenuItem
        Me.miPlMove = New System.Windows.Forms.MenuItem
        Me.miPlMoveUp = New System.Windows.Forms.MenuItem
        Me.miPlMoveDown = New System.Windows.Forms.MenuItem
        Me.miPlMoveFirst = New System.Windows.Forms.MenuItem
        Me.miPlMoveLast = New System.Windows.Forms.MenuItem
        Me.miPlRemSel = New System.Windows.Forms.MenuItem
        Me.cbAutoAdvance = New System.Windows.Forms.CheckBox
        Me.cbConinuosPlay = New System.Windows.Forms.CheckBox
        Me.lbFileList = New System.Windows.Forms.Label
        Me.lbTitle = New System.Windows.Forms.Label
        Me.tbTitle = New Pronto.Controls.TextBox
        Me.cbRandom = New System.Windows.Forms.CheckBox
        '
        'lsFiles
        '
        Me.lsFiles.Location = New System.Drawing.Point(8, 62)
        Me.lsFiles.Size = New System.Drawing.Size(299, 58)
        '
        'btPlay
        '
        Me.btPlay.Location = New System.Drawing.Point(8, 207)
        Me.btPlay.Text = "Play"
        '
        'btClose
        '
        Me.btClose.Location = New System.Drawing.Point(227, 207)
        Me.btClose.Text = "Close"
        '
        'mnMain
        '
        Me.mnMain.MenuItems.Add(Me.miPlMenu)
        '
        'miPlMenu
        '
        Me.miPlMenu.MenuItems.Add(Me.miPlPlaylist)
        Me.miPlMenu.MenuItems.Add(Me.miPlEdit)
        Me.miPlMenu.Text = "Menu"
        '
        'miPlPlaylist
        '
        Me.miPlPlaylist.MenuItems.Add(Me.miPlNew)
        Me.miPlPlaylist.MenuItems.Add(Me.miPlOpen)
        Me.miPlPlaylist.MenuItems.Add(Me.miPlSave)
        Me.miPlPlaylist.Text = sMainSection
        '
        'miPlNew
        '
        Me.miPlNew.Text = "New (Clear)"
        '
        'miPlOpen
        '
        Me.miPlOpen.Text = "Open"
        '
        'miPlSave
        '
        Me.miPlSave.Text = "Save"
        '
        'miPlEdit
        '
        Me.miPlEdit.MenuItems.Add(Me.miPlAdd)
        Me.miPlEdit.MenuItems.Add(Me.miPlMove)
        Me.miPlEdit.MenuItems.Add(Me.miPlRemSel)
        Me.miPlEdit.Text = "Edit"
        '
        'miPlAdd
        '
        Me.miPlAdd.MenuItems.Add(Me.miPlAddFile)
        Me.miPlAdd.MenuItems.Add(Me.miPlAddDir)
        Me.miPlAdd.Text = "Add"
        '
        'miPlAddFile
        '
        Me.miPlAddFile.Text = "Add file"
        '
        'miPlAddDir
        '
        Me.miPlAddDir.Text = "Add folder"
        '
        'miPlMove
        '
        Me.miPlMove.MenuItems.Add(Me.miPlMoveUp)
        Me.miPlMove.MenuItems.Add(Me.miPlMoveDown)
        Me.miPlMove.MenuItems.Add(Me.miPlMoveFirst)
        Me.miPlMove.MenuItems.Add(Me.miPlMoveLast)
        Me.miPlMove.Text = "Move"
        '
        'miPlMoveUp
        '
        Me.miPlMoveUp.Text = "Move up"
        '
        'miPlMoveDown
        '
        Me.miPlMoveDown.Text = "Move down"
        '
        'miPlMoveFirst
        '
        Me.miPlMoveFirst.Text = "Move first"
        '
        'miPlMoveLast
        '
        Me.miPlMoveLast.Text = "Move last"
        '
        'miPlRemSel
        '
        Me.miPlRemSel.Text = "Remove selected"
        '
        'cbAutoAdvance
        '
        Me.cbAutoAdvance.Location = New System.Drawing.Point(160, 156)
        Me.cbAutoAdvance.Size = New System.Drawing.Size(131, 20)
        Me.cbAutoAdvance.Text = "Automatic advance"
        '
        'cbConinuosPlay
        '
        Me.cbConinuosPlay.Location = New System.Drawing.Point(160, 179)
        Me.cbConinuosPlay.Size = New System.Drawing.Size(140, 20)
        Me.cbConinuosPlay.Text = "Continuos play"
        '
        'lbFileList
        '
        Me.lbFileList.Location = New System.Drawing.Point(8, 39)
        Me.lbFileList.Size = New System.Drawing.Size(147, 20)
        Me.lbFileList.Text = "Files"
        '
        'lbTitle
        '
        Me.lbTitle.Location = New System.Drawing.Point(12, 129)
        Me.lbTitle.Size = New System.Drawing.Size(98, 12)
        Me.lbTitle.Text = "Title"
        '
        'tbTitle
        '
        Me.tbTitle.Location = New System.Drawing.Point(10, 149)
        Me.tbTitle.ReadOnly = True
        Me.tbTitle.Text = ""
        '
        'cbRandom
        '
        Me.cbRandom.Location = New System.Drawing.Point(11, 183)
        Me.cbRandom.Size = New System.Drawing.Size(123, 20)
        Me.cbRandom.Text = "Random playback"
        '
        'PlsDlg
        '
        Me.ClientSize = New System.Drawing.Size(314, 284)
        Me.ControlBox = False
        Me.Controls.Add(Me.cbRandom)
        Me.Controls.Add(Me.tbTitle)
        Me.Controls.Add(Me.lbTitle)
        Me.Controls.Add(Me.lbFileList)
        Me.Controls.Add(Me.cbConinuosPlay)
        Me.Controls.Add(Me.cbAutoAdvance)
        Me.Controls.Add(Me.btClose)
        Me.Controls.Add(Me.btPlay)
        Me.Controls.Add(Me.lsFiles)
        Me.Menu = Me.mnMain
        Me.Text = sMainSection

    End Sub

End Class
