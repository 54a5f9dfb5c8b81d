<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHelp
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtHelp = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtHelp
        '
        Me.txtHelp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtHelp.Multiline = True
        Me.txtHelp.Name = "txtHelp"
        Me.txtHelp.ReadOnly = True
        Me.txtHelp.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtHelp.TabIndex = 0
        Me.txtHelp.Text = "Zip Logs collects the log, configuration and option files of the measurement system into one zip file to send to service." & vbCrLf & vbCrLf &
            "Select System: shown when more than one system is installed; the files of the selected system are collected." & vbCrLf & vbCrLf &
            "Include Module Information and SROMs: reads the name, SROM and options of every module on the CAN bus." & vbCrLf & vbCrLf &
            "Include Software Versions: runs the system's Versions tool and adds the package listing it writes." & vbCrLf & vbCrLf &
            "Include Firmware Versions: adds the CAN modules' firmware versions to that listing; only with software versions." & vbCrLf & vbCrLf &
            "Zip Logs: writes the zip file to C:\QDLogs\ZipLogs\; the status line shows its name." & vbCrLf & vbCrLf &
            "Browse To Output File: shows the zip file in Explorer."
        '
        'frmHelp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 260)
        Me.Controls.Add(Me.txtHelp)
        Me.Name = "frmHelp"
        Me.Text = "Zip Logs Help"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtHelp As System.Windows.Forms.TextBox

End Class
