Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports Ionic.Zip

Public Class MainForm
    ''' <summary>
    ''' Must end with a backslash, because file names are appended directly.
    ''' </summary>
    Private Const OUTPUT_PATH As String = "C:\QDLogs\ZipLogs\"    'path where we will put zip file at end.
    Private FileName As String    'path to zip file at end.

    Private SystemPath As String 'C:\QDDynaCool or C:\QDSquidVSM
    Private ZipFilePrefix As String 'DC, MPMS3, VL, PPMS
    Private Property VSMDirectoryPath As String
    Private Structure checkBoxes
        Dim includeSROM As Boolean
        Dim includeSoftware As Boolean
        Dim includeFirmware As Boolean
    End Structure

    Private Enum systemTypes
        DynaCool
        MPMS3
        VersaLab
        PPMS
    End Enum
    Private Property systemType As systemTypes
    Private Property SystemName As String '"DynaCool" or "MPMS3" for naming files.
    Private Property tmpSROMDir As String
    Private selectedItems As checkBoxes

    'Assume there are as many as 64 can nodes present in the computer.
    Const numberOfCanNodes As Integer = 64

#Region "Label Update Pattern"
    Public Delegate Sub updateStatusTextCallback(mainStatus As String, sromStatus As String, critical As Boolean)
    Private _mainStatus As String = "" 'use to avoid overwriting status when both threads run
    Private _sromStatus As String = ""
    Public Sub updateStatusText(mainStatus As String, Optional sromStatus As String = "", Optional critical As Boolean = False)
        'Updates the status_Label in a thread safe way
        ' Concatenate using \r\n rather than replacing - avoids inconsistent overwrite.
        If mainStatus <> "" Then Me._mainStatus = mainStatus
        If sromStatus <> "" Then Me._sromStatus = sromStatus

        If Me.InvokeRequired Then
            Dim d As New updateStatusTextCallback(AddressOf updateStatusText)
            ' The fields were already set on the calling thread, so the UI-thread call only
            ' repaints. An empty sromStatus keeps the stored SROM line.
            Me.Invoke(d, New Object() {Me._mainStatus, sromStatus, critical})
        Else
            'update _sromStatus to show it, but not let the _mainStatus over clobber it.
            status_Label.Text = _mainStatus
            ' "none" is a marker that hides the SROM line. An empty argument never clears a field,
            ' so callers pass " " to blank one.
            If _sromStatus <> "none" Then
                status_Label.Text &= vbCrLf & _sromStatus
            End If

            ' IIf evaluates both colors and returns Object, which is converted to Color on
            ' assignment.
            status_Label.ForeColor = IIf(critical, Color.Red, SystemColors.ControlText)
            ' Lets the label repaint when called on the UI thread during a long step.
            Application.DoEvents()
        End If
    End Sub
#End Region


    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Dim about As New AboutBox
        about.AppDetailsButton = True
        about.ShowDialog(Me)
        about = Nothing
    End Sub

    Private Sub ZipLogsHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ZipLogsHelpToolStripMenuItem.Click
        ShowFormAtCursor(frmHelp)
    End Sub

    Private Sub cbIncludeSW_CheckedChanged(sender As Object, e As EventArgs) Handles cbIncludeSW.CheckedChanged
        SetFWCheckBox()
    End Sub

    ''' <summary>
    ''' Firmware versions come from the same Versions.exe run, so this option is only usable with
    ''' software versions.
    ''' </summary>
    Private Sub SetFWCheckBox()
        'Only include firmware if including software version.
        If cbIncludeSW.Checked Then
            cbIncludeFW.Enabled = True
        Else
            cbIncludeFW.Enabled = False
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Icon = My.Resources.ZipIcon 'set the icon using a resource (avoids a stand-alone ico file added via the project properties).
        ' A space, because an empty string would leave the status unchanged.
        updateStatusText(" ")

#Region "Detect valid system types"

        Dim foundSystems As New List(Of systemTypes)

        'MPMS3
        If Directory.Exists("C:\QDSquidVSM\") Then foundSystems.Add(systemTypes.MPMS3)

        'DynaCool
        If Directory.Exists("C:\QDDynaCool\") Then foundSystems.Add(systemTypes.DynaCool)

        'VersaLab
        If Directory.Exists("C:\QDVersaLab\") Then foundSystems.Add(systemTypes.VersaLab)

        'PPMS
        If Directory.Exists("C:\QDPPMS\") Then foundSystems.Add(systemTypes.PPMS)

        ' Sorts by enum value, so the combo lists DynaCool, MPMS3, VersaLab, PPMS in that order
        ' and preselects the first one found, whatever the check order above.
        foundSystems.Sort()

#End Region

        'if we did not find any systems, exit now.
        Dim selectedSystem As String
        If foundSystems.Count > 1 Then
            'bump up the form height to accomodate a new combo box
            lblSelectSystem.Visible = True
            cbSelectSystem.Visible = True
            ' 30 pixels makes room for the combo box shown above.
            Me.Height += 30

            'load the detected systems into the combo box and select the first one
            For Each s As systemTypes In foundSystems
                cbSelectSystem.Items.Add(s.ToString)
            Next
            ' Setting SelectedIndex raises SelectedIndexChanged, which already calls
            ' SetupForSystemType. The call after this block repeats it with the same name.
            cbSelectSystem.SelectedIndex = 0
            selectedSystem = cbSelectSystem.SelectedItem 'use the system selected in the combo box
        ElseIf foundSystems.Count = 1 Then
            selectedSystem = foundSystems(0).ToString
        Else 'No valid systems found
            lblDescription.Text = "Could not find valid MultiVu installation. Cannot collect information."
            ' gbZip and btnMakeZip stay disabled as set in the designer, so no zip can be made.
            Exit Sub
        End If

        'At least one system is present - we can enable the "gbZip" groupbox
        gbZip.Enabled = True
        btnMakeZip.Enabled = True

        'Set all the system types
        SetupForSystemType(selectedSystem)
        updateStatusText("Loading...", , False)
    End Sub


    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        updateStatusText("Initializing CAN...")
        'Ensure we initialize CAN here so that we don't hang on opening the SROM files later
        If QdCan.Instance(False).IsSimulating Then
            MsgBox("Failed to initialize CAN.", MsgBoxStyle.Information, "CAN Error")
            ' Disable the FW component of the combo box
            cbIncludeFW.Checked = False
            cbIncludeSROMs.Checked = False
            cbIncludeSROMs.Enabled = False
            cbIncludeFW.Enabled = False
        End If

        'Set temporary SROM file location here for reference later
        tmpSROMDir = Path.GetTempPath & "\SROM" & Now.ToString("yyyyMMdd-HHmm")
        updateStatusText(" ")
    End Sub

    Private Sub cbSelectSystem_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSelectSystem.SelectedIndexChanged
        SetupForSystemType(cbSelectSystem.SelectedItem)
    End Sub


    Private Sub btnExploreToFile_Click(sender As Object, e As EventArgs) Handles btnExploreToFile.Click
        ' FileName is empty until a zip run has set it. This button is enabled only in
        ' bwMakeZip_RunWorkerCompleted.
        Shell("explorer /select," & FileName, AppWinStyle.NormalFocus)
    End Sub

    Private Sub btnMakeZip_Click(sender As Object, e As EventArgs) Handles btnMakeZip.Click
        'we block now we don't open a progress dialog
        gbZip.Enabled = False
        btnMakeZip.Enabled = False
        btnExploreToFile.Enabled = False

        'read the options for BGThread event
        selectedItems.includeFirmware = cbIncludeFW.Checked
        selectedItems.includeSoftware = cbIncludeSW.Checked
        selectedItems.includeSROM = cbIncludeSROMs.Checked

        'We want to collect SROM information quickly at the beginning *BEFORE* the initializing form grabs 
        'the CAN bus and holds it for a long time. Since we cannot be sure when computer will timeout and open this
        'status form, we start checking SROMs first thing here until somebody selects something in the Initializing form.
        If selectedItems.includeSROM Then
            ' Started before bwMakeZip so the CAN nodes are read first.
            bg_SROM.RunWorkerAsync()    'background thread to grab all the module SROMs to a temporary folder.
        End If

        'The zip is built in the bwMakeZip_DoWork event
        bwMakeZip.RunWorkerAsync()

    End Sub

    'make zip in DoWork event for bwMakeZip
    Private Sub bwMakeZip_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwMakeZip.DoWork

        Dim zip As New ZipFile

        If Not Directory.Exists(OUTPUT_PATH) Then
            Directory.CreateDirectory(OUTPUT_PATH)
        End If

        'Add the current date/time to the filename. Eg C:\QDLogs\ZipLogs\DC_Logs_20120110-1300.zip
        FileName = OUTPUT_PATH & ZipFilePrefix & "_Logs_" & Now.ToString("yyyyMMdd-HHmm") & ".zip" 'set class global here so can explore to it after done.

        If selectedItems.includeSoftware Then
            'this could take a long time because firmware needs to be checked. Possibly the CAN busses could be polled asynchronously to speed up..
            updateStatusText("Getting software" & If(selectedItems.includeFirmware, " and firmware", "") & " versions...")
            bwMakeZip.ReportProgress(0)
            Dim ProgramToCheckVersions As String = SystemPath & "Tools\Versions.exe -GetVersionsAndQuit -WinWrapFiles"
            If selectedItems.includeFirmware Then
                'makes the output .pkglist file just a little bigger, may be too big to email in some cases.
                ProgramToCheckVersions &= " -CANModules"
            End If
            Try
                ' Wait=True blocks until Versions.exe exits, so its .pkglist exists before the
                ' newest one is picked. A missing executable raises FileNotFoundException.
                ' e.Cancel then makes RunWorkerCompleted show the Versions tool message, and no
                ' zip is saved.
                Shell(ProgramToCheckVersions, vbHide, True)
                ' The newest .pkglist by write time is taken to be the one Versions.exe just
                ' wrote.
                AddNewestFileInDirectoryWithExtension("C:\QDLogs\PackageListings", "*.pkglist", zip, SystemName)
            Catch fe As FileNotFoundException
                e.Cancel = True
                Exit Sub
            End Try
        End If

        'now added zip files 
        updateStatusText("Creating zip file...")
        bwMakeZip.ReportProgress(0)

        'add measurement (not bootup) log files
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "BRLog*.dat", zip, SystemName)
        'We may want to restrict the files added to a fixed number for speed and to keep the zip relatively compact.
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "*.log", zip, SystemName)
        AddFilesInDirectoryWithExtension(SystemPath & "MultiVu", "*.ini", zip, SystemName)


        AddFilesInDirectoryWithExtension(SystemPath & "System", "*.txt", zip, SystemName)        'this is where the package list shows up.

        AddFilesInDirectoryWithExtension(SystemPath & "Config", "*.ini", zip, SystemName)

        updateStatusText("Zipping option files...")
        'Add log files for Heat Capacity, He3Option, DROption, (and thermal transport option?). 

        'If Heat Capacity installed then there are files in C:\QDDynaCool\Heat Capacity\*.txt (has some files for logging too....)
        AddFilesInDirectoryWithExtension(SystemPath & "Heat Capacity\LogFiles", "*.txt", zip, "Heat Capacity")

        '----------------
        'For pind with plug, we want three files in Desktop\TqMag\LogFiles with the date show in the filename + .dat and .txt (RealDAC.dat and other data files are generated when running individual commands, not for populating the puck).
        AddFilesInDirectoryWithExtension(SystemPath & "TqMAG\LogFiles", "*.txt", zip, "TqMag")
        AddFilesInDirectoryWithExtension(SystemPath & "TqMAG\LogFiles", "*.dat", zip, "TqMag")

        'If DR Option is installed then there are files in C:\QDDynaCool\DROption\*, 
        'Should collect most recent folder in C:\QDDynaCool\DROption\LogFiles\*.dat (and .txt - the Sumamry.txt), 
        AddNewestFileInDirectoryWithExtension(SystemPath & "DROption\LogFiles", "*.dat", zip, "DROption")
        AddFilesInDirectoryWithExtension(SystemPath & "DROption\LogFiles", "*.txt", zip, "DROption")

        'If He3Option is installed then there is a file with the date, Eg, 20130222_01.dat in C:\QDDynaCool\He3Option\Test\Log\*.dat
        'also some other files in the same directory.
        AddNewestFileInDirectoryWithExtension(SystemPath & "He3Option\Log", "*.dat", zip, "He3Option")
        AddFilesInDirectoryWithExtension(SystemPath & "He3Option\Log", "*.txt", zip, "He3Option")


        'Add VSM information
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "System", "*.ini", zip, "VSM")  'Just the VSM.ini file. What of the other ini's and the *.log made as well?
        'Add the LogFiles seems big enough, non-sensitive information
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "LogFiles", "*.txt", zip, "VSM")  'collect text files
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "LogFiles", "*.dat", zip, "VSM")  'Also collect all *.dat files too - assume small. We may want to restrict to only log files as well 
        'Add the calibration files to the ZIP.
        AddFilesInDirectoryWithExtension(VSMDirectoryPath & "Calibration", "*.cfg", zip, "VSM")  'collect files from directory


        'ThermalTransport. Note: Possibly should only grab files within a certain date range.
        AddFilesInDirectoryWithExtension(SystemPath & "ThermalTransport\LogFiles", "*.txt", zip, "TTO")    'collect files from directory


        'Add SROM dump
        If selectedItems.includeSROM Then
            updateStatusText(" ")
            ' IsBusy is cleared by a completion callback posted to the UI thread, so this wait
            ' ends only while the UI thread keeps pumping messages. Sleep here blocks only the
            ' bwMakeZip thread.
            While bg_SROM.IsBusy
                Thread.Sleep(200)      'Wait for the SROM backgroundwork to complete
            End While
            updateStatusText("Zipping SROM files...")
            'collect files from ~\Temp folder into SROMs zip directory
            AddFilesInDirectoryWithExtension(tmpSROMDir, "*.srom", zip, "SROMs")
            AddFilesInDirectoryWithExtension(tmpSROMDir, "*.txt", zip, SystemName)   'The options dump, same as in C:\QDPPMS\VSM\OptionDump.txt
        End If


        'Save the zip.
        zip.Save(FileName)


        'Get rid of the temporary directory

        If Directory.Exists(tmpSROMDir) Then Directory.Delete(tmpSROMDir, True)

        updateStatusText("Completed zipping files.")
    End Sub

    Private Sub bwMakeZip_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwMakeZip.RunWorkerCompleted
        If e.Cancelled Then
            ' The SROM worker checks for cancellation only between nodes, so the node being read
            ' finishes first. The temporary SROM folder is left in place on this path.
            bg_SROM.CancelAsync()
            MsgBox("Failed to locate Versions tool. It should be located at " & SystemPath & "Tools\", vbOKOnly & vbExclamation, "Error")
            ' " " rather than "", because empty arguments keep the old text.
            updateStatusText(" ", " ", False)
        ElseIf e.Error IsNot Nothing Then
            updateStatusText("Failed to write the zip file:" & vbCrLf & e.Error.Message, "none", True)
        Else
            updateStatusText("Output written to " & vbCrLf & FileName, "none")
        End If

        btnMakeZip.Enabled = True
        gbZip.Enabled = True
        btnExploreToFile.Enabled = True
    End Sub

    Private Sub AddNewestFileInDirectoryWithExtension(directoryToSearch As String, extension As String, ByRef zip As ZipFile, directoryInZipFile As String)
        ' Adds at most one file, the one with the latest LastWriteTime. On ties the first in
        ' GetFiles order wins. A missing directory or no match adds nothing.
        Dim DirInfo As New DirectoryInfo(directoryToSearch)
        If DirInfo.Exists Then
            Dim files() As FileInfo = DirInfo.GetFiles(extension)
            If files.Length >= 1 Then
                Dim MostRecentFile As FileInfo = files(0)
                For Each file_info As FileInfo In files
                    If file_info.LastWriteTime > MostRecentFile.LastWriteTime Then MostRecentFile = file_info
                Next
                ' Entry names must be unique. A second file with the same name in the same
                ' directoryInZipFile makes AddFile throw.
                zip.AddFile(MostRecentFile.FullName, directoryInZipFile)
            End If
        End If
    End Sub

    Private Sub AddFilesInDirectoryWithExtension(directoryToSearch As String, extension As String, ByRef zip As ZipFile, directoryInZipFile As String)
        Dim DirInfo As New DirectoryInfo(directoryToSearch)
        If DirInfo.Exists Then
            ' With a three-letter extension, GetFiles also matches longer extensions that start
            ' with it, so "*.dat" also picks up "x.data". A missing directory adds nothing.
            Dim files() As FileInfo = DirInfo.GetFiles(extension)
            For Each file_info As FileInfo In files
                zip.AddFile(file_info.FullName, directoryInZipFile)
            Next
        End If
    End Sub

    ''' <summary>
    '''     Shows a form next to the mouse cursor.
    ''' </summary>
    ''' <param name="TheForm"> The form to show location the over mouse cursor </param>
    Private Sub ShowFormAtCursor(ByVal TheForm As Form)
        TheForm.MaximizeBox = False
        TheForm.ShowInTaskbar = False
        ' StartPosition Manual makes Show keep this Location. The 10-pixel offset keeps the form
        ' from opening under the cursor.
        TheForm.Location = New Point(MousePosition.X + 10, MousePosition.Y + 10)
        TheForm.StartPosition = FormStartPosition.Manual
        TheForm.Visible = False
        TheForm.Show(Me)

    End Sub

#Region "SROM stuff"
    Private Sub bg_SROM_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bg_SROM.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        'recreate the temporary SROM directory
        If Directory.Exists(tmpSROMDir) Then Directory.Delete(tmpSROMDir, True)
        Directory.CreateDirectory(tmpSROMDir)

        'Loop through all of the possible CAN nodes.
        For t As Integer = 1 To numberOfCanNodes
            If worker.CancellationPending Then
                e.Cancel = True
                Exit Sub
            End If
            Dim framework_can_module As New CanModule(t) 'Framework.CanModule constructor accepts the node number to initialize
            ' An empty main status keeps the current main line while the SROM line updates.
            updateStatusText("", "Checking node " & t & "...")
            ' An empty nodeName is treated as no module at that node, so nothing is written for
            ' it.
            If Not String.IsNullOrEmpty(framework_can_module.nodeName) Then
                'Convert and print module SROM (type sROM):
                ' Module options (type Long):
                ' GMR head option (type Long):
                updateStatusText("", "Reading SROM from node " & t & "...")
                framework_can_module.printToDirectory(tmpSROMDir)

                updateStatusText("", "SROM read from node " & t & ".")
            End If
        Next
        updateStatusText("", "Finished reading SROMs.")
    End Sub
#End Region

#Region "System type initialization"
    Private Sub SetupForSystemType(selectedSystem As String)
        ' Compares against the enum names. An unmatched name leaves every path and prefix
        ' unchanged.
        Select Case selectedSystem
            Case systemTypes.MPMS3.ToString
                SystemPath = "C:\QDSquidVSM\"
                SystemName = "MPMS3"
                VSMDirectoryPath = SystemPath & "SVSM\"
                ZipFilePrefix = "MPMS3"

            Case systemTypes.DynaCool.ToString
                SystemPath = "C:\QDDynaCool\"
                SystemName = "DynaCool"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "DC"

            Case systemTypes.VersaLab.ToString
                SystemPath = "C:\QDVersaLab\"
                SystemName = "VersaLab"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "VL"

            Case systemTypes.PPMS.ToString
                SystemPath = "C:\QDPPMS\"
                SystemName = "PPMS"
                VSMDirectoryPath = SystemPath & "VSM\"
                ZipFilePrefix = "PPMS"

        End Select

        lblDescription.Text = String.Format("Collect {0} log files, software versions, module information, and module SROMs into a zip archive to send to PelroZo service.", SystemName)
    End Sub
#End Region
End Class
