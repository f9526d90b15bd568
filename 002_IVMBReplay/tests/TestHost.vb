''' <summary>
''' Starts the host on a fresh copy of build/install, so that what a test writes stays its own.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Module TestHost
    Public Function Start() As GameHost.Host
        Dim source As String = Environment.GetEnvironmentVariable("IVMB_INSTALL")
        If source Is Nothing Then source = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TestHost).Assembly.Location), "../../../../../build/install"))
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ivmb-" & Guid.NewGuid().ToString("N"))
        For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target As String = folder & f.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Return New GameHost.Host(folder)
    End Function
End Module
