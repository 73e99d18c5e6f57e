' Collects the names of AutoCAD plug-in bundles installed for the current user and for the
' machine. BuildAppList first gathers the "*.bundle" folders from the per-user ApplicationPlugins
' directory and then from the machine-wide one. It reads the first ApplicationPackage element of
' each bundle's PackageContents.xml and keeps its Name when the AutodeskProduct attribute is
' empty, absent or "AutoCAD", so user bundles come first in the list.
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Xml

Public Class PackageExplorer

    Function BuildAppList() As ArrayList

        ' The array starts with zero length (upper bound -1), so the growth arithmetic below works
        ' even when neither folder exists; for example, 0 existing plus 3 user bundles gives
        ' bounds 0 To 2.
        Dim AppBundles(-1) As String
        Dim strDirPath As String

        strDirPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Autodesk\ApplicationPlugins"
        If Directory.Exists(strDirPath) Then
            Dim StartLen As Integer
            Dim UserAppBundles() As String
            UserAppBundles = Directory.GetDirectories(strDirPath, "*.bundle")
            StartLen = AppBundles.Length
            ' Preserve keeps the user bundles already gathered, and CopyTo at StartLen then
            ' appends the new folders after them.
            ReDim Preserve AppBundles(0 To AppBundles.Length + UserAppBundles.Length - 1)
            UserAppBundles.CopyTo(AppBundles, StartLen)
        End If

        strDirPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Autodesk\ApplicationPlugins"
        If Directory.Exists(strDirPath) Then
            Dim StartLen As Integer
            Dim MachineAppBundles() As String
            MachineAppBundles = Directory.GetDirectories(strDirPath, "*.bundle")
            StartLen = AppBundles.Length
            ReDim Preserve AppBundles(0 To AppBundles.Length + MachineAppBundles.Length - 1)
            MachineAppBundles.CopyTo(AppBundles, StartLen)
        End If

        Dim AppList As New ArrayList(AppBundles.Length)

        Dim strLang As String
        strLang = Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName
        Dim txtinfo As TextInfo

        txtinfo = New CultureInfo("en-US").TextInfo
        ' For an English UI the three-letter code "ENU" becomes "enu" and then "Enu", which gives
        ' the attribute name "NameEnu".
        strLang = txtinfo.ToTitleCase(strLang.ToLower)

        For Each AppBundle As String In AppBundles


            Dim xmlPath As String
            xmlPath = AppBundle & "\PackageContents.xml"

            If File.Exists(xmlPath) Then

                Dim appDisplayName As String = ""
                Dim appDisplayLang As String = ""
                Dim strProduct As String = ""
                Dim bIsFound As Boolean = False

                ' ReadWrite sharing lets the file be read even while another process holds it open
                ' for writing.
                Dim fsXml As FileStream = New FileStream(xmlPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim xmlReader As XmlTextReader = New XmlTextReader(fsXml)
                xmlReader.XmlResolver = Nothing
                Try
                    While (xmlReader.Read())

                        If xmlReader.NodeType = XmlNodeType.Element And xmlReader.Name = "ApplicationPackage" Then
                            appDisplayName = xmlReader.GetAttribute("Name")
                            appDisplayLang = xmlReader.GetAttribute("Name" & strLang)
                            strProduct = xmlReader.GetAttribute("AutodeskProduct")
                            '<ApplicationPackage SchemaVersion="1.0" ProductType="Application" Name="..." AppVersion="15.0" AutodeskProduct="AutoCAD">
                            bIsFound = True
                        End If
                        'if you got the goods, then move on with life
                        If bIsFound Then Exit While
                    End While
                Finally
                    ' The Finally block closes the reader and the stream even when malformed XML
                    ' throws, but the exception still leaves BuildAppList and ends the scan.
                    xmlReader.Close()
                    xmlReader = Nothing
                    fsXml.Close()
                    fsXml = Nothing
                End Try

                If bIsFound Then

                    ' A missing attribute makes GetAttribute return Nothing, which Visual Basic's
                    ' = treats as equal to "", so such bundles are kept.
                    If strProduct = "" Or strProduct = "AutoCAD" Then

                        AppList.Add(appDisplayName)

                    End If

                End If
            End If

        Next AppBundle


        Return AppList

    End Function

End Class
