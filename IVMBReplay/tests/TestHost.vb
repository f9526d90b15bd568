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

    ''' <summary>A type of the mod that the host loaded, for tests that set its shared state.</summary>
    Public Function ModType(name As String) As Type
        Return AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = "IVMBReplay.net").GetType("IVMB_Replay." & name)
    End Function

    ' Input lines split at "|"; "click" is one left click, "N*line" repeats a line N times.
    Public Sub Run(h As GameHost.Host, lines As String)
        For Each l In lines.Split("|"c)
            Dim n As Integer = 1
            If l.Contains("*") Then n = CInt(l.Split("*"c)(0)) : l = l.Split("*"c)(1)
            For i = 1 To n
                If l = "click" Then l = "mouse left down|wait 1|mouse left up|wait 1"
                For Each p In l.Split("|"c)
                    h.Line(p)
                Next
            Next
        Next
    End Sub

    ' Opens the menu and steps back through the groups to the main menu, its first row selected.
    Public Sub ToMain(h As GameHost.Host)
        If Not h.Screen().Contains("text 0.055 0.2 ") Then Run(h, "key F1")
        Do
            Run(h, "key OemMinus")
        Loop Until h.Screen().Contains("text 0.055 0.2 Main Menu")
    End Sub
End Module
