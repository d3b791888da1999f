' Handles the main form's menu items and buttons for one loaded map: saving and injecting tag
' meta, renaming a tag, resizing the map, extracting tags, jumping to or nulling out a dependency,
' finding tags no root reaches, and renaming tags. Handlers that read or write the map open
' HaloMap.MapFile on their own stream and close it when done, and several that change tags or size
' call LoadMap afterwards to refresh the tree and lists. The selected tag comes from TagInfo, and
' the dependency handlers need lstDependencies and lstDependInfo to hold entries for the same
' dependency at the same index. FindLones and BeginFind walk dependencies from the matg, scnr and
' soul tags and save the tags whose keys that walk never reaches.
Option Strict Off
Option Explicit On 
Imports HHT.Functions.Functions
Imports HHT.HHT_Functions
Imports HHT.ModeLib
Imports HHT.RawMode
Imports HHT.sndLib
Imports HHT.BitmLib
Imports System.IO
Imports System.Math
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '************************************************
    '*
    '* Clicking Below This Point
    '*
    '************************************************


    
    Private Sub itmOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmOptions.Click
        Dim frm As New Options
        frm.Show()
        ' Show does not wait, so clearing the local reference leaves the Options form open on its
        ' own.
        frm = Nothing
    End Sub
    ''' <summary>
    ''' Saves the selected tag's meta: to a file named as SaveMeta names them, or, with Recursive
    ''' checked, with every dependency and the raw data under a folder.
    ''' </summary>
    Private Sub btnSaveMeta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMeta.Click
        Dim Target As String
        If chkRecursive.Checked Then
            If FBD.ShowDialog = DialogResult.Cancel Then Exit Sub
            Target = FBD.SelectedPath
        Else
            sfdSave.Filter = "Metadata File (*.meta)|*.meta"
            ' The default name is the last backslash segment of the tag's file name plus its first
            ' type in brackets, e.g. weapons\pistol\pistol of type weap gives pistol[weap].meta.
            sfdSave.FileName = Split(TagInfo.Filename, "\")(UBound(Split(TagInfo.Filename, "\"))) & "[" & TagInfo.TagType1 & "].meta"
            If sfdSave.ShowDialog = DialogResult.Cancel Then Exit Sub
            Target = sfdSave.FileName
        End If
        Dim BR As New BinaryReader(New FileStream(HaloMap.MapFile, FileMode.Open))
        SaveMeta(TagInfo.TagNumber, Target, BR, chkRecursive.Checked)
        BR.Close()
    End Sub

    ''' <summary>
    ''' Puts a saved meta back in place of the selected tag's and fixes its reflexives; with Recursive
    ''' checked it opens the recursive injector, which hands the map back when it closes.
    ''' </summary>
    Private Sub btnInjectMeta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInjectMeta.Click
        If chkRecursive.Checked Then
            Dim inj As New Injector
            Call inj.LoadMeNow(HaloMap)
            ' The main form is kept in fmain, the same shared field InternalName's Closing handler
            ' uses to reload the map, and is hidden while the injector is open.
            HHT_Functions.fmain = Me
            HHT_Functions.fmain.Hide()
            Exit Sub
        End If
        ofdOpen.FileName = ""
        ofdOpen.Filter = "Metadata File (*.meta)|*.meta"
        If ofdOpen.ShowDialog() = DialogResult.Cancel Then Exit Sub
        If ofdOpen.FileName = "" Then Exit Sub
        If InjectMeta(ofdOpen.FileName) Then
            ' Dependencies are read from the file named as the meta plus .data, the same pairing
            ' BeginFind writes as UI Tags[tagc].meta and .meta.data.
            FixReflexives(ofdOpen.FileName & ".data")
            LoadMap(False)
            MsgBox("Injecting Meta Done.")
        End If
    End Sub

    ''' <summary>
    ''' Writes the three types and the file name of the selected tag, the name in place and never
    ''' longer, then reloads the map and selects the tag again.
    ''' </summary>
    Private Sub btnSaveChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveChanges.Click
        Dim Tag As Integer = TagInfo.TagNumber
        SetTagType1(Tag, comT1.Text)
        SetTagType2(Tag, comT2.Text)
        SetTagType3(Tag, comT3.Text)
        SetFilename(Tag, txtFilename.Text, Len(txtFilename.Text), Len(HaloMap.Tags(Tag).Filename))
        LoadMap(True)
        ' LoadMap rebuilt the tree, so the tag is found again by number: top nodes group tags and
        ' each child's Tag holds a tag number. Only two levels are searched, and if several
        ' children match, the last one stays selected.
        For Each TN As TreeNode In trwTags.Nodes
            For Each Child As TreeNode In TN.Nodes
                If Child.Tag = Tag Then trwTags.SelectedNode = Child
            Next
        Next
    End Sub

    ''' <summary>
    ''' Asks for the map's new size in megabytes, proposing the present one; an empty or non-numeric
    ''' answer changes nothing.
    ''' </summary>
    Private Sub itmAdjust_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmAdjust.Click
        If HaloMap.MapFile = "" Then MsgBox("File Not Loaded") : Exit Sub
        ' The proposed size is the file length in megabytes rounded to two places, e.g. 19,398,656
        ' bytes / 1,048,576 = 18.5.
        Dim Size As String = InputBox("New size of the map in megabytes:", "Adjust Map Size", Round(FileLen(HaloMap.MapFile) / 1048576, 2))
        ' Cancel returns an empty string, which IsNumeric rejects like any other text, so only a
        ' number reaches AdjustSize.
        If Not IsNumeric(Size) Then Exit Sub
        AdjustSize(Size)
        LoadMap(True)
    End Sub

    ''' <summary>
    ''' Saves every tag of the map under a folder, as Save Meta does with Recursive checked.
    ''' </summary>
    Private Sub itmBE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmBE.Click
        If HaloMap.MapFile = "" Then MsgBox("File Not Loaded") : Exit Sub
        If FBD.ShowDialog = DialogResult.Cancel Then Exit Sub
        Dim BR As New BinaryReader(New FileStream(HaloMap.MapFile, FileMode.Open))
        ' Tag numbers run from 1 to NOTS here, as in the other loops over HaloMap.Tags in this
        ' class; DoEvents keeps the window painting during a long extraction.
        For Tag As Integer = 1 To HaloMap.NOTS
            SaveMeta(Tag, FBD.SelectedPath, BR, True)
            Application.DoEvents()
        Next
        BR.Close()
        MsgBox("Done Extracting Tags.")
    End Sub

    Private Sub itmRebuild_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmRebuild.Click
        If HaloMap.MapFile = "" Then MsgBox("File Not Loaded") : Exit Sub
        StartRecursive()
    End Sub

    Private Sub itmGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmGoto.Click
        Dim iTag As Integer
        Dim sTagType As String
        Dim sTagName As String

        If lstDependencies.SelectedItems.Count = 0 Then
            MsgBox("No item is currently selected.")
        ElseIf lstDependencies.SelectedItems.Count > 1 Then
            MsgBox("This Function only works when you have one item selected.")
        ElseIf lstDependencies.SelectedItems.Count = 1 Then
            ' Entries read as type - name: the type is the text before the first space and the
            ' name the text after the first " - ", e.g. bitm - ui\shell\cursor gives bitm and
            ' ui\shell\cursor.
            sTagType = lstDependencies.SelectedItem
            sTagName = lstDependencies.SelectedItem

            sTagType = sTagType.Split(" "c)(0)
            sTagName = Split(sTagName, " - ")(1)


            ' Top-level nodes carry their type in Tag and children carry the tag's name as Text;
            ' the matching type node is expanded, and the loop keeps going, so a later match wins.
            For iTag = 0 To trwTags.GetNodeCount(False) - 1
                If trwTags.Nodes(iTag).Tag = sTagType Then
                    Dim iDependency As Integer
                    trwTags.Nodes(iTag).Expand()
                    For iDependency = 0 To trwTags.Nodes(iTag).GetNodeCount(False) - 1
                        If trwTags.Nodes(iTag).Nodes(iDependency).Text = sTagName Then
                            trwTags.SelectedNode = trwTags.Nodes(iTag).Nodes(iDependency)

                        End If
                    Next
                End If
            Next
        End If
    End Sub
    Private Sub itmNullOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmNullOut.Click
        'This will NULL out dependencies that are selected

        Dim bw As BinaryWriter
        Dim fs As New FileStream(HaloMap.MapFile, FileMode.Open)
        bw = New BinaryWriter(fs)

        Dim iItems As Integer
        ' lstDependInfo is read with the same index, so the two lists must stay in step.
        For iItems = 0 To lstDependencies.Items.Count - 1
            If lstDependencies.GetSelected(iItems) = True Then
                Dim iDepend As Integer
                iDepend = iItems

                System.Windows.Forms.Application.DoEvents()

                Dim iBadDepend As Integer
                iBadDepend = -1

                ' Field 0 of the info entry is the dependency's file offset in decimal, as Val
                ' reads it; -1 is written as a 4-byte integer there and again 8 bytes earlier.
                bw.BaseStream.Seek(Val(Split(lstDependInfo.Items(iDepend), "|")(0)), SeekOrigin.Begin)
                bw.Write(iBadDepend)
                bw.BaseStream.Seek(Val(Split(lstDependInfo.Items(iDepend), "|")(0)) - 8, SeekOrigin.Begin)
                bw.Write(iBadDepend)
                ' Fields 2 and 3 are replaced so the list matches the file: Hex(-1) is FFFFFFFF
                ' and the last field reads -1. Field 1 is kept, and any field after the fourth is
                ' dropped.
                lstDependInfo.Items(iDepend) = Split(lstDependInfo.Items(iDepend), "|")(0) & "|" & Split(lstDependInfo.Items(iDepend), "|")(1) & "|" & Hex(-1) & "|" & "-1"

                'Finaly Do the damn nulling
                lstDependencies.Items(iDepend) = Split(lstDependencies.Items(iDepend), " - ")(0) & " - " & "Nulled Out"

            End If
        Next
        bw.Close()
        fs.Close()
        bw = Nothing : fs = Nothing
        MsgBox("Swapping dependencies done!")

    End Sub
    Private Sub lstDependencies_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstDependencies.MouseDown
    End Sub
    ''' <summary>
    ''' Walks tag intID's meta as 32-bit values and adds a type|filename key to Tag2 for each tag it
    ''' depends on, recursing into each new one; Tag2 is both the result and the visited set, and BR
    ''' must be open on the map file.
    ''' </summary>
    Function FindLones(ByVal intID As Integer, ByVal BR As BinaryReader, ByRef Tag2 As ArrayList)
        'No reason to hack something if it does not have meta
        If HaloMap.Tags(intID).MetaSize < 0 Then Exit Function
        'Get the meta
        Dim strMeta() As String
        GetInts(HaloMap.Tags(intID).MetaOffset, HaloMap.Tags(intID).MetaSize / 4, strMeta, BR)
        Dim iMeta As Integer
        For iMeta = 0 To strMeta.Length - 1
            'Decode the dependency ID
            Dim iDependID As Integer
            iDependID = strMeta(iMeta)
            'Check to make sure it's not the self pointer or something...
            If iDependID <> 0 And iDependID <> -1 And iDependID <> -892679478 Then
                If Not IsOffset(iDependID) Then
                    If IsID(strMeta(iMeta)) Then
                        Dim intClass As Integer
                        Dim idDependID As Long = strMeta(iMeta)
                        ' The class is read three values before the ID, e.g. an ID at index 7
                        ' takes its class from index 4; IDs among the first three values get class
                        ' 0.
                        intClass = If(iMeta >= 3, strMeta(iMeta - 3), 0)
                        If IsTag(IntToString(intClass)) Then

                            ' Dependencies inside snd! tags, and tags already in Tag2, are neither
                            ' added nor followed, so two tags that depend on each other end the
                            ' search.
                            If Not HaloMap.Tags(intID).TagType1 = "snd!" AndAlso Not Tag2.Contains(HaloMap.Tags(LocateByID(idDependID)).TagType1 & "|" & HaloMap.Tags(LocateByID(idDependID)).Filename) Then


                                Debug.WriteLine(HaloMap.Tags(LocateByID(idDependID)).TagType1 & "|" & HaloMap.Tags(LocateByID(idDependID)).Filename)
                                Tag2.Add(HaloMap.Tags(LocateByID(idDependID)).TagType1 & "|" & HaloMap.Tags(LocateByID(idDependID)).Filename)
                                ' Each found dependency is searched recursively.
                                FindLones(LocateByID(idDependID), BR, Tag2)
                            End If
                        End If
                    End If
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
        Next
        strMeta = Nothing
    End Function

    Sub BeginFind(ByVal DirPath As String)
        ' The With list starts with every tag's type|filename key; once the keys reached from a
        ' root are removed, what remains are the unreached tags.
        With New ArrayList
            Dim uiTag As Integer
            Dim brReader As BinaryReader, bwReader As BinaryWriter
            Dim Tag2 As New ArrayList
            Dim fs As New System.IO.FileStream(HaloMap.MapFile, FileMode.Open)
            brReader = New BinaryReader(fs)

            ' Each root's own key goes into Tag2 before its walk, so roots are removed below and
            ' never counted as unreached.
            For uiTag = 1 To HaloMap.NOTS
                'Start a new search with everyhtign!
                If HaloMap.Tags(uiTag).TagType1 = "matg" Or _
                HaloMap.Tags(uiTag).TagType1 = "scnr" Or _
                HaloMap.Tags(uiTag).TagType1 = "soul" Then
                    'items added here cannot be added later! All of them will be added next...
                    Tag2.Add(HaloMap.Tags(uiTag).TagType1 & "|" & HaloMap.Tags(uiTag).Filename)
                    Me.FindLones(uiTag, brReader, Tag2)
                End If

            Next
            'Get all the tags that are root tags
            For uiTag = 1 To HaloMap.NOTS
                .Add(HaloMap.Tags(uiTag).TagType1 & "|" & HaloMap.Tags(uiTag).Filename)
            Next

            Dim sgFill As Integer
            For sgFill = 0 To Tag2.Count - 1
                ' ArrayList.Remove drops only the first equal entry, so a key shared by two tags
                ' leaves one copy in the list.
                If .Contains(Tag2(sgFill)) Then
                    .Remove(Tag2(sgFill))

                End If

                System.Windows.Forms.Application.DoEvents()
            Next

            For sgFill = 0 To .Count - 1
                Debug.WriteLine("Found: " & .Item(sgFill))
            Next
            Tag2 = Nothing

            For sgFill = 0 To .Count - 1
                ' Each remaining tag is found again from its type and file name, then saved with
                ' its dependencies using the reader still open from the walk.
                Me.SaveMeta(Me.LocateByTagClassAndFilename(Split(.Item(sgFill), "|")(0), Split(.Item(sgFill), "|")(1)), DirPath, brReader, True)
            Next
            brReader.Close()


            'Create the Map file
            Dim bwrite As StreamWriter
            ' Replace collapses the doubled separator, e.g. C:\FoundTags\ plus \UI
            ' Tags[tagc].meta.data gives C:\FoundTags\UI Tags[tagc].meta.data.
            bwrite = New System.IO.StreamWriter((DirPath & "\UI Tags[tagc].meta.data").Replace("\\", "\")) : bwrite.NewLine = vbCrLf
            bwrite.WriteLine("Filename|ui\other\root tags\")
            bwrite.WriteLine("Tags|tagcnullnull")
            Dim i2 As Integer
            For i2 = 0 To .Count - 1
                ' Each unreached tag becomes one Dependency line, with the file name before the
                ' type, the reverse of the key's order.
                bwrite.WriteLine("Dependency|8|" & Split(.Item(i2), "|")(1) & "|" & Split(.Item(i2), "|")(0))
            Next
            bwrite.Close()

            ' Create the meta file
            bwReader = New BinaryWriter(New FileStream((DirPath & "\UI Tags[tagc].meta").Replace("\\", "\"), FileMode.Create))
            ' The matching .meta holds just three 4-byte integers, 1, 2 and 3, twelve bytes in
            ' all.
            bwReader.Write(1)
            bwReader.Write(2)
            bwReader.Write(3)
            bwReader.Close()

            brReader.Close()
            Debug.WriteLine("Done: Found " & .Count & " Items that Are Root Tags")
        End With
    End Sub
    Private Sub itmFindLones_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmFindLones.Click
        BeginFind("C:\FoundTags\")
    End Sub
    Private Sub itmFixNames_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles itmFixNames.Click
        Dim buff As New BinaryWriter(New FileStream(HaloMap.MapFile, FileMode.Open))
        Dim bHasWrote As Boolean = False
        For sgFill As Integer = 1 To HaloMap.NOTS
            ' Every tag whose file name equals tag 1's, tag 1 included, gets a new name ending in
            ' its own number.
            If HaloMap.Tags(sgFill).Filename = HaloMap.Tags(1).Filename Then
                'Write to the first occurance
                If Not bHasWrote Then buff.BaseStream.Position = HaloMap.Tags(sgFill).FileOffset
                HaloMap.Tags(sgFill).FileOffset = buff.BaseStream.Position()
                buff.Write(("levels\test\" & HaloMap.MapName.Replace(Chr(0), "") & "\" & sgFill).ToCharArray)
                buff.Write(CByte(0))

                bHasWrote = True
            End If
        Next

        For sgFill As Integer = 1 To HaloMap.NOTS
            Dim lOffset As Integer
            ' Index entries are 32 bytes each from IndexOffset, with the name pointer 16 bytes in,
            ' so tag 3's pointer is at IndexOffset + 80.
            buff.BaseStream.Position = HaloMap.IndexOffset + ((sgFill - 1) * 32) + 16

            ' The pointer stored is the file offset plus Magic, and it is rewritten for every tag,
            ' not only the renamed ones.
            lOffset = HaloMap.Tags(sgFill).FileOffset + HaloMap.Magic
            buff.Write(lOffset)
        Next
        buff.Close()
    End Sub

    Public Structure SubStruct
        Dim First As Reflexive
        Dim SubObject() As Packet
    End Structure
    Public Structure Packet
        Dim Vertice As Reflexive
        Dim NextVertice As Reflexive ' The Next one
        Dim Indice As Reflexive
        Dim NextIndice As Integer

    End Structure
    ''' <summary>
    ''' A count and an offset, two 4-byte integers in that order.
    ''' </summary>
    Public Structure Reflexive
        Dim Count As Integer
        Dim Offset As Integer
    End Structure

End Class
