''' <summary>
''' Edits the video settings kept in video.cfg in the program's startup folder. On load it reads
''' four lines and maps one-character codes onto three list boxes and a check box. The button maps
''' the selections back to the same codes in the same order, writes the file and ends the
''' application. Both handlers use file number 1, opening and closing it within the handler.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On a first start there is no video.cfg yet: the form opens unselected and OK writes one.
        If Not IO.File.Exists(Application.StartupPath & "\video.cfg") Then Exit Sub
        FileOpen(1, Application.StartupPath & "\video.cfg", OpenMode.Input)
        ' Lines are read in fixed order: min filter, max filter, anti-aliasing, lighting. The save
        ' handler writes the same order. A line that the file lacks reads as an empty line.
        Dim fl As String = If(EOF(1), "", LineInput(1))
        ' A code outside these five letters leaves the selection unchanged; the index-to-letter
        ' mapping mirrors Button1_Click.
        If fl = "a" Then ListBox1.SelectedIndex = 0
        If fl = "g" Then ListBox1.SelectedIndex = 1
        If fl = "l" Then ListBox1.SelectedIndex = 2
        If fl = "p" Then ListBox1.SelectedIndex = 3
        If fl = "q" Then ListBox1.SelectedIndex = 4
        fl = If(EOF(1), "", LineInput(1))
        If fl = "a" Then ListBox2.SelectedIndex = 0
        If fl = "g" Then ListBox2.SelectedIndex = 1
        If fl = "l" Then ListBox2.SelectedIndex = 2
        If fl = "p" Then ListBox2.SelectedIndex = 3
        If fl = "q" Then ListBox2.SelectedIndex = 4
        fl = If(EOF(1), "", LineInput(1))
        ' Sample counts map to indexes 0 to 3, so a line "4" selects index 2.
        If fl = "1" Then ListBox3.SelectedIndex = 0
        If fl = "2" Then ListBox3.SelectedIndex = 1
        If fl = "4" Then ListBox3.SelectedIndex = 2
        If fl = "8" Then ListBox3.SelectedIndex = 3
        fl = If(EOF(1), "", LineInput(1))
        ' Anything but "y", including an empty line, unchecks the box.
        If fl = "y" Then CheckBox1.CheckState = CheckState.Checked Else CheckBox1.CheckState = CheckState.Unchecked
        FileClose(1)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Output mode replaces any existing file.
        FileOpen(1, Application.StartupPath & "\video.cfg", OpenMode.Output)
        ' With no selection (index -1) nothing is printed, leaving an empty line that the loader
        ' reads back as no selection.
        If ListBox1.SelectedIndex = 0 Then Print(1, "a")
        If ListBox1.SelectedIndex = 1 Then Print(1, "g")
        If ListBox1.SelectedIndex = 2 Then Print(1, "l")
        If ListBox1.SelectedIndex = 3 Then Print(1, "p")
        If ListBox1.SelectedIndex = 4 Then Print(1, "q")
        ' Print adds no line break, so each value is ended here.
        Print(1, vbCrLf)
        If ListBox2.SelectedIndex = 0 Then Print(1, "a")
        If ListBox2.SelectedIndex = 1 Then Print(1, "g")
        If ListBox2.SelectedIndex = 2 Then Print(1, "l")
        If ListBox2.SelectedIndex = 3 Then Print(1, "p")
        If ListBox2.SelectedIndex = 4 Then Print(1, "q")
        Print(1, vbCrLf)
        If ListBox3.SelectedIndex = 0 Then Print(1, "1")
        If ListBox3.SelectedIndex = 1 Then Print(1, "2")
        If ListBox3.SelectedIndex = 2 Then Print(1, "4")
        If ListBox3.SelectedIndex = 3 Then Print(1, "8")
        Print(1, vbCrLf)
        If CheckBox1.CheckState = CheckState.Checked Then Print(1, "y") Else Print(1, "n")
        Print(1, vbCrLf)
        ' The file is closed before End because End stops the process at once.
        FileClose(1)
        End

    End Sub
End Class
