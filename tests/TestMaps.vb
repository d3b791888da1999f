<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes small maps in the layout that HaloMapStruct.Load reads (Functions), and closes the
''' message boxes that the code under test shows, keeping their texts.
''' </summary>
Public Module TestMaps
    ''' <summary>
    ''' File offset of the index header when no extra data precedes it; tests also patch words
    ''' relative to it.
    ''' </summary>
    Public Const IndexHeader As Integer = &H800

    Public Structure MapTag
        Dim Cls As String
        Dim Name As String
        Dim Meta() As Byte
        Sub New(ByVal cls As String, ByVal name As String, ByVal meta() As Byte)
            Me.Cls = cls : Me.Name = name : Me.Meta = meta
        End Sub
    End Structure

    ''' <summary>
    ''' Bytes from the index header to the first tag entry: 36 for version 5, 20 for 8 and 40 for
    ''' any other.
    ''' </summary>
    Public Function HeaderLength(ByVal version As Byte) As Integer
        Select Case version
            Case 5 : Return 36
            Case 8 : Return 20
            Case Else : Return 40
        End Select
    End Function

    Public Function Ident(ByVal n As Integer) As Integer
        ' The tag written i-th by WriteMap gets Ident(i), so tests name identifiers by write
        ' order.
        Return &HE1740000 + n
    End Function

    Public Function TempFile(ByVal name As String) As String
        ' A new random folder per call keeps fixed names such as gun[weap].meta from clashing
        ' between tests.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hht-tests", Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return IO.Path.Combine(dir, name)
    End Function

    Public Function TempFolder() As String
        Return IO.Path.GetDirectoryName(TempFile("x"))
    End Function

    ''' <summary>Writes the map and returns its Magic.</summary>
    Public Function WriteMap(ByVal path As String, ByVal version As Byte, ByVal ParamArray tags() As MapTag) As Integer
        Return WriteMap(path, version, New Byte() {}, tags)
    End Function

    ''' <summary>The same, with data (a length that is a multiple of 4) between the header and the index.</summary>
    Public Function WriteMap(ByVal path As String, ByVal version As Byte, ByVal before() As Byte, ByVal ParamArray tags() As MapTag) As Integer
        ' This local shadows the module constant: the index header moves past the extra data,
        ' while the data itself is copied to the constant offset 0x800.
        Dim IndexHeader As Integer = TestMaps.IndexHeader + before.Length
        ' Each pointer in the map is file offset plus magic; with no extra data magic is
        ' &H40440000 - &H800 = &H4043F800, putting the index header at address &H40440000.
        Dim magic As Integer = &H40440000 - IndexHeader
        Dim indexOffset As Integer = IndexHeader + HeaderLength(version)
        ' After the 32-byte tag entries come the names, each followed by one zero byte, then the
        ' metas.
        Dim pos As Integer = indexOffset + tags.Length * 32
        Dim nameAt(tags.Length - 1) As Integer, metaAt(tags.Length - 1) As Integer
        For i As Integer = 0 To tags.Length - 1
            nameAt(i) = pos : pos += tags(i).Name.Length + 1
        Next
        For i As Integer = 0 To tags.Length - 1
            ' Rounds pos up to a multiple of 4, e.g. 0x8D9 becomes 0x8DC; a pos already aligned is
            ' kept.
            pos = (pos + 3) And Not 3
            metaAt(i) = pos : pos += tags(i).Meta.Length
        Next
        ' The array starts all zero, which terminates the names and leaves unwritten header fields
        ' at 0.
        Dim data(pos - 1) As Byte
        Text.Encoding.ASCII.GetBytes("daeh").CopyTo(data, 0)
        before.CopyTo(data, TestMaps.IndexHeader)
        ' The header holds the version at 4, the file length at 8 and the index header's offset at
        ' 16.
        data(4) = version
        BitConverter.GetBytes(pos).CopyTo(data, 8)
        BitConverter.GetBytes(IndexHeader).CopyTo(data, 16)
        Text.Encoding.ASCII.GetBytes("testmap").CopyTo(data, 32)
        data(96) = 1
        ' The index header's first word is the first entry's address, indexOffset + magic.
        BitConverter.GetBytes(magic + HeaderLength(version) + IndexHeader).CopyTo(data, IndexHeader)
        BitConverter.GetBytes(Ident(0)).CopyTo(data, IndexHeader + 4)
        BitConverter.GetBytes(tags.Length).CopyTo(data, IndexHeader + 12)
        For i As Integer = 0 To tags.Length - 1
            Dim e As Integer = indexOffset + i * 32
            Dim cls As Byte() = Text.Encoding.ASCII.GetBytes(tags(i).Cls)
            ' Classes are stored byte-reversed, so bitm is written as mtib.
            Array.Reverse(cls)
            cls.CopyTo(data, e)
            ' Bytes 4 to 11, the two parent classes, are left as 0xFF.
            For j As Integer = 4 To 11 : data(e + j) = &HFF : Next
            BitConverter.GetBytes(Ident(i)).CopyTo(data, e + 12)
            BitConverter.GetBytes(nameAt(i) + magic).CopyTo(data, e + 16)
            ' Version 8 maps get an extra &H156000 on each meta pointer.
            BitConverter.GetBytes(metaAt(i) + magic + IIf(version = 8, &H156000, 0)).CopyTo(data, e + 20)
            Text.Encoding.ASCII.GetBytes(tags(i).Name).CopyTo(data, nameAt(i))
            tags(i).Meta.CopyTo(data, metaAt(i))
        Next
        IO.File.WriteAllBytes(path, data)
        Return magic
    End Function

    Public Function LoadMap(ByVal path As String) As HaloMapStruct
        Dim map As New HaloMapStruct
        map.MapFile = path
        map.Load()
        Return map
    End Function

    ''' <summary>
    ''' Overwrites 4 little-endian bytes in place; the file must exist, and a write past its end
    ''' lengthens it.
    ''' </summary>
    Public Sub Poke(ByVal path As String, ByVal offset As Long, ByVal value As Integer)
        Using fs As New IO.FileStream(path, IO.FileMode.Open)
            fs.Seek(offset, 0)
            fs.Write(BitConverter.GetBytes(value), 0, 4)
        End Using
    End Sub

    ''' <summary>A control inside c by its name, private ones included.</summary>
    Public Function Part(ByVal c As Control, ByVal name As String) As Control
        ' Searches all nested controls; Single throws unless exactly one control has the name.
        Return c.Controls.Find(name, True).Single
    End Function

    Public Function Peek(ByVal path As String, ByVal offset As Long) As Integer
        Return BitConverter.ToInt32(IO.File.ReadAllBytes(path), offset)
    End Function
End Module

''' <summary>
''' While alive, answers the dialogs that the code under test shows and keeps the texts of its
''' message boxes in Shown. A message box takes the next DialogResult in Answers, else Answer; a
''' file or folder dialog takes the next String in Answers as its file or folder, and is
''' cancelled when there is none; an input box takes the next String or DialogResult.
''' </summary>
Public Class Boxes
    Implements IDisposable
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread's message loop, which keeps running while a
    ''' modal dialog is open, so it can answer dialogs while the test waits inside PerformClick.
    ''' </summary>
    Private WithEvents Ticker As New Timer With {.Interval = 50}
    Public Shown As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public Answers As New Queue(Of Object)

    Sub New()
        Ticker.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        ' ToList takes a copy because setting DialogResult closes forms and changes OpenForms.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' The dialog forms are recognised by type name and read through non-public members via
            ' reflection.
            If f.GetType.Name = "MessageBoxForm" Then
                Shown.Add(f.GetType.GetProperty("UIAMessage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                ' A message box dequeues only when a DialogResult is at the head, so strings
                ' waiting for later dialogs survive a message box in between.
                f.DialogResult = If(Answers.Count > 0 AndAlso TypeOf Answers.Peek Is DialogResult, Answers.Dequeue, Answer)
            ElseIf f.GetType.Name = "DialogForm" Then
                Dim owner As Object = f.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                If Answers.Count > 0 AndAlso TypeOf Answers.Peek Is String AndAlso TypeOf owner Is FolderBrowserDialog Then
                    owner.SelectedPath = Answers.Dequeue
                    f.DialogResult = DialogResult.OK
                ElseIf Answers.Count > 0 AndAlso TypeOf Answers.Peek Is String Then
                    ' A file dialog gets the name typed into its private combo box and its accept
                    ' button clicked, so the dialog sets its file name through its own accept
                    ' path.
                    CType(Hidden(owner, "fileNameComboBox"), ComboBox).Text = Answers.Dequeue
                    CType(Hidden(owner, "openSaveButton"), Button).PerformClick()
                Else
                    ' A DialogResult at the head also cancels a file dialog, without being
                    ' dequeued.
                    f.DialogResult = DialogResult.Cancel
                End If
            ElseIf f.GetType Is GetType(Form) AndAlso f.Modal AndAlso Answers.Count > 0 Then
                ' Single throws unless the form has exactly one TextBox.
                If TypeOf Answers.Peek Is String Then f.Controls.OfType(Of TextBox).Single.Text = Answers.Dequeue : f.DialogResult = DialogResult.OK Else f.DialogResult = Answers.Dequeue
            End If
        Next
    End Sub

    Private Shared Function Hidden(ByVal dialog As Object, ByVal name As String) As Object
        ' Reads a private field declared on FileDialog from the given dialog.
        Return GetType(FileDialog).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(dialog)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Once disposed, no further dialogs are answered, so the Using block has to enclose the
        ' click that opens them.
        Ticker.Dispose()
    End Sub
End Class

Public Module Bytes
    Public Function Zeros(ByVal n As Integer) As Byte()
        ' n = 0 gives an empty array.
        Dim b(n - 1) As Byte
        Return b
    End Function

    Public Sub PokeBytes(ByVal path As String, ByVal offset As Long, ByVal data() As Byte)
        ' Replaces data.Length bytes at offset in place, like Poke for a whole block.
        Using fs As New IO.FileStream(path, IO.FileMode.Open)
            fs.Seek(offset, 0)
            fs.Write(data, 0, data.Length)
        End Using
    End Sub

    ''' <summary>A writer over a buffer of n zero bytes, for laying out meta at fixed offsets.</summary>
    Public Function Layout(ByVal n As Integer) As IO.BinaryWriter
        ' A MemoryStream over a given array has a fixed size, so a write past n throws instead of
        ' growing; Seek(x, 0) positions from the start.
        Return New IO.BinaryWriter(New IO.MemoryStream(Zeros(n)))
    End Function

    Public Function Done(ByVal w As IO.BinaryWriter) As Byte()
        ' ToArray returns all n bytes, zeros included, whatever the writer's position.
        Return CType(w.BaseStream, IO.MemoryStream).ToArray
    End Function
End Module
