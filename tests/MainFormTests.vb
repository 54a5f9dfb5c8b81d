Imports System.IO

Public Class MainFormTests
    Inherits ProgramTest

    ''' <summary>
    ''' No MultiVu folder exists, so zipping stays disabled.
    ''' </summary>
    <Fact>
    Public Sub StartWithoutSystemCannotZip()
        Dim form As MainForm = StartForm()
        Assert.Equal("Could not find valid MultiVu installation. Cannot collect information.", form.lblDescription.Text)
        Assert.False(form.btnMakeZip.Enabled)
        Assert.False(form.gbZip.Enabled)
    End Sub

    <Fact>
    Public Sub StartWithOneSystemUsesItAndKeepsCanOptions()
        ' With only one system the chooser is hidden. The nodes folder from ProgramTest lets the
        ' CAN options stay on and checked.
        MakeFile("C:\QDVersaLab\MultiVu\a.log")
        Dim form As MainForm = StartForm()
        Assert.False(form.cbSelectSystem.Visible)
        Assert.Contains("Collect VersaLab log files", form.lblDescription.Text)
        Assert.True(form.btnMakeZip.Enabled)
        Assert.NotNull(form.Icon)
        Assert.Empty(MessageCaptions)
        Assert.True(form.cbIncludeSROMs.Enabled AndAlso form.cbIncludeSROMs.Checked)
        Assert.True(form.cbIncludeFW.Enabled AndAlso form.cbIncludeFW.Checked)
    End Sub

    <Fact>
    Public Sub SelectSystemChangesDescriptionPathsAndPrefix()
        ' The QDSquidVSM folder is listed as MPMS3, which sorts first and is selected at start.
        MakeFile("C:\QDPPMS\MultiVu\ppms.log")
        MakeFile("C:\QDSquidVSM\MultiVu\squid.log")
        Dim form As MainForm = StartForm()
        Assert.True(form.cbSelectSystem.Visible)
        Assert.Equal({"MPMS3", "PPMS"}, form.cbSelectSystem.Items.Cast(Of String))
        Assert.Equal("MPMS3", form.cbSelectSystem.SelectedItem)
        Assert.Contains("Collect MPMS3 log files", form.lblDescription.Text)

        form.cbSelectSystem.SelectedItem = "PPMS"
        Assert.Contains("Collect PPMS log files", form.lblDescription.Text)
        form.cbIncludeSROMs.Checked = False
        form.cbIncludeSW.Checked = False
        Dim zipPath As String = ZipFileName(ZipLogs(form))
        Assert.StartsWith("C:\QDLogs\ZipLogs\PPMS_Logs_", zipPath)
        ' Only the selected system's folder is zipped.
        Assert.Equal({"PPMS/ppms.log"}, ZipEntries(zipPath))
    End Sub

    <Fact>
    Public Sub ZipLogsCollectsTheSystemsFolders()
        ' Only .log files are taken from MultiVu, so notes.doc stays out.
        MakeFile("C:\QDDynaCool\MultiVu\run.log")
        MakeFile("C:\QDDynaCool\MultiVu\notes.doc")
        MakeFile("C:\QDDynaCool\Config\system.ini")
        MakeFile("C:\QDDynaCool\Heat Capacity\LogFiles\hc.txt")
        MakeFile("C:\QDDynaCool\DROption\LogFiles\old.dat")
        ' The older of the two DROption files is left out, and only new.dat is zipped.
        File.SetLastWriteTime("C:/QDDynaCool/DROption/LogFiles/old.dat", Now.AddDays(-1))
        MakeFile("C:\QDDynaCool\DROption\LogFiles\new.dat")
        MakeFile("C:\QDDynaCool\VSM\Calibration\coil.cfg")
        MakeFile("C:\QDDynaCool\ThermalTransport\LogFiles\tto.txt")
        Dim form As MainForm = StartForm()
        form.cbIncludeSROMs.Checked = False
        form.cbIncludeSW.Checked = False

        Dim status As String = ZipLogs(form)
        Dim zipPath As String = ZipFileName(status)
        ' DynaCool gets the DC prefix, followed by the date in eight digits and four more digits
        ' after a hyphen.
        Assert.Matches("^C:\\QDLogs\\ZipLogs\\DC_Logs_\d{8}-\d{4}\.zip$", zipPath)
        ' ThermalTransport files go under TTO in the zip.
        Assert.Equal({"DynaCool/run.log", "DynaCool/system.ini", "Heat Capacity/hc.txt", "DROption/new.dat", "VSM/coil.cfg", "TTO/tto.txt"},
                     ZipEntries(zipPath))
    End Sub

    <Fact>
    Public Sub ZipLogsReportsAZipThatFails()
        ' Both files would become "DynaCool/system.ini", so writing the zip fails and the status
        ' turns red.
        MakeFile("C:\QDDynaCool\MultiVu\system.ini")
        MakeFile("C:\QDDynaCool\Config\system.ini")
        Dim form As MainForm = StartForm()
        form.cbIncludeSROMs.Checked = False
        form.cbIncludeSW.Checked = False

        Assert.StartsWith("Failed to write the zip file:" & vbCrLf, ZipLogs(form))
        Assert.Equal(Drawing.Color.Red, form.status_Label.ForeColor)
    End Sub

    <Fact>
    Public Sub HelpOpensBesideTheCursor()
        Dim form As MainForm = StartForm()
        form.ZipLogsHelpToolStripMenuItem.PerformClick()
        Dim help As frmHelp = Application.OpenForms.OfType(Of frmHelp).Single
        Assert.True(help.Visible)
        Assert.Same(form, help.Owner)
        ' The help window opens ten pixels right of and below the cursor.
        Assert.Equal(New Drawing.Point(Control.MousePosition.X + 10, Control.MousePosition.Y + 10), help.Location)
        Assert.Contains("C:\QDLogs\ZipLogs\", help.txtHelp.Text)
    End Sub

    <Fact>
    Public Sub AboutShowsTheApplicationsDetails()
        Dim form As MainForm = StartForm()
        Dim details As String = Nothing
        ' The timer checks every 100 ms for the About box. Once found, it stops, opens the
        ' details, keeps their text and closes the box with OK.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick,
                Sub()
                    Dim about As AboutBox = Application.OpenForms.OfType(Of AboutBox).SingleOrDefault
                    If about Is Nothing Then Return
                    closer.Stop()
                    Assert.True(about.DetailsButton.Visible)
                    about.DetailsButton.PerformClick()
                    details = about.TextBoxDescription.Text
                    about.OKButton.PerformClick()
                End Sub
            closer.Start()
            form.AboutToolStripMenuItem.PerformClick()
        End Using
        ' Each loaded assembly is shown as its name, a space and its version.
        Assert.Contains("ZipLogs.exe", details)
        Assert.Contains("Microsoft.VisualBasic 10.0.0.0", details)
    End Sub
End Class
