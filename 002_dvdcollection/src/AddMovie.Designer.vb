Partial Class AddMovie
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OpenCoverFile = New System.Windows.Forms.OpenFileDialog()
        Me.SelectVideoFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.btnAddTitle = New System.Windows.Forms.Button()
        Me.lblLocalTitle = New System.Windows.Forms.Label()
        Me.lblOriginalTitle = New System.Windows.Forms.Label()
        Me.lblProductionYear = New System.Windows.Forms.Label()
        Me.lblDVDRelease = New System.Windows.Forms.Label()
        Me.lblGenre = New System.Windows.Forms.Label()
        Me.lblRating = New System.Windows.Forms.Label()
        Me.btnSelectCover = New System.Windows.Forms.Button()
        Me.picCover = New System.Windows.Forms.PictureBox()
        Me.rbtOnline = New System.Windows.Forms.RadioButton()
        Me.rbtOffline = New System.Windows.Forms.RadioButton()
        Me.txtLocalTitle = New System.Windows.Forms.TextBox()
        Me.txtOriginalTitle = New System.Windows.Forms.TextBox()
        Me.txtProductionYear = New System.Windows.Forms.TextBox()
        Me.txtDVDRelease = New System.Windows.Forms.TextBox()
        Me.txtGenre = New System.Windows.Forms.TextBox()
        Me.txtRating = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.lblUrl = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtRuntime = New System.Windows.Forms.TextBox()
        Me.lblRuntime = New System.Windows.Forms.Label()
        Me.txtDirector = New System.Windows.Forms.TextBox()
        Me.lblDirector = New System.Windows.Forms.Label()
        Me.lstActors = New System.Windows.Forms.ListBox()
        Me.lblActors = New System.Windows.Forms.Label()
        Me.txtActor = New System.Windows.Forms.TextBox()
        Me.btnAddEditActor = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.cmbLanguage = New System.Windows.Forms.ComboBox()
        Me.picActor = New System.Windows.Forms.PictureBox()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblEdit = New System.Windows.Forms.Label()
        Me.cmbMovies = New System.Windows.Forms.ComboBox()
        Me.btnDeleteTitle = New System.Windows.Forms.Button()
        Me.btnCancelEdit = New System.Windows.Forms.Button()
        Me.txtTagLine = New System.Windows.Forms.TextBox()
        Me.lblTagLine = New System.Windows.Forms.Label()
        Me.chkWatched = New System.Windows.Forms.CheckBox()
        Me.btnImportCover = New System.Windows.Forms.Button()
        Me.txtTrailerUrl = New System.Windows.Forms.TextBox()
        Me.lblTrailerUrl = New System.Windows.Forms.Label()
        Me.lblMPAARating = New System.Windows.Forms.Label()
        Me.cmbMPAARating = New System.Windows.Forms.ComboBox()
        Me.txtMPAARatingCause = New System.Windows.Forms.TextBox()
        Me.lblMPAARatingCause = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'OpenCoverFile
        '
        Me.OpenCoverFile.Filter = "JPEG Image|*.jpg|GIF Image|*.gif"
        Me.OpenCoverFile.Title = "Choose cover image"
        '
        'SelectVideoFolder
        '
        Me.SelectVideoFolder.Description = "Select folder where DVD is stored"
        '
        'lblSearch
        '
        Me.lblSearch.Location = New System.Drawing.Point(8, 8)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(752, 16)
        Me.lblSearch.TabIndex = 47
        Me.lblSearch.Text = "Search for title: (Loading data is prohibited accorting to rules of the respectiv" & _
        "e websites, and usage is at your own responsibility - not the authors)"
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(392, 24)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.TabIndex = 48
        Me.btnSearch.Text = "Search"
        '
        'lstResults
        '
        Me.lstResults.Location = New System.Drawing.Point(8, 88)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.Size = New System.Drawing.Size(456, 69)
        Me.lstResults.TabIndex = 49
        '
        'btnAddTitle
        '
        Me.btnAddTitle.Location = New System.Drawing.Point(8, 536)
        Me.btnAddTitle.Name = "btnAddTitle"
        Me.btnAddTitle.Size = New System.Drawing.Size(96, 23)
        Me.btnAddTitle.TabIndex = 50
        Me.btnAddTitle.Text = "Add Title"
        '
        'lblLocalTitle
        '
        Me.lblLocalTitle.Location = New System.Drawing.Point(8, 160)
        Me.lblLocalTitle.Name = "lblLocalTitle"
        Me.lblLocalTitle.Size = New System.Drawing.Size(152, 23)
        Me.lblLocalTitle.TabIndex = 52
        Me.lblLocalTitle.Text = "Local title:"
        '
        'lblOriginalTitle
        '
        Me.lblOriginalTitle.Location = New System.Drawing.Point(8, 184)
        Me.lblOriginalTitle.Name = "lblOriginalTitle"
        Me.lblOriginalTitle.Size = New System.Drawing.Size(152, 23)
        Me.lblOriginalTitle.TabIndex = 53
        Me.lblOriginalTitle.Text = "Original title:"
        '
        'lblProductionYear
        '
        Me.lblProductionYear.Location = New System.Drawing.Point(8, 208)
        Me.lblProductionYear.Name = "lblProductionYear"
        Me.lblProductionYear.Size = New System.Drawing.Size(152, 23)
        Me.lblProductionYear.TabIndex = 54
        Me.lblProductionYear.Text = "Production year:"
        '
        'lblDVDRelease
        '
        Me.lblDVDRelease.Location = New System.Drawing.Point(8, 232)
        Me.lblDVDRelease.Name = "lblDVDRelease"
        Me.lblDVDRelease.Size = New System.Drawing.Size(152, 23)
        Me.lblDVDRelease.TabIndex = 55
        Me.lblDVDRelease.Text = "DVD Release:"
        '
        'lblGenre
        '
        Me.lblGenre.Location = New System.Drawing.Point(8, 256)
        Me.lblGenre.Name = "lblGenre"
        Me.lblGenre.Size = New System.Drawing.Size(152, 23)
        Me.lblGenre.TabIndex = 56
        Me.lblGenre.Text = "Genre:"
        '
        'lblRating
        '
        Me.lblRating.Location = New System.Drawing.Point(8, 280)
        Me.lblRating.Name = "lblRating"
        Me.lblRating.Size = New System.Drawing.Size(152, 23)
        Me.lblRating.TabIndex = 57
        Me.lblRating.Text = "Rating (0-10):"
        '
        'btnSelectCover
        '
        Me.btnSelectCover.Location = New System.Drawing.Point(640, 24)
        Me.btnSelectCover.Name = "btnSelectCover"
        Me.btnSelectCover.Size = New System.Drawing.Size(120, 23)
        Me.btnSelectCover.TabIndex = 58
        Me.btnSelectCover.Text = "Select Cover"
        '
        'picCover
        '
        Me.picCover.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picCover.Location = New System.Drawing.Point(640, 56)
        Me.picCover.Name = "picCover"
        Me.picCover.Size = New System.Drawing.Size(120, 168)
        Me.picCover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picCover.TabIndex = 59
        Me.picCover.TabStop = False
        '
        'rbtOnline
        '
        Me.rbtOnline.Checked = True
        Me.rbtOnline.Location = New System.Drawing.Point(16, 512)
        Me.rbtOnline.Name = "rbtOnline"
        Me.rbtOnline.Size = New System.Drawing.Size(120, 24)
        Me.rbtOnline.TabIndex = 60
        Me.rbtOnline.TabStop = True
        Me.rbtOnline.Text = "Online - On PC"
        '
        'rbtOffline
        '
        Me.rbtOffline.Location = New System.Drawing.Point(144, 512)
        Me.rbtOffline.Name = "rbtOffline"
        Me.rbtOffline.Size = New System.Drawing.Size(136, 24)
        Me.rbtOffline.TabIndex = 61
        Me.rbtOffline.Text = "Offline - On DVD"
        '
        'txtLocalTitle
        '
        Me.txtLocalTitle.Location = New System.Drawing.Point(168, 160)
        Me.txtLocalTitle.Name = "txtLocalTitle"
        Me.txtLocalTitle.Size = New System.Drawing.Size(296, 20)
        Me.txtLocalTitle.TabIndex = 62
        Me.txtLocalTitle.Text = ""
        '
        'txtOriginalTitle
        '
        Me.txtOriginalTitle.Location = New System.Drawing.Point(168, 184)
        Me.txtOriginalTitle.Name = "txtOriginalTitle"
        Me.txtOriginalTitle.Size = New System.Drawing.Size(296, 20)
        Me.txtOriginalTitle.TabIndex = 63
        Me.txtOriginalTitle.Text = ""
        '
        'txtProductionYear
        '
        Me.txtProductionYear.Location = New System.Drawing.Point(168, 208)
        Me.txtProductionYear.Name = "txtProductionYear"
        Me.txtProductionYear.Size = New System.Drawing.Size(296, 20)
        Me.txtProductionYear.TabIndex = 64
        Me.txtProductionYear.Text = ""
        '
        'txtDVDRelease
        '
        Me.txtDVDRelease.Location = New System.Drawing.Point(168, 232)
        Me.txtDVDRelease.Name = "txtDVDRelease"
        Me.txtDVDRelease.Size = New System.Drawing.Size(296, 20)
        Me.txtDVDRelease.TabIndex = 65
        Me.txtDVDRelease.Text = ""
        '
        'txtGenre
        '
        Me.txtGenre.Location = New System.Drawing.Point(168, 256)
        Me.txtGenre.Name = "txtGenre"
        Me.txtGenre.Size = New System.Drawing.Size(296, 20)
        Me.txtGenre.TabIndex = 66
        Me.txtGenre.Text = ""
        '
        'txtRating
        '
        Me.txtRating.Location = New System.Drawing.Point(168, 280)
        Me.txtRating.Name = "txtRating"
        Me.txtRating.Size = New System.Drawing.Size(296, 20)
        Me.txtRating.TabIndex = 67
        Me.txtRating.Text = ""
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(216, 536)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(248, 16)
        Me.lblStatus.TabIndex = 68
        '
        'txtUrl
        '
        Me.txtUrl.Location = New System.Drawing.Point(168, 304)
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.Size = New System.Drawing.Size(296, 20)
        Me.txtUrl.TabIndex = 70
        Me.txtUrl.Text = ""
        '
        'lblUrl
        '
        Me.lblUrl.Location = New System.Drawing.Point(8, 304)
        Me.lblUrl.Name = "lblUrl"
        Me.lblUrl.Size = New System.Drawing.Size(152, 23)
        Me.lblUrl.TabIndex = 69
        Me.lblUrl.Text = "Url:"
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(168, 472)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescription.Size = New System.Drawing.Size(296, 40)
        Me.txtDescription.TabIndex = 72
        Me.txtDescription.Text = ""
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(8, 472)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(152, 23)
        Me.lblDescription.TabIndex = 71
        Me.lblDescription.Text = "Description:"
        '
        'txtRuntime
        '
        Me.txtRuntime.Location = New System.Drawing.Point(168, 352)
        Me.txtRuntime.Name = "txtRuntime"
        Me.txtRuntime.Size = New System.Drawing.Size(296, 20)
        Me.txtRuntime.TabIndex = 74
        Me.txtRuntime.Text = ""
        '
        'lblRuntime
        '
        Me.lblRuntime.Location = New System.Drawing.Point(8, 352)
        Me.lblRuntime.Name = "lblRuntime"
        Me.lblRuntime.Size = New System.Drawing.Size(152, 23)
        Me.lblRuntime.TabIndex = 73
        Me.lblRuntime.Text = "Runtime:"
        '
        'txtDirector
        '
        Me.txtDirector.Location = New System.Drawing.Point(168, 376)
        Me.txtDirector.Name = "txtDirector"
        Me.txtDirector.Size = New System.Drawing.Size(296, 20)
        Me.txtDirector.TabIndex = 76
        Me.txtDirector.Text = ""
        '
        'lblDirector
        '
        Me.lblDirector.Location = New System.Drawing.Point(8, 376)
        Me.lblDirector.Name = "lblDirector"
        Me.lblDirector.Size = New System.Drawing.Size(152, 23)
        Me.lblDirector.TabIndex = 75
        Me.lblDirector.Text = "Director:"
        '
        'lstActors
        '
        Me.lstActors.Location = New System.Drawing.Point(520, 232)
        Me.lstActors.Name = "lstActors"
        Me.lstActors.Size = New System.Drawing.Size(240, 238)
        Me.lstActors.TabIndex = 77
        '
        'lblActors
        '
        Me.lblActors.Location = New System.Drawing.Point(472, 232)
        Me.lblActors.Name = "lblActors"
        Me.lblActors.Size = New System.Drawing.Size(48, 40)
        Me.lblActors.TabIndex = 78
        Me.lblActors.Text = "Actors:"
        '
        'txtActor
        '
        Me.txtActor.Location = New System.Drawing.Point(520, 480)
        Me.txtActor.Name = "txtActor"
        Me.txtActor.Size = New System.Drawing.Size(160, 20)
        Me.txtActor.TabIndex = 79
        Me.txtActor.Text = ""
        '
        'btnAddEditActor
        '
        Me.btnAddEditActor.Location = New System.Drawing.Point(688, 480)
        Me.btnAddEditActor.Name = "btnAddEditActor"
        Me.btnAddEditActor.TabIndex = 80
        Me.btnAddEditActor.Text = "Add"
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(688, 504)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.TabIndex = 81
        Me.btnRemove.Text = "Remove"
        '
        'cmbLanguage
        '
        Me.cmbLanguage.Location = New System.Drawing.Point(248, 24)
        Me.cmbLanguage.Name = "cmbLanguage"
        Me.cmbLanguage.Size = New System.Drawing.Size(136, 21)
        Me.cmbLanguage.TabIndex = 82
        Me.cmbLanguage.Text = "Language"
        '
        'picActor
        '
        Me.picActor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picActor.Location = New System.Drawing.Point(520, 56)
        Me.picActor.Name = "picActor"
        Me.picActor.Size = New System.Drawing.Size(120, 168)
        Me.picActor.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picActor.TabIndex = 83
        Me.picActor.TabStop = False
        Me.picActor.Visible = False
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(8, 24)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(232, 20)
        Me.txtSearch.TabIndex = 46
        Me.txtSearch.Text = ""
        '
        'lblEdit
        '
        Me.lblEdit.Location = New System.Drawing.Point(8, 48)
        Me.lblEdit.Name = "lblEdit"
        Me.lblEdit.Size = New System.Drawing.Size(192, 16)
        Me.lblEdit.TabIndex = 84
        Me.lblEdit.Text = "Or select title to edit:"
        '
        'cmbMovies
        '
        Me.cmbMovies.Location = New System.Drawing.Point(8, 64)
        Me.cmbMovies.Name = "cmbMovies"
        Me.cmbMovies.Size = New System.Drawing.Size(376, 21)
        Me.cmbMovies.TabIndex = 85
        Me.cmbMovies.Text = "Select title"
        '
        'btnDeleteTitle
        '
        Me.btnDeleteTitle.Location = New System.Drawing.Point(112, 536)
        Me.btnDeleteTitle.Name = "btnDeleteTitle"
        Me.btnDeleteTitle.Size = New System.Drawing.Size(96, 23)
        Me.btnDeleteTitle.TabIndex = 86
        Me.btnDeleteTitle.Text = "Delete Title"
        Me.btnDeleteTitle.Visible = False
        '
        'btnCancelEdit
        '
        Me.btnCancelEdit.Enabled = False
        Me.btnCancelEdit.Location = New System.Drawing.Point(392, 63)
        Me.btnCancelEdit.Name = "btnCancelEdit"
        Me.btnCancelEdit.TabIndex = 87
        Me.btnCancelEdit.Text = "Cancel"
        '
        'txtTagLine
        '
        Me.txtTagLine.Location = New System.Drawing.Point(168, 400)
        Me.txtTagLine.Name = "txtTagLine"
        Me.txtTagLine.Size = New System.Drawing.Size(296, 20)
        Me.txtTagLine.TabIndex = 88
        Me.txtTagLine.Text = ""
        '
        'lblTagLine
        '
        Me.lblTagLine.Location = New System.Drawing.Point(8, 400)
        Me.lblTagLine.Name = "lblTagLine"
        Me.lblTagLine.Size = New System.Drawing.Size(152, 23)
        Me.lblTagLine.TabIndex = 89
        Me.lblTagLine.Text = "Tagline:"
        '
        'chkWatched
        '
        Me.chkWatched.Location = New System.Drawing.Point(392, 512)
        Me.chkWatched.Name = "chkWatched"
        Me.chkWatched.Size = New System.Drawing.Size(72, 24)
        Me.chkWatched.TabIndex = 91
        Me.chkWatched.Text = "Watched"
        '
        'btnImportCover
        '
        Me.btnImportCover.Location = New System.Drawing.Point(520, 24)
        Me.btnImportCover.Name = "btnImportCover"
        Me.btnImportCover.Size = New System.Drawing.Size(120, 23)
        Me.btnImportCover.TabIndex = 92
        Me.btnImportCover.Text = "Import Cover"
        '
        'txtTrailerUrl
        '
        Me.txtTrailerUrl.Location = New System.Drawing.Point(168, 328)
        Me.txtTrailerUrl.Name = "txtTrailerUrl"
        Me.txtTrailerUrl.Size = New System.Drawing.Size(296, 20)
        Me.txtTrailerUrl.TabIndex = 95
        Me.txtTrailerUrl.Text = ""
        '
        'lblTrailerUrl
        '
        Me.lblTrailerUrl.Location = New System.Drawing.Point(8, 328)
        Me.lblTrailerUrl.Name = "lblTrailerUrl"
        Me.lblTrailerUrl.Size = New System.Drawing.Size(152, 23)
        Me.lblTrailerUrl.TabIndex = 94
        Me.lblTrailerUrl.Text = "Trailer url:"
        '
        'lblMPAARating
        '
        Me.lblMPAARating.Location = New System.Drawing.Point(8, 424)
        Me.lblMPAARating.Name = "lblMPAARating"
        Me.lblMPAARating.Size = New System.Drawing.Size(152, 23)
        Me.lblMPAARating.TabIndex = 97
        Me.lblMPAARating.Text = "MPAA Rating:"
        '
        'cmbMPAARating
        '
        Me.cmbMPAARating.Location = New System.Drawing.Point(168, 424)
        Me.cmbMPAARating.Name = "cmbMPAARating"
        Me.cmbMPAARating.Size = New System.Drawing.Size(296, 21)
        Me.cmbMPAARating.TabIndex = 98
        '
        'txtMPAARatingCause
        '
        Me.txtMPAARatingCause.Location = New System.Drawing.Point(168, 448)
        Me.txtMPAARatingCause.Name = "txtMPAARatingCause"
        Me.txtMPAARatingCause.Size = New System.Drawing.Size(296, 20)
        Me.txtMPAARatingCause.TabIndex = 99
        Me.txtMPAARatingCause.Text = ""
        '
        'lblMPAARatingCause
        '
        Me.lblMPAARatingCause.Location = New System.Drawing.Point(8, 448)
        Me.lblMPAARatingCause.Name = "lblMPAARatingCause"
        Me.lblMPAARatingCause.Size = New System.Drawing.Size(152, 23)
        Me.lblMPAARatingCause.TabIndex = 100
        Me.lblMPAARatingCause.Text = "MPAA Rating cause:"
        '
        'AddMovie
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(768, 568)
        Me.Controls.Add(Me.txtMPAARatingCause)
        Me.Controls.Add(Me.lblMPAARatingCause)
        Me.Controls.Add(Me.cmbMPAARating)
        Me.Controls.Add(Me.lblMPAARating)
        Me.Controls.Add(Me.txtTrailerUrl)
        Me.Controls.Add(Me.txtTagLine)
        Me.Controls.Add(Me.txtLocalTitle)
        Me.Controls.Add(Me.txtOriginalTitle)
        Me.Controls.Add(Me.txtProductionYear)
        Me.Controls.Add(Me.txtDVDRelease)
        Me.Controls.Add(Me.txtGenre)
        Me.Controls.Add(Me.txtRating)
        Me.Controls.Add(Me.txtUrl)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.txtRuntime)
        Me.Controls.Add(Me.txtDirector)
        Me.Controls.Add(Me.txtActor)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.lblTrailerUrl)
        Me.Controls.Add(Me.btnImportCover)
        Me.Controls.Add(Me.chkWatched)
        Me.Controls.Add(Me.lblTagLine)
        Me.Controls.Add(Me.btnCancelEdit)
        Me.Controls.Add(Me.btnDeleteTitle)
        Me.Controls.Add(Me.cmbMovies)
        Me.Controls.Add(Me.lblEdit)
        Me.Controls.Add(Me.lblSearch)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.lstResults)
        Me.Controls.Add(Me.btnAddTitle)
        Me.Controls.Add(Me.lblLocalTitle)
        Me.Controls.Add(Me.lblOriginalTitle)
        Me.Controls.Add(Me.lblProductionYear)
        Me.Controls.Add(Me.lblDVDRelease)
        Me.Controls.Add(Me.lblGenre)
        Me.Controls.Add(Me.lblRating)
        Me.Controls.Add(Me.btnSelectCover)
        Me.Controls.Add(Me.picCover)
        Me.Controls.Add(Me.rbtOnline)
        Me.Controls.Add(Me.rbtOffline)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblUrl)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblRuntime)
        Me.Controls.Add(Me.lblDirector)
        Me.Controls.Add(Me.lstActors)
        Me.Controls.Add(Me.lblActors)
        Me.Controls.Add(Me.btnAddEditActor)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.cmbLanguage)
        Me.Controls.Add(Me.picActor)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "AddMovie"
        Me.Text = "Manage Collection"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblDirector As System.Windows.Forms.Label
    Friend WithEvents lblTrailerUrl As System.Windows.Forms.Label
    Friend WithEvents lblMPAARating As System.Windows.Forms.Label
    Friend WithEvents lblActors As System.Windows.Forms.Label

End Class
