Imports System.IO
Imports System.Text

Public Class VersionsTests
    Inherits ProgramTest

    ''' <summary>
    ''' Places the tool in the Tools folder under the system folder, where MainForm runs it, and
    ''' chmod makes it executable.
    ''' </summary>
    Private Shared Sub PlaceVersionsTool()
        Directory.CreateDirectory("C:/QDDynaCool/Tools")
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(VersionsTests).Assembly.Location), "Versions.exe"), "C:/QDDynaCool/Tools/Versions.exe")
        Run("chmod", "+x C:/QDDynaCool/Tools/Versions.exe")
    End Sub

    Private Shared Function ZippedListing(zipPath As String) As String
        ' Exactly one listing must be zipped, under the system's folder.
        Dim listing As String = Assert.Single(ZipEntries(zipPath).Where(Function(entry) entry.EndsWith(".pkglist")))
        Assert.StartsWith("DynaCool/", listing)
        Return Encoding.UTF8.GetString(ZipEntryBytes(zipPath, listing))
    End Function

    <Fact>
    Public Sub SoftwareAndFirmwareVersionsZipTheNewestListing()
        MakeFile("C:\QDDynaCool\MultiVu\a.log")
        MakeFile("C:\QDLogs\PackageListings\old.pkglist", "old")
        ' The old listing is dated a day back, so the one written during zipping is the newest.
        File.SetLastWriteTime("C:/QDLogs/PackageListings/old.pkglist", Now.AddDays(-1))
        MakeObject(3, "1008-00", Encoding.UTF8.GetBytes("VSM Motor"))
        PlaceVersionsTool()
        Dim form As MainForm = StartForm()
        form.cbIncludeSROMs.Checked = False

        Dim listing As String = ZippedListing(ZipFileName(ZipLogs(form)))
        Assert.Contains("MultiVu/a.log", listing)
        ' With firmware checked, the tool is run with -CANModules and lists node 3 by its 1008-00
        ' name.
        Assert.Contains("CAN module 3" & vbTab & "VSM Motor", listing)

        form.cbIncludeFW.Checked = False
        listing = ZippedListing(ZipFileName(ZipLogs(form)))
        Assert.Contains("MultiVu/a.log", listing)
        ' Firmware unchecked leaves CAN modules out of the listing.
        Assert.DoesNotContain("CAN module", listing)

        form.cbIncludeSW.Checked = False
        ' Firmware versions depend on the software option, so turning that off disables them.
        Assert.False(form.cbIncludeFW.Enabled)
    End Sub

    <Fact>
    Public Sub MissingVersionsToolWritesNoZip()
        MakeFile("C:\QDDynaCool\MultiVu\a.log")
        Dim form As MainForm = StartForm()
        form.cbIncludeSROMs.Checked = False
        ZipLogs(form)
        ' With no Versions tool, zipping shows an "Error" box and writes no zip.
        Assert.Equal({"Error"}, MessageCaptions)
        Assert.Empty(Directory.GetFiles(".", "*.zip"))
    End Sub

    <Fact>
    Public Sub BrowseToOutputFileRunsExplorerOnTheZip()
        MakeFile("C:\QDDynaCool\MultiVu\a.log")
        Dim explorerFolder As String = Path.Combine(WorkFolder, "explorer")
        Dim explorerArguments As String = Path.Combine(explorerFolder, "arguments")
        Directory.CreateDirectory(explorerFolder)
        ' A script named explorer, placed first on PATH, writes its arguments to a file.
        File.WriteAllText(Path.Combine(explorerFolder, "explorer"), "#!/bin/sh" & vbLf & "echo ""$@"" > """ & explorerArguments & """" & vbLf)
        Run("chmod", "+x explorer/explorer")
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", explorerFolder & ":" & oldPath)
        Try
            Dim form As MainForm = StartForm()
            form.cbIncludeSROMs.Checked = False
            form.cbIncludeSW.Checked = False
            Dim zipPath As String = ZipFileName(ZipLogs(form))
            form.btnExploreToFile.PerformClick()
            PumpUntil(Function() File.Exists(explorerArguments))
            ' Explorer is asked to select the zip just written.
            Assert.Equal("/select," & zipPath, File.ReadAllText(explorerArguments).TrimEnd)
        Finally
            ' PATH is restored even if the test fails.
            Environment.SetEnvironmentVariable("PATH", oldPath)
        End Try
    End Sub
End Class
