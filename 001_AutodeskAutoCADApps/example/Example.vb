' Prints the display names of the installed app bundles, one a line.
Module Example
    Sub Main()
        For Each name As String In New PackageExplorer().BuildAppList()
            Console.WriteLine(name)
        Next
    End Sub
End Module
