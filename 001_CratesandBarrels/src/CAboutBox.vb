Public NotInheritable Class CAboutBox

    Private Sub CAboutBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only the major and minor version numbers are shown; version 1.2 displays as "Version 1.2
        ' Beta".
        Version.Text = System.String.Format("Version {0}.{1} Beta", My.Application.Info.Version.Major, My.Application.Info.Version.Minor) & ", Copyright 2009"
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub

End Class
