' Lets the user replace a map's internal name by picking its display name from a fixed list.
' LoadMeNow shows the form, keeps the map and fills two parallel lists: RealName gets display
' names and Internal gets the matching internal names, so equal indexes name the same map. Picking
' in RealName moves Internal to the same index. Set Name hands Internal's text to Writepad for the
' map's file. Closing the form by any route gives the kept map back to the main form through
' fmain.LoadMeNow.
Option Strict Off
Option Explicit On 

Imports HHT.Functions.Functions

#Region "Everything But the Map Form"
Public Class InternalName

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The map passed to LoadMeNow; its MapFile is what Set Name writes to, and the whole value is
    ''' handed back on close.
    ''' </summary>
    Dim HaloMap As Functions.Functions.HaloMapStruct
    Public Function LoadMeNow(ByVal HaloMap As Functions.Functions.HaloMapStruct)
        Me.Show()
        Me.HaloMap = HaloMap
        Me.Label2.Text = "Current Internal Name: " & HaloMap.DefineMapName(HaloMap.MapName)
        ' Each line adds one pair to both lists, so the two Add calls must stay matched: adding to
        ' only one list shifts every later pair, and Set Name would then write the wrong internal
        ' name.
        Me.RealName.Items.Add("Assault on the Control Room") : Me.Internal.Items.Add("b40")
        Me.RealName.Items.Add("Battle Creek") : Me.Internal.Items.Add("beavercreek")
        Me.RealName.Items.Add("Blood Gulch") : Me.Internal.Items.Add("bloodgulch")
        Me.RealName.Items.Add("Boarding Action") : Me.Internal.Items.Add("boardingaction")
        Me.RealName.Items.Add("Pillar of Autumn") : Me.Internal.Items.Add("a10")
        Me.RealName.Items.Add("Halo") : Me.Internal.Items.Add("a30")
        Me.RealName.Items.Add("Truth and Reconciliation") : Me.Internal.Items.Add("a50")
        Me.RealName.Items.Add("Silent Cartographer") : Me.Internal.Items.Add("b30")
        Me.RealName.Items.Add("Chill Out") : Me.Internal.Items.Add("chillout")
        Me.RealName.Items.Add("Chiron TL34") : Me.Internal.Items.Add("putput")
        Me.RealName.Items.Add("Damnation") : Me.Internal.Items.Add("damnation")
        Me.RealName.Items.Add("Danger Canyon") : Me.Internal.Items.Add("dangercanyon")
        Me.RealName.Items.Add("Death Island") : Me.Internal.Items.Add("deathisland")
        Me.RealName.Items.Add("Derelict") : Me.Internal.Items.Add("carousel")
        Me.RealName.Items.Add("Gephyrophobia") : Me.Internal.Items.Add("gephyrophobia")
        Me.RealName.Items.Add("Guilty Spark") : Me.Internal.Items.Add("c10")
        Me.RealName.Items.Add("Hang 'em High") : Me.Internal.Items.Add("hangemhigh")
        Me.RealName.Items.Add("Ice Fields") : Me.Internal.Items.Add("icefields")
        Me.RealName.Items.Add("Infinity") : Me.Internal.Items.Add("infinity")
        Me.RealName.Items.Add("Keyes") : Me.Internal.Items.Add("d20")
        Me.RealName.Items.Add("Library") : Me.Internal.Items.Add("c20")
        Me.RealName.Items.Add("Longest") : Me.Internal.Items.Add("longest")
        Me.RealName.Items.Add("Prisoner") : Me.Internal.Items.Add("prisoner")
        Me.RealName.Items.Add("Rat Race") : Me.Internal.Items.Add("ratrace")
        Me.RealName.Items.Add("Sidewinder") : Me.Internal.Items.Add("sidewinder")
        Me.RealName.Items.Add("Timberland") : Me.Internal.Items.Add("timberland")
        Me.RealName.Items.Add("The Maw") : Me.Internal.Items.Add("d40")
        Me.RealName.Items.Add("Two Betrayals") : Me.Internal.Items.Add("c40")
        Me.RealName.Items.Add("User Interface") : Me.Internal.Items.Add("ui")
        Me.RealName.Items.Add("Wizard") : Me.Internal.Items.Add("wizard")
        ' FindStringExact ignores case and returns -1 when nothing matches, which leaves both
        ' lists unselected. RealName reuses the index found in Internal because the lists are
        ' parallel; e.g. a map named d20 selects index 19 in both, showing Keyes.
        Me.Internal.SelectedIndex = Me.Internal.FindStringExact(HaloMap.MapName)
        Me.RealName.SelectedIndex = Me.Internal.FindStringExact(HaloMap.MapName)
    End Function

    Private Sub RealName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RealName.SelectedIndexChanged
        ' Keeps Internal on the same pair as RealName; a cleared RealName (-1) clears Internal
        ' too.
        Me.Internal.SelectedIndex = Me.RealName.SelectedIndex
    End Sub

    Private Sub btnSetName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetName.Click
        Dim strName As String
        ' Internal is hidden and is driven only by RealName. Its text is empty if nothing was
        ' chosen, and then the map keeps its name.
        strName = Me.Internal.Text

        If strName <> "" Then HHT_Functions.Writepad(32, strName, HaloMap.MapFile)
        Me.Close()
    End Sub

    Private Sub InternalName_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Runs however the form closes, including after Set Name, so the main form is reloaded
        ' with the map whether or not a name was written.
        HHT_Functions.fmain.LoadMeNow(HaloMap)
    End Sub
End Class
#End Region
