' Menu and list handlers on the main form share the loaded `HaloMap`, the file dialogs and the
' recent-file menu items. They cover registering the program for `.map` files, compressing,
' renaming, filling the bitmap and sound pickers, and rebuilding the File menu from `RC`. Tag
' adding may inject raw data for version 5 maps, then reloads the map with `LoadMap`. The
' `FormatPath` and `FormatRawPath` helpers turn tag filenames into output paths, create the
' folders, and reject tag-derived paths that resolve outside the chosen root.
Imports Microsoft.Win32
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub lstDependencies_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstDependencies.Click
        ' Errors are swallowed, so with no selection (index -1) or an entry lacking " - " the
        ' combos are simply left partly or wholly unchanged.
        On Error Resume Next
        If lstDependencies.Items.Count = 0 Then Exit Sub
        ' Each entry reads "tag - dependency"; the part before " - " selects in SwapTags and the
        ' part after in cmbDependToSwap.
        SwapTags.SelectedIndex = SwapTags.FindStringExact(Split(lstDependencies.Items(lstDependencies.SelectedIndex), " - ")(0))
        cmbDependToSwap.SelectedIndex = cmbDependToSwap.FindStringExact(Split(lstDependencies.Items(lstDependencies.SelectedIndex), " - ")(1))
        ' cmbDependIdents is read as parallel to cmbDependToSwap, so the index is copied rather
        ' than searched.
        cmbDependIdents.SelectedIndex = cmbDependToSwap.SelectedIndex
    End Sub

    Private Sub itmDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itmDefault.Click
        If MsgBox("Are you sure you want to set HHT as your default map editor?", MsgBoxStyle.YesNo, "Map Editor") = MsgBoxResult.Yes Then
            Dim regKey As Microsoft.Win32.RegistryKey
            ' A class key is created with a description, an open command (the exe path followed by
            ' %1 for the clicked file) and the exe's icon 0; `.map` then names that key as its
            ' handler. Writing under ClassesRoot needs enough rights or CreateSubKey throws.
            regKey = Registry.ClassesRoot.CreateSubKey("Halo Hacker Tools")
            Call regKey.SetValue("", "Halo Map File")
            Call regKey.Close()
            regKey = Registry.ClassesRoot.CreateSubKey("Halo Hacker Tools\shell\open\command")
            Call regKey.SetValue("", Application.ExecutablePath & " %1")
            Call regKey.Close()
            regKey = Registry.ClassesRoot.CreateSubKey("Halo Hacker Tools\DefaultIcon")
            Call regKey.SetValue("", Application.ExecutablePath & ",0")
            Call regKey.Close()
            regKey = Registry.ClassesRoot.CreateSubKey(".map")
            Call regKey.SetValue("", "Halo Hacker Tools")
            Call regKey.Close()
            MsgBox("HHT is now your default map editor.")
        End If
    End Sub

    Private Sub itmCompress_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itmCompress.Click
        sfdSave.Filter = "Halo Map Files (*.map)|*.map"
        ' Cancel or an empty name stops here, so CompressMap only ever receives a chosen path.
        If sfdSave.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        If sfdSave.FileName = "" Then Exit Sub
        CompressMap(sfdSave.FileName)
    End Sub

    Private Sub itmInternalName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itmInternalName.Click
        ' An empty MapFile means no map is open.
        If HaloMap.MapFile = "" Then MsgBox("File Not Loaded") : Exit Sub
        Dim mn As New InternalName
        Call mn.LoadMeNow(HaloMap)
        ' The form is stored in the shared HHT_Functions.fmain before being hidden through that
        ' reference.
        HHT_Functions.fmain = Me
        HHT_Functions.fmain.Hide()
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click

    End Sub

    Private Sub DSND_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DSND.SelectedIndexChanged
        Dim I As Integer
        ' Tags are scanned 1 to NOTS; if several share a filename, the last match's Identifier
        ' ends up in slid.
        For I = 1 To HaloMap.NOTS
            If HaloMap.Tags(I).Filename = DSND.Text Then slid.Text = HaloMap.Tags(I).Identifier
        Next
    End Sub

    Private Sub DBMP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DBMP.SelectedIndexChanged
        Dim I As Integer
        For I = 1 To HaloMap.NOTS
            If HaloMap.Tags(I).Filename = DBMP.Text Then blid.Text = HaloMap.Tags(I).Identifier
        Next
    End Sub

    Public Function LoadLoneIDS()
        ' Clearing first keeps repeated loads from duplicating entries.
        DBMP.Items.Clear()
        DSND.Items.Clear()
        Dim I As Integer
        For I = 1 To HaloMap.NOTS
            If HaloMap.Tags(I).TagType1 = "bitm" Then DBMP.Items.Add(HaloMap.Tags(I).Filename)
            If HaloMap.Tags(I).TagType1 = "snd!" Then DSND.Items.Add(HaloMap.Tags(I).Filename)
        Next
        ' Setting index 0 raises the SelectedIndexChanged handlers above, so blid and slid are
        ' filled right after loading.
        DBMP.SelectedIndex = 0
        DSND.SelectedIndex = 0
    End Function

    Private Sub UpdateRecentFilesOnMenu()
        Dim RCT As DataTable = RC.GetRecentFilesList
        MenuSeperator = mnuSep.CloneMenu
        ' The array is resized to the row count; column 0 of each row is the path shown as the
        ' item text.
        ReDim Preserve RecentFiles(RCT.Rows.Count - 1)
        Dim path As String
        Dim I As Integer
        For I = 0 To RCT.Rows.Count - 1
            RecentFiles(I) = New MenuItem
            RecentFiles(I).Index = I
            path = RCT.Rows(I)(0)
            RecentFiles(I).Text = path
        Next
        mnuFile.Index = 0
        ' The menu is rebuilt in a fixed order: Open, Close, separator, recent files, a cloned
        ' separator, Exit.
        mnuFile.MenuItems.Clear()
        mnuFile.MenuItems.AddRange(New MenuItem() {mnuOpen, mnuClose, mnuSep})
        For I = 0 To RecentFiles.Length - 1
            mnuFile.MenuItems.Add(RecentFiles(I))
            ' New MenuItem objects are made on every rebuild, so each handler is attached to a
            ' fresh item.
            AddHandler RecentFiles(I).Click, AddressOf ClickHandler
        Next
        mnuFile.MenuItems.AddRange(New MenuItem() {MenuSeperator, mnuExit})
    End Sub

    Private Sub ClickHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        On Error Resume Next
        ' A click on the form itself is no recent file.
        If Not TypeOf sender Is MenuItem Then Exit Sub
        Dim MI As MenuItem = sender
        ' A vanished file only rebuilds the menu from RC's list; nothing is opened.
        If System.IO.File.Exists(MI.Text) = False Then Call UpdateRecentFilesOnMenu() : Exit Sub
        HaloMap.MapFile = MI.Text
        Call LoadMap(True)
    End Sub

    Private Sub AddTag_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles itmAddTag.Click
        ofdOpen.FileName = ""
        ofdOpen.Filter = "Metadata File (*.meta)|*.meta"
        If ofdOpen.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        If ofdOpen.FileName = "" Then Exit Sub
        Dim toAddTagPath As String = ofdOpen.FileName
        ' After the meta is added, a version 5 map also looks for a folder named like the file
        ' minus its 5-character ".meta", e.g. "C:\t\x[bitm].meta" gives "C:\t\x[bitm]\".
        AddTag(toAddTagPath, False)
        If HaloMap.MapVersion = 5 Then
            If IO.Directory.Exists(toAddTagPath.Remove(Len(toAddTagPath) - 5, 5) & "\") Then
                Dim TagInfo As String
                If InStr(toAddTagPath, "[bitm]") Then
                    If MsgBox("Do you want to inject the raw data?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        BIT = New bitm.Bitmap
                        ' GetInfo on the ".data" companion yields a "|"-separated pair; the second
                        ' field is passed as the first argument of LocateByTagClassAndFilename.
                        TagInfo = GetInfo(toAddTagPath + ".data")
                        Call BIT.SelectBitmap(HaloMap, LocateByTagClassAndFilename(Split(TagInfo, "|")(1), Split(TagInfo, "|")(0)))
                        Call BIT.InjectData(toAddTagPath.Remove(Len(toAddTagPath) - 5, 5) & "\")
                        BIT = Nothing
                        ' Each injection reloads with False, and the map is reloaded again with
                        ' True at the end whether or not anything was injected.
                        Call LoadMap(False)
                    End If
                ElseIf InStr(toAddTagPath, "[snd!]") Then
                    If MsgBox("Do you want to inject the raw data?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        SND = New _snd.Sound
                        TagInfo = GetInfo(toAddTagPath + ".data")
                        Call SND.SelectSound(HaloMap, LocateByTagClassAndFilename(Split(TagInfo, "|")(1), Split(TagInfo, "|")(0)))
                        Call SND.InjectData(toAddTagPath.Remove(Len(toAddTagPath) - 5, 5) & "\")
                        SND = Nothing
                        Call LoadMap(False)
                    End If
                ElseIf InStr(toAddTagPath, "[mode]") Then
                    If MsgBox("Do you want to inject the raw data?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        MDL = New RawMode.Model
                        TagInfo = GetInfo(toAddTagPath + ".data")
                        Call MDL.AddModel(toAddTagPath, HaloMap, LocateByTagClassAndFilename(Split(TagInfo, "|")(1), Split(TagInfo, "|")(0)))
                        MDL = Nothing
                        Call LoadMap(False)
                    End If
                End If
            End If
        End If
        Call LoadMap(True)
        MsgBox("Done Adding Tag.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Tag Adder")
    End Sub

    Function FormatPath(ByVal Path, ByVal TagNumber) As String
        Dim GetPath As String()
        Dim FolderName As String
        Dim I As Integer
        ' All filename parts but the last become folders. Example: Path "C:\out", filename
        ' "a\b\c", type "bitm" gives "C:\out\a\b" and then "C:\out\a\b\c[bitm].meta".
        GetPath = Split(HaloMap.Tags(CInt(TagNumber)).Filename, "\")
        For I = LBound(GetPath) To UBound(GetPath) - 1
            FolderName = FolderName & "\" & GetPath(I)
        Next
        FormatPath = Replace(Path & "\" & FolderName, "\\", "\")
        If Not IsInsideFolder(CStr(Path), FormatPath) Then Throw New IOException("Tag path is outside the output folder: " & HaloMap.Tags(CInt(TagNumber)).Filename)
        If Not Directory.Exists(FormatPath) Then MkDir(FormatPath)
        FormatPath = FormatPath & "\" & GetPath(UBound(GetPath)) & "[" & HaloMap.Tags(CInt(TagNumber)).TagType1 & "].meta"
        FormatPath = Replace(FormatPath, "\\", "\")
        If Not IsInsideFolder(CStr(Path), FormatPath) Then Throw New IOException("Tag path is outside the output folder: " & HaloMap.Tags(CInt(TagNumber)).Filename)
    End Function
    Private Function IsInsideFolder(ByVal Folder As String, ByVal Target As String) As Boolean
        ' Both paths are made absolute and end with a separator, so "C:\out" does not match
        ' "C:\output" and a target equal to the root counts as inside; case is ignored.
        Dim root As String = IO.Path.GetFullPath(Replace(Folder & "\", "\\", "\").Replace("\", IO.Path.DirectorySeparatorChar))
        If Not root.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then root = root & IO.Path.DirectorySeparatorChar
        Dim full As String = IO.Path.GetFullPath(Target.Replace("\", IO.Path.DirectorySeparatorChar))
        If Not full.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then full = full & IO.Path.DirectorySeparatorChar
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
    Function FormatPath(ByVal Path) As String
        Dim GetPath As String()
        Dim FolderName As String
        Dim I As Integer
        ' "/" is treated like "\". Example: "a/b/c.meta" gives FolderName "\a\b", then "a\b\"
        ' after the leading separator is removed; unlike the other overload there is no
        ' containment check.
        GetPath = Split(Replace(Path, "/", "\"), "\")
        For I = LBound(GetPath) To UBound(GetPath) - 1
            FolderName = FolderName & "\" & GetPath(I)
        Next
        FolderName = FolderName.Remove(0, 1)
        FormatPath = Replace(FolderName & "\", "\\", "\")
        If Not Directory.Exists(FormatPath) Then MkDir(FormatPath)
    End Function
    Function FormatRawPath(ByVal Path, ByVal TagNumber) As String
        ' The folder is the tag filename plus "[type]", with "mod2" written as "mode" so the
        ' "[mode]" branch of AddTag_Click matches it. Example: "C:\out" and "m\x" of type "mod2"
        ' give "C:\out\m\x[mode]".
        FormatRawPath = Replace(Path & "\" & HaloMap.Tags(CInt(TagNumber)).Filename & "[" & HaloMap.Tags(CInt(TagNumber)).TagType1.Replace("mod2", "mode") & "]", "\\", "\")
        If Not IsInsideFolder(CStr(Path), FormatRawPath) Then Throw New IOException("Tag path is outside the output folder: " & HaloMap.Tags(CInt(TagNumber)).Filename)
        If Not Directory.Exists(FormatRawPath) Then MkDir(FormatRawPath)
    End Function
    Function FormatRawPath2(ByVal Path As String, ByVal TagNumber As Integer)
        ' The last 5 characters, ".meta", are cut off to get the raw folder; the "mod2"
        ' replacement applies to the whole path string.
        FormatRawPath2 = Replace(Path.Remove(Len(Path) - 5, 5), "\\", "\").Replace("mod2", "mode")
        If Not Directory.Exists(FormatRawPath2) Then MkDir(FormatRawPath2)
    End Function
End Class
