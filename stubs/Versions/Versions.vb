' Stand-in for Versions.exe, a tool of the instruments' software (not part of ZipLogs).
' Started as "<system>\Tools\Versions.exe -GetVersionsAndQuit -WinWrapFiles [-CANModules]", it
' writes a new .pkglist into C:\QDLogs\PackageListings: one line per file under its system folder
' (the folder above Tools) with its file version, size and date, and with -CANModules one line per
' CAN module in the CANCOMM_NODES folder of the CAN board stand-in. Then it exits.
Imports System.IO
Imports System.Text

Module Versions
    Private Const LISTINGS_PATH As String = "C:\QDLogs\PackageListings"

    Sub Main(args As String())
        ' Under Mono the tool may be started through a name that holds backslashes.
        Dim systemFolder As String = Path.GetDirectoryName(Path.GetDirectoryName(GetType(Versions).Assembly.Location.Replace("\", "/")))
        Dim listing As New List(Of String)
        For Each systemFile In Directory.GetFiles(systemFolder, "*", SearchOption.AllDirectories)
            Dim info As New FileInfo(systemFile)
            listing.Add(String.Join(vbTab, systemFile.Substring(systemFolder.Length + 1), FileVersionInfo.GetVersionInfo(systemFile).FileVersion,
                                    info.Length, info.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss")))
        Next
        Dim nodesFolder As String = Environment.GetEnvironmentVariable("CANCOMM_NODES")
        If args.Contains("-CANModules") AndAlso Directory.Exists(nodesFolder) Then
            For Each nodeFolder In Directory.GetDirectories(nodesFolder)
                Dim nameObject As String = Path.Combine(nodeFolder, "1008-00")
                If File.Exists(nameObject) Then
                    listing.Add(String.Format("CAN module {0}{1}{2}", Path.GetFileName(nodeFolder), vbTab,
                                              Encoding.UTF8.GetString(File.ReadAllBytes(nameObject)).Split(ControlChars.NullChar)(0)))
                End If
            Next
        End If
        Directory.CreateDirectory(LISTINGS_PATH)
        File.WriteAllLines(Path.Combine(LISTINGS_PATH, Path.GetFileName(systemFolder) & "_" & Now.ToString("yyyyMMdd-HHmmss") & ".pkglist"), listing)
    End Sub
End Module
