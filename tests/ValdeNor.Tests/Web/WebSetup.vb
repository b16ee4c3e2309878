Namespace Web
    ''' <summary>
    ''' Before any site test: the shared database exists (made by the wizard, as a user makes it) and
    ''' the site answers (004_cam/start runs it).
    ''' </summary>
    <SetUpFixture()> _
    Public Class WebSetup
        <OneTimeSetUp()> Public Sub SiteIsReady()
            Database.EnsureCreated()
            Dim s As New WebSession
            s.GetPage("default.aspx")
            If s.Status <> 200 Then Throw New InvalidOperationException("the site does not answer at " & WebSession.BaseUrl & "; run 004_cam/start")
        End Sub
    End Class
End Namespace
