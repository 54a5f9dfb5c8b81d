Imports System.IO
Imports System.Threading
Imports Ionic.Zip

''' <summary>
''' Each test runs in a new working folder that stands in for drive C:, with an empty CAN nodes
''' folder for the CAN board stand-in. Message boxes are recorded by caption and closed.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath, "ZipLogsTest" & Guid.NewGuid.ToString("N"))
    Protected ReadOnly NodesFolder As String = Path.Combine(WorkFolder, "nodes")
    Protected ReadOnly MessageCaptions As New List(Of String)
    Protected ReadOnly StatusTexts As New List(Of String)
    Private ReadOnly oldFolder As String = Environment.CurrentDirectory
    Private ReadOnly oldContext As SynchronizationContext = SynchronizationContext.Current
    Private WithEvents boxCloser As New Windows.Forms.Timer With {.Interval = 100}

    Protected Sub New()
        Directory.CreateDirectory(NodesFolder)
        Environment.CurrentDirectory = WorkFolder
        Environment.SetEnvironmentVariable("CANCOMM_NODES", NodesFolder)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        boxCloser.Start()
    End Sub

    ''' <summary>Writes a file of drive C:, given by its Windows path, under ./C:/.</summary>
    Protected Shared Sub MakeFile(windowsPath As String, Optional content As String = "x")
        Dim realPath As String = windowsPath.Replace("\", "/")
        Directory.CreateDirectory(Path.GetDirectoryName(realPath))
        File.WriteAllText(realPath, content)
    End Sub

    ''' <summary>Writes a CANopen object, such as "1008-00", of a node on the stand-in's bus.</summary>
    Protected Sub MakeObject(node As Integer, name As String, bytes As Byte())
        Directory.CreateDirectory(Path.Combine(NodesFolder, node.ToString))
        File.WriteAllBytes(Path.Combine(NodesFolder, node.ToString, name), bytes)
    End Sub

    Protected Shared Function RepoFile(relativePath As String) As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ProgramTest).Assembly.Location), "../../../..", relativePath))
    End Function

    Protected Shared Sub Run(program As String, arguments As String)
        Using run = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
            run.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Gives drive C:'s files their Windows names as the README does, then opens MainForm as the
    ''' program starts it and waits until it has been shown.
    ''' </summary>
    Protected Function StartForm() As MainForm
        Run("bash", """" & RepoFile("stubs/drive-c") & """")
        Dim form As New MainForm
        Dim shown As Boolean
        AddHandler form.status_Label.TextChanged, Sub() StatusTexts.Add(form.status_Label.Text)
        AddHandler form.Shown, Sub() shown = True
        form.Show()
        PumpUntil(Function() shown)
        Return form
    End Function

    Protected Shared Sub PumpUntil(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(60)
        While Not condition()
            Assert.True(Now < deadline, "Timed out")
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Clicks Zip Logs, waits until it is done and returns the status line's text.</summary>
    Protected Shared Function ZipLogs(form As MainForm) As String
        form.btnMakeZip.PerformClick()
        PumpUntil(Function() form.btnMakeZip.Enabled)
        Return form.status_Label.Text
    End Function

    ''' <summary>The zip file that the status line names.</summary>
    Protected Shared Function ZipFileName(status As String) As String
        Dim lines As String() = status.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("Output written to ", lines(0))
        Return lines(1)
    End Function

    Protected Shared Function ZipEntries(zipPath As String) As String()
        Using zip As ZipFile = ZipFile.Read(zipPath)
            Return zip.EntryFileNames.ToArray
        End Using
    End Function

    Protected Shared Function ZipEntryBytes(zipPath As String, entry As String) As Byte()
        Using zip As ZipFile = ZipFile.Read(zipPath), stream As New MemoryStream
            zip(entry).Extract(stream)
            Return stream.ToArray
        End Using
    End Function

    Private Sub boxCloser_Tick(sender As Object, e As EventArgs) Handles boxCloser.Tick
        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
            MessageCaptions.Add(box.Text)
            box.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        boxCloser.Dispose()
        For Each open In Application.OpenForms.Cast(Of Form).ToList
            open.Dispose()
        Next
        SynchronizationContext.SetSynchronizationContext(oldContext)
        Environment.CurrentDirectory = oldFolder
        Directory.Delete(WorkFolder, True)
    End Sub
End Class
