''' <summary>
''' Fills the labels with the product name and "Version " plus the assembly version when the box
''' loads, and closes it on OK.
''' </summary>
Public Class AboutBox

    'Shows the program's name and version.
    Private Sub AboutBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LabelProductName.Text = My.Application.Info.ProductName
        LabelVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Close()
    End Sub
End Class
