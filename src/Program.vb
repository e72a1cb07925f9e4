Imports Dordania.TrueView.DataBridge.NH
Imports Dordania.TrueView.Domain
Imports Dordania.TrueView.Domain.Assemblies
Imports Dordania.TrueView.Domain.Attributes
Imports Dordania.TrueView.Domain.Templates
Imports Dordania.TrueView.Persistence.NH

Public Class Program

    'Main entry point
    <STAThread()> _
    Public Shared Sub Main()
        Try
            ' Enabling XP VisualsStyles
            Application.EnableVisualStyles()
            ' Visual styles and text rendering must be set before the first window is created, so
            ' both come before Application.Run.
            Application.SetCompatibleTextRenderingDefault(False)

            ' Start application
            MyApplication.ExplorableEntities.Add(DataBridge.Instance)
            ' DataBridge is registered as explorable before the workbench opens. Run blocks until
            ' the workbench closes.
            Application.Run(MyApplication.Workbench)

        Catch ex As Exception
            ' Errors are only traced, and Finally saves the settings even then.
            Trace.TraceError("{0}", ex)
        Finally
            ' Save the settings
            My.Settings.Save()
        End Try
    End Sub

End Class
