Imports Microsoft.Win32

''' <summary>
''' The most recently opened map files, kept per user in the registry under
''' Software\Application_Name\Session_ID, newest first and each path once.
''' </summary>
Public Class RecentFile
    Public Application_Name As String
    Public Session_ID As Integer

    Private Function Paths() As List(Of String)
        Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\" & Application_Name & "\" & Session_ID)
        Paths = New List(Of String)(CType(Key.GetValue("Recent Files", New String() {}), String()))
        Key.Close()
    End Function

    Public Sub SaveItem(ByVal Path As String)
        Dim Files As List(Of String) = Paths()
        Files.Remove(Path)
        Files.Insert(0, Path)
        Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\" & Application_Name & "\" & Session_ID)
        Key.SetValue("Recent Files", Files.ToArray, RegistryValueKind.MultiString)
        Key.Close()
    End Sub

    ''' <summary>One row a file, its path in column 0.</summary>
    Public Function GetRecentFilesList() As DataTable
        Dim Table As New DataTable("Recent Files")
        Table.Columns.Add("Path")
        For Each Path As String In Paths()
            Table.Rows.Add(Path)
        Next
        Return Table
    End Function
End Class
