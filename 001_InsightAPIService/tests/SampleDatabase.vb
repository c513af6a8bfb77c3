''' <summary>
''' Makes the sample database the service reads: runs db/create.sh, which creates db/insight.db from
''' the shipped SQL and sets the registry value DataConnectionString to it.
''' </summary>
Public Module SampleDatabase

    Public Sub Create()
        Dim dir = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.File.Exists(IO.Path.Combine(dir.FullName, "db", "create.sh"))
            dir = dir.Parent
        End While
        Dim start As New Diagnostics.ProcessStartInfo("bash", """" & IO.Path.Combine(dir.FullName, "db", "create.sh") & """") With {
            .UseShellExecute = False, .RedirectStandardError = True}
        Using p = Diagnostics.Process.Start(start)
            Dim errors = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("db/create.sh failed: " & errors)
        End Using
    End Sub

End Module
