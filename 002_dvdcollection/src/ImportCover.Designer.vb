Partial Class ImportCover
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents picCover As System.Windows.Forms.PictureBox
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents lblSearch As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblSearch = New System.Windows.Forms.Label
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.picCover = New System.Windows.Forms.PictureBox
        Me.lstResults = New System.Windows.Forms.ListBox
        Me.btnSearch = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblSearch
        '
        Me.lblSearch.Location = New System.Drawing.Point(8, 8)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(160, 16)
        Me.lblSearch.TabIndex = 0
        Me.lblSearch.Text = "Search for title: "
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(8, 24)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(160, 20)
        Me.txtSearch.TabIndex = 1
        Me.txtSearch.Text = ""
        '
        'picCover
        '
        Me.picCover.Location = New System.Drawing.Point(176, 56)
        Me.picCover.Name = "picCover"
        Me.picCover.Size = New System.Drawing.Size(144, 168)
        Me.picCover.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picCover.TabIndex = 2
        Me.picCover.TabStop = False
        '
        'lstResults
        '
        Me.lstResults.Location = New System.Drawing.Point(8, 48)
        Me.lstResults.Name = "lstResults"
        Me.lstResults.Size = New System.Drawing.Size(160, 173)
        Me.lstResults.TabIndex = 3
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(176, 24)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.TabIndex = 4
        Me.btnSearch.Text = "Search"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(8, 224)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.TabIndex = 5
        Me.btnOk.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(88, 224)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(184, 224)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(136, 23)
        Me.lblStatus.TabIndex = 7
        '
        'ImportCover
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(328, 254)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.lstResults)
        Me.Controls.Add(Me.picCover)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.lblSearch)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ImportCover"
        Me.Text = "Import Cover"
        Me.ResumeLayout(False)

    End Sub

End Class
