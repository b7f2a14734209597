' Windows Forms window that collects image files into an ordered list and writes them into PDF
' documents with PdfSharp, either one PDF per image or all images as pages of one file. Each list
' entry holds the display name and the full path joined by a "<>" marker, and the handlers that
' add, remove, reorder and convert entries all keep or read that format. Radio buttons choose the
' page size, where each PDF goes, and single or per-image output, and Button6_Click reads them all
' during its conversion loop. The output folder text is restored with RegLoad on load and stored
' with RegSave when a conversion starts, while Say writes progress into the RESULTS log.
Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.IO
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Public Class Main

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any failure during setup is skipped, so the form still opens with whatever steps
        ' succeeded.
        On Error Resume Next

        Call INIT_OBRILIN()

        ' These names are the exact strings the page-size Select Case in Button6_Click matches
        ' after lower-casing, so a new entry here needs a matching Case there.
        PSIZE.Items.Add("A0")
        PSIZE.Items.Add("A1")
        PSIZE.Items.Add("A2")
        PSIZE.Items.Add("A3")
        PSIZE.Items.Add("A4")
        PSIZE.Items.Add("A5")
        PSIZE.Items.Add("B0")
        PSIZE.Items.Add("B1")
        PSIZE.Items.Add("B2")
        PSIZE.Items.Add("B3")
        PSIZE.Items.Add("B4")
        PSIZE.Items.Add("B5")
        PSIZE.Items.Add("Letter")
        PSIZE.Text = "A4"

        ' The saved output folder is loaded with the current box text as the fallback;
        ' Button6_Click writes it back under the same "tout" key.
        tOUT.Text = RegLoad("tout", tOUT.Text)

        Say("Convert your images into PDF.")
        UpdateStats()

    End Sub

    Private Sub lblURL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblURL.Click
        Call OPEN_ORDERING_URL()

    End Sub
    Private Sub ORDERBUTTON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ORDERBUTTON.Click
        Call OPEN_ORDERING_URL()

    End Sub

    Sub Say(ByVal s As String)
        On Error Resume Next
        ' Newest messages go to the top, prefixed with the time of day.
        RESULTS.Items.Insert(0, TimeOfDay.ToLongTimeString & " - " & s)
        Dim iMaxEntries As Integer = 1000
        ' Once an insert pushes the count to 1001, the item at index 1000, the oldest, is dropped,
        ' which holds the log at 1000 lines.
        If RESULTS.Items.Count > iMaxEntries Then
            RESULTS.Items.RemoveAt(iMaxEntries)
        End If
        ' DoEvents lets the list repaint while the conversion loop in Button6_Click keeps the UI
        ' thread busy.
        Application.DoEvents()
    End Sub


    Private Sub RESULTS_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RESULTS.SelectedIndexChanged

    End Sub

    Private Sub chkRecursive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub chkRecursive_ClientSizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        On Error Resume Next

        OpenFileDialog1.Multiselect = True
        OpenFileDialog1.Filter = "Image Files|*.png;*.jpg;*.jpeg;*.gif;*.bmp"
        Dim s As String = ""

        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            For i As Integer = 0 To OpenFileDialog1.FileNames.Count() - 1
                ' With IS_TRIAL_VERSION set, adding stops once the list holds four entries,
                ' counting ones already there, and the rest of the selection is dropped.
                If IS_TRIAL_VERSION = True Then
                    If ListBox1.Items.Count >= 4 Then
                        If MsgBox("Please upgrade to add more than 4 files.", vbYesNo + vbInformation, "Notice") = vbYes Then
                            Call OPEN_ORDERING_URL()
                        End If
                        Exit For
                    End If
                End If
                s = Filename_Only(OpenFileDialog1.FileNames(i))
                ' Each entry is the short name, 500 spaces and the "<>" marker, then the full
                ' path; the padding keeps the path out of view, and Button6_Click reads the path
                ' back as the second part after the marker.
                ListBox1.Items.Add(s & Space(500) & "<>" & OpenFileDialog1.FileNames(i))
            Next

        End If
        Call UpdateStats()

    End Sub

    Sub UpdateStats()
        On Error Resume Next
        lblFileCount.Text = CStr(ListBox1.Items.Count) & " files"

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        ' There is nothing to confirm on an empty list.
        If ListBox1.Items.Count = 0 Then
            Exit Sub
        End If

        If MsgBox("Would you like to clear the list?", vbYesNo + vbInformation, "Clear") = MsgBoxResult.Yes Then
            ListBox1.Items.Clear()
            Call UpdateStats()
        End If

    End Sub

    Sub DeleteSelected()
        On Error Resume Next
        ' ListBox1.Text is the selected entry; taking the part before the marker and trimming the
        ' padding leaves the display name, which is empty when nothing is selected.
        Dim s As String = Trim(Get_Part(ListBox1.Text, "<>", 1))

        If s = "" Then
            Exit Sub
        End If

        If MsgBox("Would you like to remove this item?" & vbCrLf & vbCrLf & s, vbYesNo + vbInformation, "Remove") = MsgBoxResult.Yes Then
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
            Call UpdateStats()
        End If
    End Sub


    Private Sub ListBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles ListBox1.KeyDown
        If e.KeyCode = Keys.Delete Then
            DeleteSelected()
        End If
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error Resume Next
        ' Index 0 cannot move up. Example with A, B, C and C selected: i is 1, inserting gives A,
        ' C, B, C, removing index 3 gives A, C, B, and the copy at index 1 is selected.
        If ListBox1.SelectedIndex > 0 Then
            Dim i As Integer = ListBox1.SelectedIndex - 1
            ListBox1.Items.Insert(i, ListBox1.SelectedItem)
            ' The original now stands two below the copy.
            ListBox1.Items.RemoveAt(i + 2)
            ListBox1.SelectedIndex = i
        End If
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error Resume Next
        ' The last item cannot move down. Example with A, B, C and A selected: i is 2, inserting
        ' gives A, B, A, C, removing the still-selected index 0 gives B, A, C, and index 1 is
        ' selected.
        If ListBox1.SelectedIndex < ListBox1.Items.Count - 1 Then
            Dim i As Integer = ListBox1.SelectedIndex + 2
            ListBox1.Items.Insert(i, ListBox1.SelectedItem)
            ListBox1.Items.RemoveAt(ListBox1.SelectedIndex)
            ListBox1.SelectedIndex = i - 1
        End If
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click

        ' Unlike the other handlers, any error here jumps to StopOnError and stops the whole run.
        On Error GoTo StopOnError

        If ListBox1.Items.Count = 0 Then
            MsgBox("You haven't added any files!", vbInformation, "Notice")
            Exit Sub
        End If
        Dim OUTPUT_DIR As String = ""

        ' A folder is needed only when tOUT is enabled, which ChkShow ties to RadioButton7, the
        ' same option that later puts PDFs in OUTPUT_DIR.
        If tOUT.Enabled = True Then
            OUTPUT_DIR = tOUT.Text
            ' A backslash is appended and any doubled one collapsed, so "C:\out" and "C:\out\"
            ' both end up as "C:\out\" before file names are appended.
            OUTPUT_DIR = OUTPUT_DIR & "\"
            OUTPUT_DIR = ReplaceAnyCase(OUTPUT_DIR, "\\", "\")
            Call MakeADir(OUTPUT_DIR)

            If Directory.Exists(OUTPUT_DIR) = False Then
                MsgBox(("Unable to create directory!" + vbCrLf + vbCrLf + OUTPUT_DIR), vbCritical, "Error")
                Exit Sub
            End If

        End If

        If MsgBox("Warning:" & vbCrLf & vbCrLf & "Any existing files with matching output paths will be replaced." & vbCrLf & vbCrLf & "Would you like to continue?", vbYesNo + vbCritical, "Confirm") = vbYes Then
        Else
            Exit Sub
        End If

        Dim sPDFName As String = "" ' If its a single
        ' If it appears as though we're in single file mode
        If RadioButton4.Checked = True Then
            SaveFileDialog1.InitialDirectory = tOUT.Text
            SaveFileDialog1.Filter = "PDF Files|*.pdf"
            If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then

            Else
                Exit Sub
            End If

            sPDFName = SaveFileDialog1.FileName

        End If

        Say("Starting to process " & CStr(ListBox1.Items.Count) & " files...")
        ' The convert button stays off while the loop runs and is turned back on both at the
        ' normal end and in StopOnError.
        Button6.Enabled = False

        RegSave("tout", tOUT.Text)

        Dim sPDFPath As String = ""
        ' One document collects pages; in per-image mode it is saved and replaced after each page,
        ' in single-file mode it grows until the loop ends.
        Dim oPDFDoc = New PdfDocument()
        oPDFDoc.Info.Title = "Images"
        Dim X As Integer
        Dim sEntry As String
        Dim sFileName As String
        Dim sFullNameFromSource As String
        For X = 0 To ListBox1.Items.Count - 1

            sEntry = Trim(ListBox1.Items(X).ToString)
            ' Entries without the marker have no path to read, so they are logged and skipped
            ' through SkipThis.
            If InStr(sEntry, "<>") = 0 Then
                Say("Error on " & sEntry)
                GoTo SkipThis
            End If
            sFullNameFromSource = Get_Part(sEntry, "<>", 2)
            sFileName = Filename_Only(sFullNameFromSource)

            Dim oImage = PdfSharp.Drawing.XImage.FromFile(sFullNameFromSource)

            ' The extension's length is cut from the end and "pdf" appended, so photo.jpg keeps
            ' its dot and becomes photo.pdf.
            sFileName = Mid(sFileName, 1, Len(sFileName) - Len(GetFileExtension(sFileName)))

            sFileName = sFileName & "pdf"

            Dim sFinal As String = sFileName
            ' Upper is applied first and lower second, so with both boxes ticked the name ends up
            ' lower-case.
            If chkCaseUpper.Checked = True Then
                sFinal = UCase(sFinal)
            End If
            If chkCaseLower.Checked = True Then
                sFinal = LCase(sFinal)
            End If
            ' RadioButton6 writes beside the source image, using the source path with its file
            ' name removed; RadioButton7 writes into OUTPUT_DIR.
            If RadioButton6.Checked = True Then
                sPDFPath = ReplaceAnyCase(sFullNameFromSource, Filename_Only(sFullNameFromSource), "") & sFinal
            Else
                If RadioButton7.Checked = True Then
                    sPDFPath = OUTPUT_DIR & sFinal
                End If
            End If


            Dim oPage = oPDFDoc.AddPage

            ' RadioButton3 and the fit option both make the page the image's pixel size; only
            ' RadioButton1 takes a named paper size from PSIZE.
            If RadioButton3.Checked = True Then
                oPage.Width = oImage.PixelWidth
                oPage.Height = oImage.PixelHeight
            Else
                If RadioButton1.Checked = True Then
                    Select Case LCase(PSIZE.Text)

                        Case "a0" : oPage.Size = PageSize.A0
                        Case "a1" : oPage.Size = PageSize.A1
                        Case "a2" : oPage.Size = PageSize.A2
                        Case "a3" : oPage.Size = PageSize.A3
                        Case "a4" : oPage.Size = PageSize.A4
                        Case "a5" : oPage.Size = PageSize.A5


                        Case "b0" : oPage.Size = PageSize.B0
                        Case "b1" : oPage.Size = PageSize.B1
                        Case "b2" : oPage.Size = PageSize.B2
                        Case "b3" : oPage.Size = PageSize.B3
                        Case "b4" : oPage.Size = PageSize.B4
                        Case "b5" : oPage.Size = PageSize.B5

                        Case "letter" : oPage.Size = PageSize.Letter

                    End Select
                Else
                    ' size to fit

                    oPage.Width = oImage.PixelWidth
                    oPage.Height = oImage.PixelHeight


                End If
            End If


            Dim gfx As XGraphics = XGraphics.FromPdfPage(oPage)

            If (RadioButton3.Checked = True) Then

                ' The page already matches the image's pixel size here, so the image is drawn
                ' unscaled from the top-left corner.
                gfx.DrawImage(oImage, 0, 0, oImage.PixelWidth, oImage.PixelHeight)
            Else

                Dim newwidth As Integer = 0
                Dim newheight As Integer = 0

                ' Scaled to the page width, or to its height where that is smaller, keeping the
                ' image's proportions.
                newwidth = CInt(oPage.Width)
                ' Example: a 600 by 800 page and a 1200 by 2000 image give width 600 and height
                ' 1000; that exceeds 800, so height becomes 800 and width 480.
                newheight = CInt(newwidth * oImage.PixelHeight / oImage.PixelWidth)
                If newheight > oPage.Height Then
                    newheight = CInt(oPage.Height)
                    newwidth = CInt(newheight * oImage.PixelWidth / oImage.PixelHeight)
                End If
                gfx.DrawImage(oImage, 0, 0, newwidth, newheight)

            End If
            gfx.Dispose()
            oImage.Dispose()

            ' Per-image mode removes any existing file at the path, saves the one-page document,
            ' and starts a fresh document for the next image.
            If RadioButton8.Checked = True Then

                Say("Saving " + sFinal + " in " + sPDFPath)
                KillAFile(sPDFPath)
                Application.DoEvents()
                oPDFDoc.Save(sPDFPath)

                oPDFDoc = New PdfDocument()
                oPDFDoc.Info.Title = "Images"
            End If

            If RadioButton4.Checked = True Then

                Say("Working on " + sFinal)

            End If

SkipThis:
        Next

        ' Single-file mode saves once, after every page has been added, to the name chosen at the
        ' start.
        If RadioButton4.Checked = True Then
            oPDFDoc.Save(sPDFName)
        End If

        Say("The Process is Complete!")
        Button6.Enabled = True
        ' The folder of the last computed output path is opened, found by removing the file name
        ' from sPDFPath.
        If chkOpen.Checked = True Then
            System.Diagnostics.Process.Start(ReplaceAnyCase(sPDFPath, Filename_Only(sPDFPath), ""))
        End If
        Exit Sub
' Any runtime error after the On Error GoTo lands here; the run ends, and pages not yet saved are
' not written.
StopOnError:
        Say("Error: " + Err.Description)
        Button6.Enabled = True

    End Sub

    Private Sub TSEP_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error Resume Next

        Call UpdateStats()

    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Call DeleteSelected()

    End Sub


    Sub ChkShow()
        On Error Resume Next

        ' The output-folder box is usable only while RadioButton7 is chosen; Button6_Click also
        ' reads tOUT.Enabled to decide whether to create the folder.
        tOUT.Enabled = RadioButton7.Checked


    End Sub

    Private Sub RadioButton6_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton6.CheckedChanged
        Call ChkShow()

    End Sub

    Private Sub RadioButton7_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton7.CheckedChanged
        Call ChkShow()

    End Sub

    Private Sub FolderBrowserDialog1_HelpRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles FolderBrowserDialog1.HelpRequest

    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        On Error Resume Next

        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Choosing a folder also selects RadioButton7, whose CheckedChanged handler runs
            ' ChkShow and enables tOUT.
            RadioButton7.Checked = True
            tOUT.Text = FolderBrowserDialog1.SelectedPath
        End If

    End Sub

    Private Sub tOUT_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tOUT.TextChanged

    End Sub

    Sub UpdatePageSizeList()
        ' The paper-size list is shown only for RadioButton1, the one option whose page size
        ' Button6_Click reads from PSIZE.
        PSIZE.Visible = RadioButton1.Checked
    End Sub

    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged
        Call UpdatePageSizeList()

    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        Call UpdatePageSizeList()
    End Sub
End Class
