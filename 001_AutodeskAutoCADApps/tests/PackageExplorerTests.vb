Imports System.IO
Imports Xunit

Public Class PackageExplorerTests

    ''' <summary>
    ''' Creates a .bundle folder under the root's Autodesk\ApplicationPlugins. The product text goes
    ''' in verbatim after the Name attribute, so it must carry its own leading space. Passing
    ''' Nothing skips writing PackageContents.xml.
    ''' </summary>
    Private Shared Function MakeBundle(root As String, name As String, product As String) As String
        Dim bundle As String = Path.Combine(root, "Autodesk", "ApplicationPlugins", name & ".bundle")
        Directory.CreateDirectory(bundle)
        If product IsNot Nothing Then
            File.WriteAllText(Path.Combine(bundle, "PackageContents.xml"),
                "<ApplicationPackage Name=""" & name & """" & product & "><Components/></ApplicationPackage>")
        End If
        Return bundle
    End Function

    ''' <summary>
    ''' Deletes a folder only when it has no entries, so folders that already held other content
    ''' survive cleanup.
    ''' </summary>
    Private Shared Sub DeleteIfEmpty(folder As String)
        If Directory.Exists(folder) AndAlso Directory.GetFileSystemEntries(folder).Length = 0 Then Directory.Delete(folder)
    End Sub

    <Fact>
    Public Sub ListsBundlesForAutoCADPerUserFirst()
        Dim user As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim common As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' The GUID suffix lets the test pick out its own bundles among any already installed ones
        ' and keeps reruns from colliding.
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim made As String() = {
            MakeBundle(common, "AllUsers" & tag, " AutodeskProduct=""AutoCAD"""),
            MakeBundle(user, "PerUser" & tag, ""),
            MakeBundle(user, "Empty" & tag, " AutodeskProduct="""""),
            MakeBundle(user, "Revit" & tag, " AutodeskProduct=""Revit"""),
            MakeBundle(user, "NoManifest" & tag, Nothing)}
        Try
            Dim names As ArrayList = New PackageExplorer().BuildAppList()
            Dim ours As New List(Of String)
            For Each name As String In names
                If name.EndsWith(tag) Then ours.Add(name)
            Next
            ' The single all-users bundle must come after every per-user one. Only that position
            ' is checked, so the rest are sorted before comparing.
            Assert.Equal("AllUsers" & tag, ours(ours.Count - 1))
            ours.RemoveAt(ours.Count - 1)
            ours.Sort()
            ' A missing or empty AutodeskProduct still counts, while the Revit bundle and the one
            ' without a manifest must be absent.
            Assert.Equal({"Empty" & tag, "PerUser" & tag}, ours)
        Finally
            For Each bundle As String In made
                Directory.Delete(bundle, True)
            Next
            ' ApplicationPlugins is tried before its parent Autodesk folder, because the parent is
            ' not empty while the child remains.
            For Each root As String In {user, common}
                DeleteIfEmpty(Path.Combine(root, "Autodesk", "ApplicationPlugins"))
                DeleteIfEmpty(Path.Combine(root, "Autodesk"))
            Next
        End Try
    End Sub

End Class
