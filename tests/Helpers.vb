''' <summary>
''' DodgerGame started as its Main starts it: New, Show, InitInput, InitializeGraphics, then the
''' loop of Application.Run. Private fields are read and set by reflection.
''' </summary>
Friend Class Game
    Public ReadOnly Form As New DodgerGame.DodgerGame

    Public Sub New()
        Form.Show()
        Form.InitInput()
        Form.InitializeGraphics()
    End Sub

    Public Function Field(ByVal name As String) As Object
        Return GetType(DodgerGame.DodgerGame).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub SetField(ByVal name As String, ByVal value As Object)
        GetType(DodgerGame.DodgerGame).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
    End Sub

    ''' <summary>
    ''' Runs the game loop, calling script every 50 ms with the seconds since the start, until it
    ''' returns True or limit seconds have passed. hold, xdotool's words such as "mousedown 1",
    ''' is done on the first tick and undone ("mouseup 1") 0.2 s before the loop stops, so that
    ''' the game sees the release.
    ''' </summary>
    Public Sub Run(ByVal script As Func(Of Double, Boolean), Optional ByVal hold As String = Nothing, Optional ByVal limit As Double = 8)
        Dim t As New Timer With {.Interval = 50}
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim stopAt As Double = -1
        If hold IsNot Nothing Then Shell.Run("xdotool", hold)
        AddHandler t.Tick, Sub()
                               Dim now As Double = clock.Elapsed.TotalSeconds
                               If stopAt < 0 AndAlso (script(now) OrElse now > limit) Then
                                   stopAt = now
                                   If hold IsNot Nothing Then Shell.Run("xdotool", hold.Replace("down", "up"))
                               ElseIf stopAt >= 0 AndAlso now > stopAt + 0.2 Then
                                   t.Stop()
                                   Application.ExitThread()
                               End If
                           End Sub
        t.Start()
        Application.Run(Form)
    End Sub
End Class

Friend Module Shell
    ''' <summary>Runs a program to its end and returns its standard output.</summary>
    Public Function Run(ByVal program As String, ByVal args As String, Optional ByVal folder As String = Nothing, Optional ByVal seconds As Integer = 20) As String
        Dim info As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = If(folder, Environment.CurrentDirectory)}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(seconds * 1000) Then p.Kill()
            Return output
        End Using
    End Function

    ''' <summary>A new folder holding the given files of the tests' output folder.</summary>
    Public Function FolderWith(ByVal ParamArray names() As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        For Each name As String In names
            Dim source As String = Path.Combine(Application.StartupPath, name)
            If Directory.Exists(source) Then
                For Each f As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                    Dim target As String = Path.Combine(folder, f.Substring(Application.StartupPath.Length + 1))
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    File.Copy(f, target)
                Next
            Else
                Directory.CreateDirectory(folder)
                File.Copy(source, Path.Combine(folder, name))
            End If
        Next
        Return folder
    End Function
End Module
