''' <summary>
''' Fills an About dialog from the assembly's application info on load. The optional details button
''' replaces the description with the executable's location and the name and version of each loaded
''' assembly.
''' </summary>
Public NotInheritable Class AboutBox
    ''' <summary>Shows the button that lists the application's details.</summary>
    Public Property AppDetailsButton As Boolean

    Private Sub AboutBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = String.Format("About {0}", My.Application.Info.Title)
        LabelProductName.Text = My.Application.Info.ProductName
        LabelVersion.Text = String.Format("Version {0}", My.Application.Info.Version)
        LabelCopyright.Text = My.Application.Info.Copyright
        LabelCompanyName.Text = My.Application.Info.CompanyName
        TextBoxDescription.Text = My.Application.Info.Description
        ' The button stays hidden unless the caller sets AppDetailsButton before the form loads.
        DetailsButton.Visible = AppDetailsButton
    End Sub

    Private Sub DetailsButton_Click(sender As Object, e As EventArgs) Handles DetailsButton.Click
        Dim details As New List(Of String) From {"Location: " & GetType(AboutBox).Assembly.Location, "Loaded assemblies:"}
        For Each loaded In AppDomain.CurrentDomain.GetAssemblies
            details.Add(loaded.GetName.Name & " " & loaded.GetName.Version.ToString)
        Next
        ' Replaces the description rather than appending to it, one line per assembly.
        TextBoxDescription.Lines = details.ToArray
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub
End Class
