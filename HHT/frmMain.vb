' Defines the main window. It declares the form's controls and the working state the form keeps,
' and it starts the program. Main runs the form on a single-threaded apartment thread. The
' constructor builds the controls, reads a recent-files list and then refreshes the menu. Control
' flow goes from Main to the constructor, then to the message loop that Application.Run drives
' until the window closes, after which Dispose releases the component container. The public
' fields, such as HaloMap, TagInfo, BSPS and SelectedBSP, can be read and set by any code holding
' a reference to the form.
Imports System.Drawing.Bitmap
Imports Microsoft.DirectX.Direct3D
Imports mod2.Mod2
Imports System.Windows.Forms
Imports Functions.Functions


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' These controls are declared WithEvents, so handlers elsewhere in the class can attach to
    ''' them with Handles clauses. If one of these fields is replaced at run time, its handlers move
    ''' to the new instance.
    ''' </summary>
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.MenuItem
    Friend WithEvents mnuClose As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents ofdOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents mmuMain As System.Windows.Forms.MainMenu
    Friend WithEvents lblTagViewerTitle As System.Windows.Forms.Label
    Friend WithEvents lblMetaEditorTitle As System.Windows.Forms.Label
    ''' <summary>
    ''' Unlike its neighbours, trwTags is Public rather than Friend, so code outside the assembly
    ''' can reach the tree view through a form reference.
    ''' </summary>
    Public WithEvents trwTags As System.Windows.Forms.TreeView
    Friend WithEvents lblMagic As System.Windows.Forms.Label
    Friend WithEvents lblNOTS As System.Windows.Forms.Label
    Friend WithEvents lblIndexOffset As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents itmAbout As System.Windows.Forms.MenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents btnInjectMeta As System.Windows.Forms.Button
    Friend WithEvents btnSaveMeta As System.Windows.Forms.Button
    Friend WithEvents sfdSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSaveChanges As System.Windows.Forms.Button
    Friend WithEvents lblMetaSize As System.Windows.Forms.Label
    Friend WithEvents lblOffset As System.Windows.Forms.Label
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents lblIdent As System.Windows.Forms.Label
    Friend WithEvents lblMetaOffset As System.Windows.Forms.Label
    Friend WithEvents lbl3 As System.Windows.Forms.Label
    Friend WithEvents lbl2 As System.Windows.Forms.Label
    Friend WithEvents lbl1 As System.Windows.Forms.Label
    Friend WithEvents lblTagTypes As System.Windows.Forms.Label
    Friend WithEvents txtFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblFilename As System.Windows.Forms.Label
    Friend WithEvents lblTagInfoTitle As System.Windows.Forms.Label
    Friend WithEvents comT1 As System.Windows.Forms.ComboBox
    Friend WithEvents comT2 As System.Windows.Forms.ComboBox
#End Region

#Region "Wrapper Variables"
    ''' <summary>
    ''' Of the fields in this region, only MenuSeperator and RC have initialisers. Every other field
    ''' starts at Nothing, zero or False until something assigns it, so code that reads them must
    ''' allow for those defaults.
    ''' </summary>
    Public EditingMode As Boolean
    Public HaloMap As Functions.Functions.HaloMapStruct
    Public TagInfo As Functions.Functions.TagInfoStruct
    ''' <summary>
    ''' GUI is declared with no As clause, so it is typed Object and members used through it are
    ''' resolved at run time.
    ''' </summary>
    Public GUI
    Public lasttag As String
    Public BSPS() As BSPInfoStruct
    Public SelectedBSP As BSPInfoStruct
    Dim BSPCount As Integer
    Dim ReflexiveOffset As Integer
    Dim BIT As bitm.Bitmap
    Dim SND As _snd.Sound
    Dim MDL As RawMode.Model
    Public RecentFiles() As MenuItem
    Public MenuSeperator As New MenuItem
    ''' <summary>
    ''' This field initialiser runs after MyBase.New and before the rest of the constructor body, so
    ''' the RecentFile instance already exists when the constructor sets its properties.
    ''' </summary>
    Dim RC As New RecentFile
    Dim MD2 As mod2.Mod2
    Dim RTags() As RecursiveTag
    Dim BitmapsH2 As H2Bitmap
    Dim ModelH2 As DefaultControl

#End Region

#Region " Windows Form Designer generated code "
    Friend WithEvents itmDefault As System.Windows.Forms.MenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SwapTags As System.Windows.Forms.ComboBox
    Friend WithEvents itmAdjust As System.Windows.Forms.MenuItem
    Friend WithEvents Model As RawMode.Model
    Friend WithEvents itmRebuild As System.Windows.Forms.MenuItem
    Friend WithEvents itmBE As System.Windows.Forms.MenuItem
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lstDependInfo As System.Windows.Forms.ListBox
    Friend WithEvents itmFixNames As System.Windows.Forms.MenuItem
    Friend WithEvents H2Model As DefaultControl
    Friend WithEvents H2Bitmap As H2Bitmap
    Friend WithEvents itmFindLones As System.Windows.Forms.MenuItem
    Friend WithEvents itmNullOut As System.Windows.Forms.MenuItem
    Friend WithEvents itmGoto As System.Windows.Forms.MenuItem
    Friend WithEvents RightClick As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuToolsSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents itmOptions As System.Windows.Forms.MenuItem
    Friend WithEvents itmAddTag As System.Windows.Forms.MenuItem
    Friend WithEvents slid As System.Windows.Forms.Label
    Friend WithEvents blid As System.Windows.Forms.Label
    Friend WithEvents DSND As System.Windows.Forms.ComboBox
    Friend WithEvents DBMP As System.Windows.Forms.ComboBox
    Friend WithEvents itmInternalName As System.Windows.Forms.MenuItem
    Friend WithEvents lstDependencies As System.Windows.Forms.ListBox
    Friend WithEvents mnuToolsSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents itmCompress As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.MenuItem
    Friend WithEvents Sound As _snd.Sound
    Friend WithEvents Bitmap As bitm.Bitmap
    Friend WithEvents Model1 As RawMode.Model
    Friend WithEvents InjectBSP As System.Windows.Forms.Button
    Friend WithEvents FBD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents BSPPanel As System.Windows.Forms.Panel
    Friend WithEvents lblBSPEditor As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents p As System.Windows.Forms.Panel
    Friend WithEvents lblIdentSwap As System.Windows.Forms.Label
    Friend WithEvents lblIdentToSwap As System.Windows.Forms.Label
    Friend WithEvents comT3 As System.Windows.Forms.ComboBox
    Friend WithEvents btnSwapDepend As System.Windows.Forms.Button
    Friend WithEvents cmbDependToSwap As System.Windows.Forms.ComboBox
    Friend WithEvents p2 As System.Windows.Forms.Panel
    Friend WithEvents lstTagTypes As System.Windows.Forms.ListBox
    Friend WithEvents cmbDependIdents As System.Windows.Forms.ComboBox
    Friend WithEvents chkRecursive As System.Windows.Forms.CheckBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents mnuHelpSep As System.Windows.Forms.MenuItem

#End Region

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' STAThread puts the UI thread in a single-threaded apartment. Windows Forms needs this for
    ''' components such as the OpenFileDialog and FolderBrowserDialog declared above.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Application.Run shows the form and blocks here, pumping messages, until the form closes.
        ' Execution resumes after that, and the program ends when Main returns.
        Application.Run(New frmMain)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Both properties are assigned before GetRecentFilesList is called, so the list is
        ' requested with this name and session value already in place.
        RC.Application_Name = "HaloHackerTools"
        RC.Session_ID = 619259
        Dim T As DataTable = RC.GetRecentFilesList
        ' Only the first column of each row is written to the console. If the table is empty, the
        ' loop body never runs and nothing is printed.
        For Each Ro As DataRow In T.Rows
            Console.WriteLine(Ro(0))
        Next
        ' This call comes after InitializeComponent, so any menu controls it touches have already
        ' been created.
        UpdateRecentFilesOnMenu()

        'Add any initialization after the InitializeComponent() call

    End Sub


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only when Dispose is called explicitly; on the finaliser path, managed
        ' objects are left alone. components stays Nothing when no container was created, which is
        ' why it is checked before use.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base form's Dispose is always called, whichever branch ran above, so the window
        ' handle and inherited resources are released either way.
        MyBase.Dispose(disposing)
    End Sub
#End Region

End Class
