' Holds the fields of a Windows Forms window for entering movie details: file and folder dialogs,
' buttons, text boxes, lists, combo boxes and picture boxes, plus form-level state shared between
' its handlers. Main starts the application with a new instance of this form as its main window.
' The constructor builds the controls through InitializeComponent. Dispose releases the designer's
' component container and then the base form.
Partial Public Class AddMovie
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        ' The base form must be constructed first, because InitializeComponent then creates the
        ' controls and attaches them to it.
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment, and the OpenFileDialog and
    ''' FolderBrowserDialog fields rely on COM that requires it.
    ''' </summary>
    <STAThread()>
    Shared Sub Main()
        ' Application.Run blocks until this form closes, so closing it ends the message loop and
        ' the program.
        Application.Run(New AddMovie)
    End Sub
    'This dimensions are added to track most variables.
    Dim strDirectorUrl As String = ""
    ''' <summary>
    ''' The strings start empty rather than Nothing, so they can be read before anything assigns
    ''' them.
    ''' </summary>
    Dim strFocusTableHtml As String = ""
    ''' <summary>
    ''' Stays Nothing until a document is assigned, so any read before then must check for Nothing
    ''' first.
    ''' </summary>
    Dim xmlLocalization As System.Xml.XmlDocument = Nothing
    ''' <summary>
    ''' The three lists are created with the form, so they are never Nothing; ArrayList is untyped,
    ''' so each read needs a cast.
    ''' </summary>
    Dim aryMovieIds As New ArrayList
    Dim aryActorUrls As New ArrayList
    Dim aryEditMovieIds As New ArrayList
    ''' <summary>
    ''' Starts at zero for every new form.
    ''' </summary>
    Dim intOfflineDiscNumber As Integer = 0

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AndAlso skips the call when no container was created, and the disposing flag limits this
        ' to explicit disposal rather than finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs in both cases, so the base form always releases its own resources.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' With WithEvents, Handles clauses follow the field, so assigning a new control moves the
    ''' handlers to it.
    ''' </summary>
    Friend WithEvents OpenCoverFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SelectVideoFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents txtDVDRelease As System.Windows.Forms.TextBox
    Friend WithEvents btnAddTitle As System.Windows.Forms.Button
    Friend WithEvents btnSelectCover As System.Windows.Forms.Button
    Friend WithEvents picCover As System.Windows.Forms.PictureBox
    Friend WithEvents rbtOnline As System.Windows.Forms.RadioButton
    Friend WithEvents txtActor As System.Windows.Forms.TextBox
    Friend WithEvents rbtOffline As System.Windows.Forms.RadioButton
    Friend WithEvents txtDirector As System.Windows.Forms.TextBox
    Friend WithEvents txtTagLine As System.Windows.Forms.TextBox
    Friend WithEvents txtLocalTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblRuntime As System.Windows.Forms.Label
    Friend WithEvents txtOriginalTitle As System.Windows.Forms.TextBox
    Friend WithEvents txtRuntime As System.Windows.Forms.TextBox
    Friend WithEvents txtProductionYear As System.Windows.Forms.TextBox
#End Region

    Friend WithEvents lblProductionYear As System.Windows.Forms.Label

    Friend WithEvents lblTagLine As System.Windows.Forms.Label

    Friend WithEvents btnDeleteTitle As System.Windows.Forms.Button

    Friend WithEvents chkWatched As System.Windows.Forms.CheckBox

    Friend WithEvents lblStatus As System.Windows.Forms.Label

    Friend WithEvents lstActors As System.Windows.Forms.ListBox

    Friend WithEvents btnImportCover As System.Windows.Forms.Button

    Friend WithEvents txtTrailerUrl As System.Windows.Forms.TextBox
    Friend WithEvents btnCancelEdit As System.Windows.Forms.Button
    Friend WithEvents txtRating As System.Windows.Forms.TextBox
    Friend WithEvents cmbMovies As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMPAARating As System.Windows.Forms.ComboBox
    Friend WithEvents txtMPAARatingCause As System.Windows.Forms.TextBox
    Friend WithEvents lblMPAARatingCause As System.Windows.Forms.Label
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents lblLocalTitle As System.Windows.Forms.Label
    Friend WithEvents lblOriginalTitle As System.Windows.Forms.Label
    Friend WithEvents lblDVDRelease As System.Windows.Forms.Label
    Friend WithEvents txtUrl As System.Windows.Forms.TextBox
    Friend WithEvents lblGenre As System.Windows.Forms.Label
    Friend WithEvents lblRating As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtGenre As System.Windows.Forms.TextBox
    Friend WithEvents lblEdit As System.Windows.Forms.Label
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents picActor As System.Windows.Forms.PictureBox
    Friend WithEvents cmbLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents lblUrl As System.Windows.Forms.Label
    Friend WithEvents btnAddEditActor As System.Windows.Forms.Button
End Class
