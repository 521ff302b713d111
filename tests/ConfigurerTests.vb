''' <summary>
''' Form1 reads video.cfg beside the program on Load, and OK writes it back and ends the program.
''' </summary>
Public Class ConfigurerTests
    Implements IDisposable

    Private ReadOnly cfg As String = Path.Combine(Application.StartupPath, "video.cfg")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the shipped file is read before every test and
    ''' written back by Dispose after it, including after a test that deleted it.
    ''' </summary>
    Private ReadOnly shipped As String = File.ReadAllText(cfg)

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(cfg, shipped)
    End Sub

    ''' <summary>The selections Form1 shows for a video.cfg with these lines, or with none.</summary>
    Private Function Opened(ByVal lines As String) As Object()
        ' Nothing stands for the missing-file case, so the file is deleted rather than written
        ' empty.
        If lines Is Nothing Then File.Delete(cfg) Else File.WriteAllText(cfg, lines)
        Using f As New Configurer.Form1
            f.Show()
            ' The controls are held as Object, so SelectedIndex and Checked below are read through
            ' late binding, without casting to ListBox or CheckBox.
            Dim lists() As Object = {f.Controls("ListBox1"), f.Controls("ListBox2"), f.Controls("ListBox3"), f.Controls("CheckBox1")}
            ' The order is the three list indexes, then the check box: for "a g 2 y" the theory
            ' expects 0, 1, 1 and True.
            Opened = {lists(0).SelectedIndex, lists(1).SelectedIndex, lists(2).SelectedIndex, lists(3).Checked}
        End Using
        ' Lets the closed window go before another program's window is looked for.
        Application.DoEvents()
    End Function

    <Theory>
    <InlineData("a\ng\n2\ny\n", 0, 1, 1, True)>
    <InlineData("q\np\n8\nn\n", 4, 3, 3, False)>
    Public Sub OpenSelectsWhatTheFileSays(ByVal lines As String, ByVal min As Integer, ByVal max As Integer, ByVal aa As Integer, ByVal light As Boolean)
        ' VB string literals have no escapes, so the inline data spells line breaks as a literal
        ' \n and they are turned into line feeds here.
        Assert.Equal(New Object() {min, max, aa, light}, Opened(lines.Replace("\n", vbLf)))
    End Sub

    <Fact>
    Public Sub OpenLeavesUnknownLettersAndEmptyLinesUnselected()
        ' An unknown letter and an empty line both leave -1, "4" selects index 2, and an empty
        ' fourth line leaves the box unchecked.
        Assert.Equal(New Object() {-1, -1, 2, False}, Opened("z" & vbLf & vbLf & "4" & vbLf & vbLf))
    End Sub

    <Fact>
    Public Sub OpenWithNoFileOrAShortFileLeavesWhatIsMissingUnselected()
        Assert.Equal(New Object() {-1, -1, -1, False}, Opened(Nothing))
        ' A two-line file sets only the first two lists; the third stays at -1 and the box stays
        ' unchecked.
        Assert.Equal(New Object() {3, 2, -1, False}, Opened("p" & vbLf & "l" & vbLf))
    End Sub

    <Fact>
    Public Sub OkWritesTheFourLinesBackAndEnds()
        Dim folder As String = FolderWith("Configurer.exe")
        File.WriteAllText(Path.Combine(folder, "video.cfg"), "g" & vbLf & "x" & vbLf & "8" & vbLf & "y" & vbLf)
        ' The form runs as a separate process under mono, so its OK handler can end that process
        ' while the test keeps running.
        Dim app As Process = Process.Start(New ProcessStartInfo("mono", "Configurer.exe") With {.UseShellExecute = False, .WorkingDirectory = folder})
        ' --sync makes xdotool wait until a visible window titled exactly OK exists; Trim drops
        ' the newline after the printed window id.
        Dim button As String = Shell.Run("xdotool", "search --sync --onlyvisible --name ^OK$").Trim()
        Shell.Run("xdotool", "mousemove --window " & button & " 5 5 click 1")
        Assert.True(app.WaitForExit(20000))
        ' The unknown "x" left the second list unselected, so an empty second line is written
        ' back.
        Assert.Equal({"g", "", "8", "y"}, File.ReadAllLines(Path.Combine(folder, "video.cfg")))
    End Sub
End Class
