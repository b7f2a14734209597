Imports System.IO
Imports System.Threading
Imports Windows_Convert
Imports Windows_Convert.Functions
Imports Xunit

''' <summary>
''' Each test gets a fresh instance, so savedFolder is read before that test's form can overwrite
''' the user's "tout" setting.
''' </summary>
Public Class MainTests
    Implements IDisposable

    ' Start saves the output folder as a setting; each test puts the user's own back after it.
    Private ReadOnly savedFolder As String = RegLoad("tout", "")

    ''' <summary>
    ''' Restores the setting captured at construction. If the user had none but the test left one
    ''' behind, the key is deleted instead, so the registry ends as it began.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If savedFolder <> "" Then
            RegSave("tout", savedFolder)
        ElseIf RegLoad("tout", "") <> "" Then
            DeleteSetting(Windows_Convert.My.MyProject.Application.Info.Title, "Settings", "tout")
        End If
    End Sub

    ' Shows the program's own form (its default instance, as the generated Sub Main opens it)
    ' on a new STA thread, runs the body there and passes on what it threw.
    Private Shared Sub OnForm(ByVal body As Action(Of Main))
        ' The form thread cannot throw across to the test thread, so the exception is stored here
        ' and rethrown after Join.
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    Dim f As Main = Windows_Convert.My.MyProject.Forms.Main
                                    f.Show()
                                    Try
                                        body(f)
                                    Finally
                                        f.Close()
                                    End Try
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        ' WinForms and its common dialogs need a single-threaded apartment, and a fresh thread
        ' defaults to MTA, so this must be set before Start.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' Blocks the test until the body and the Close have finished. Any assertion failure is
        ' therefore known before the test returns.
        t.Join()
        ' Wrapping with ToString keeps the form thread's original stack trace inside the message.
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ' Answers each modal dialog that opens with the next of the given buttons, typing a path
    ' first where one is given as "Button|path". Returns the captions of the dialogs answered.
    Private Shared Function Answer(ParamArray answers() As String) As List(Of String)
        ' The list is returned at once and fills in later as ticks fire. Callers read it only
        ' after the click that opened the dialogs has returned.
        Dim captions As New List(Of String)
        ' A Forms timer ticks on the thread that made it, and only while a message loop runs. A
        ' modal dialog's loop supplies one, so answers come while PerformClick is still blocked.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms
                    ' captions.Count doubles as the index of the next answer. Once every answer is
                    ' used, further dialogs are left open. The main form itself is never clicked.
                    If TypeOf dialog Is Main OrElse captions.Count >= answers.Length Then Continue For
                    Dim parts() As String = answers(captions.Count).Split("|"c)
                    For Each c As Control In AllControls(dialog)
                        ' Only an editable combo box gets the path. With "Save|path" the path is
                        ' typed before Save is pressed.
                        If TypeOf c Is ComboBox AndAlso parts.Length > 1 AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then c.Text = parts(1)
                    Next
                    For Each c As Control In AllControls(dialog)
                        ' Ampersands mark mnemonic keys in captions, so "&Yes" matches "Yes".
                        If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = parts(0) Then
                            ' The caption is recorded before the click, so the count is already
                            ' right when the dialog closes and the caller resumes.
                            captions.Add(dialog.Text)
                            If captions.Count = answers.Length Then timer.Stop()
                            CType(c, Button).PerformClick()
                            ' At most one dialog is answered per tick. A dialog opened by this
                            ' click is handled on a later tick.
                            Exit Sub
                        End If
                    Next
                Next
            End Sub
        timer.Start()
        Return captions
    End Function

    ''' <summary>
    ''' Walks depth-first, yielding each control before its children, so controls nested in panels
    ''' are reached too.
    ''' </summary>
    Private Shared Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each test works in its own
        ' folder.
        Dim d As String = Path.Combine(Path.GetTempPath(), "wc-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function MakeImage(ByVal folder As String, ByVal name As String, ByVal w As Integer, ByVal h As Integer) As String
        Dim p As String = Path.Combine(folder, name)
        ' A blank bitmap of w by h pixels. Tests compare these sizes with the page sizes in the
        ' PDFs, so a 30x20 image expects a "30x20" page.
        Using b As New Bitmap(w, h)
            b.Save(p, Imaging.ImageFormat.Png)
        End Using
        Return p
    End Function

    Private Shared Function Names(ByVal f As Main) As String
        ' Items hold the file name, 500 spaces, "<>" and the full path. Taking the first
        ' space-separated word yields just the name for names without spaces.
        Return String.Join(" ", f.ListBox1.Items.Cast(Of String).Select(Function(s) s.Split(" "c)(0)))
    End Function

    ''' <summary>
    ''' Adds items in the same name-padding-path form, then calls UpdateStats so the count label
    ''' matches, as in "2 files".
    ''' </summary>
    Private Shared Sub List(ByVal f As Main, ParamArray paths() As String)
        For Each p As String In paths
            f.ListBox1.Items.Add(Path.GetFileName(p) & Space(500) & "<>" & p)
        Next
        f.UpdateStats()
    End Sub

    Private Shared Function Pages(ByVal pdf As String) As String
        Using doc = PdfSharp.Pdf.IO.PdfReader.Open(pdf, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            ' Sizes are in points, width first, one entry per page in page order.
            Return String.Join(" ", doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage).Select(Function(pg) pg.Width.Point & "x" & pg.Height.Point))
        End Using
    End Function

    Private Shared Function Logged(ByVal f As Main, ByVal text As String) As Boolean
        ' Matches a substring anywhere in any log line, because log lines carry more text around
        ' the message.
        Return f.RESULTS.Items.Cast(Of String).Any(Function(l) l.Contains(text))
    End Function

    <Fact>
    Public Sub StartShowsTitlesPageSizesAndLog()
        OnForm(Sub(f)
                   Assert.Equal("Windows Convert", f.lblTITLE.Text)
                   Assert.Equal("Convert your images into PDF.", f.lblShortDesc.Text)
                   Assert.Equal("Windows Convert", f.Text)
                   Assert.Equal(13, f.PSIZE.Items.Count)
                   Assert.Equal("A4", f.PSIZE.Text)
                   Assert.Equal("0 files", f.lblFileCount.Text)
                   ' The first log entry ends with the program's description; the text before it
                   ' is not checked.
                   Assert.EndsWith(" - Convert your images into PDF.", f.RESULTS.Items(0).ToString())
               End Sub)
    End Sub

    <Fact>
    Public Sub AddImagesKeepsFullPathsAndStopsAtTheTrialLimit()
        Dim d As String = NewFolder()
        For n As Integer = 1 To 3
            MakeImage(d, "p" & n & ".png", 4, 4)
        Next
        OnForm(Sub(f)
                   f.OpenFileDialog1.InitialDirectory = d
                   ' Several quoted names in one box pick several files from InitialDirectory at
                   ' once.
                   Answer("Open|""p1.png"" ""p2.png"" ""p3.png""")
                   f.Button2.PerformClick()
                   Assert.Equal("3 files", f.lblFileCount.Text)
                   Assert.EndsWith("<>" & Path.Combine(d, "p3.png"), f.ListBox1.Items(2).ToString())

                   ' With 3 listed and 2 picked, one is added, then the prompt stops the rest.
                   Dim captions = Answer("Open|""p2.png"" ""p3.png""", "No")
                   f.Button2.PerformClick()
                   Assert.Equal({"Open", "Notice"}, captions.ToArray())
                   Assert.Equal("p1.png p2.png p3.png p2.png", Names(f))
                   Assert.Equal("4 files", f.lblFileCount.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub RemoveAsksOnlyWhenAnItemIsSelected()
        OnForm(Sub(f)
                   List(f, "/x/a.png", "/x/b.png")
                   Dim captions = Answer("Yes")
                   f.Button8.PerformClick()
                   Assert.Empty(captions)
                   f.ListBox1.SelectedIndex = 0
                   f.Button8.PerformClick()
                   Assert.Equal({"Remove"}, captions.ToArray())
                   Assert.Equal("b.png", Names(f))
                   Assert.Equal("1 files", f.lblFileCount.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub ClearAsksOnlyWhenTheListHasItems()
        OnForm(Sub(f)
                   Dim captions = Answer("Yes")
                   ' An empty list raises no prompt, so the timer is still waiting when the list
                   ' is filled.
                   f.Button3.PerformClick()
                   Assert.Empty(captions)
                   List(f, "/x/a.png", "/x/b.png")
                   Assert.Equal("2 files", f.lblFileCount.Text)
                   f.Button3.PerformClick()
                   Assert.Equal({"Clear"}, captions.ToArray())
                   Assert.Equal(0, f.ListBox1.Items.Count)
                   Assert.Equal("0 files", f.lblFileCount.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub MoveUpAndDownSwapWithTheNeighbourButNotPastTheEnds()
        OnForm(Sub(f)
                   List(f, "/x/a", "/x/b", "/x/c", "/x/d")
                   ' Trace: c at index 2 moves up to give "a c b d" with index 1 selected. Two
                   ' moves down take c to index 3, giving "a b d c". Moving down from the last row
                   ' and up from row 0 then change nothing.
                   f.ListBox1.SelectedIndex = 2
                   f.Button4.PerformClick()
                   Assert.Equal("a c b d", Names(f))
                   Assert.Equal(1, f.ListBox1.SelectedIndex)
                   f.Button5.PerformClick()
                   f.Button5.PerformClick()
                   Assert.Equal("a b d c", Names(f))
                   Assert.Equal(3, f.ListBox1.SelectedIndex)
                   f.Button5.PerformClick()
                   f.ListBox1.SelectedIndex = 0
                   f.Button4.PerformClick()
                   Assert.Equal("a b d c", Names(f))
               End Sub)
    End Sub

    <Fact>
    Public Sub BrowsePicksTheOutputFolderAndTheOptionsGreyTheBox()
        Dim d As String = NewFolder()
        OnForm(Sub(f)
                   ' This option greys out the folder box, and Browse switches to RadioButton7,
                   ' which enables it again.
                   f.RadioButton6.Checked = True
                   Assert.False(f.tOUT.Enabled)
                   f.FolderBrowserDialog1.SelectedPath = d
                   Answer("OK")
                   f.Button9.PerformClick()
                   Assert.True(f.RadioButton7.Checked)
                   Assert.True(f.tOUT.Enabled)
                   Assert.Equal(d, f.tOUT.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub StartWritesOnePdfPerImageAndKeepsTheFolder()
        Dim d As String = NewFolder()
        Dim outDir As String = Path.Combine(d, "out", "sub")
        OnForm(Sub(f)
                   List(f, MakeImage(d, "a.png", 30, 20), MakeImage(d, "b.png", 40, 50))
                   f.chkOpen.Checked = False
                   f.tOUT.Text = outDir
                   ' One "Yes" answers the confirmation that Start asks before converting.
                   Answer("Yes")
                   f.Button6.PerformClick()
                   Assert.Equal("30x20", Pages(Path.Combine(outDir, "a.pdf")))
                   Assert.Equal("40x50", Pages(Path.Combine(outDir, "b.pdf")))
                   Assert.Contains("/Image", File.ReadAllText(Path.Combine(outDir, "a.pdf")))
                   Assert.True(Logged(f, "Saving a.pdf in "))
                   Assert.True(Logged(f, "The Process is Complete!"))

                   ' With this option each PDF is written beside its source image, here d, not
                   ' into tOUT.
                   f.RadioButton6.Checked = True
                   Answer("Yes")
                   f.Button6.PerformClick()
                   Assert.Equal("40x50", Pages(Path.Combine(d, "b.pdf")))

                   ' On a chosen paper size the image is drawn too, not left out.
                   f.RadioButton1.Checked = True
                   Answer("Yes")
                   f.Button6.PerformClick()
                   Assert.Equal("595x842", Pages(Path.Combine(d, "b.pdf")))
                   Assert.Contains("/Image", File.ReadAllText(Path.Combine(d, "b.pdf")))
               End Sub)
        OnForm(Sub(f) Assert.Equal(outDir, f.tOUT.Text))
    End Sub

    <Fact>
    Public Sub StartJoinsAllImagesIntoOnePdfInListOrder()
        Dim d As String = NewFolder()
        Dim joined As String = Path.Combine(d, "all.pdf")
        OnForm(Sub(f)
                   List(f, MakeImage(d, "b.png", 40, 50), MakeImage(d, "a.png", 30, 20))
                   f.chkOpen.Checked = False
                   f.tOUT.Text = d
                   f.RadioButton4.Checked = True
                   ' After "Yes", a Save dialog asks for the joined file's path, which is typed
                   ' in.
                   Answer("Yes", "Save|" & joined)
                   f.Button6.PerformClick()
                   ' The pages follow list order, b then a, not file-name order.
                   Assert.Equal("40x50 30x20", Pages(joined))
                   ' Joining writes only the chosen file, with no per-image PDFs.
                   Assert.False(File.Exists(Path.Combine(d, "a.pdf")))
               End Sub)
    End Sub

    <Fact>
    Public Sub StartReportsAnEmptyListAFolderThatCannotBeMadeAndAnUnreadableImage()
        Dim d As String = NewFolder()
        Dim blocker As String = Path.Combine(d, "file")
        File.WriteAllText(blocker, "")
        File.WriteAllText(Path.Combine(d, "bad.png"), "not an image")
        OnForm(Sub(f)
                   f.chkOpen.Checked = False
                   ' Trace: an empty list gives a Notice (OK). A folder path under an existing
                   ' file gives an Error (OK) with no confirmation first. The third Start confirms
                   ' with Yes.
                   Dim captions = Answer("OK", "OK", "Yes")
                   f.Button6.PerformClick()
                   List(f, Path.Combine(d, "bad.png"))
                   f.tOUT.Text = Path.Combine(blocker, "sub")
                   f.Button6.PerformClick()
                   Assert.Equal({"Notice", "Error"}, captions.ToArray())

                   f.tOUT.Text = d
                   f.Button6.PerformClick()
                   Assert.True(Logged(f, "Error: "))
                   ' After a failed image, the Start button is enabled again and no PDF is left
                   ' behind for that image.
                   Assert.True(f.Button6.Enabled)
                   Assert.False(File.Exists(Path.Combine(d, "bad.pdf")))
               End Sub)
    End Sub
End Class
