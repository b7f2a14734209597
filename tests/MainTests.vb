Imports System.IO
Imports System.Threading
Imports Windows_Convert
Imports Xunit

Public Class MainTests

    ' Shows the program's own form (its default instance, as the generated Sub Main opens it)
    ' on a new STA thread, runs the body there and passes on what it threw.
    Private Shared Sub OnForm(ByVal body As Action(Of Main))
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
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ' Answers each modal dialog that opens with the next of the given buttons, typing a path
    ' first where one is given as "Button|path". Returns the captions of the dialogs answered.
    Private Shared Function Answer(ParamArray answers() As String) As List(Of String)
        Dim captions As New List(Of String)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms
                    If TypeOf dialog Is Main OrElse captions.Count >= answers.Length Then Continue For
                    Dim parts() As String = answers(captions.Count).Split("|"c)
                    For Each c As Control In AllControls(dialog)
                        If TypeOf c Is ComboBox AndAlso parts.Length > 1 AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then c.Text = parts(1)
                    Next
                    For Each c As Control In AllControls(dialog)
                        If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = parts(0) Then
                            captions.Add(dialog.Text)
                            If captions.Count = answers.Length Then timer.Stop()
                            CType(c, Button).PerformClick()
                            Exit Sub
                        End If
                    Next
                Next
            End Sub
        timer.Start()
        Return captions
    End Function

    Private Shared Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each child In AllControls(c)
                Yield child
            Next
        Next
    End Function

    Private Shared Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "wc-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function MakeImage(ByVal folder As String, ByVal name As String, ByVal w As Integer, ByVal h As Integer) As String
        Dim p As String = Path.Combine(folder, name)
        Using b As New Bitmap(w, h)
            b.Save(p, Imaging.ImageFormat.Png)
        End Using
        Return p
    End Function

    Private Shared Function Names(ByVal f As Main) As String
        Return String.Join(" ", f.ListBox1.Items.Cast(Of String).Select(Function(s) s.Split(" "c)(0)))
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
                   Assert.EndsWith(" - Convert your images into PDF.", f.RESULTS.Items(0).ToString())
               End Sub)
    End Sub

    <Fact>
    Public Sub AddImagesKeepsFullPathAndStopsAtTheTrialLimit()
        Dim d As String = NewFolder()
        OnForm(Sub(f)
                   Dim picked As String = ""
                   For n As Integer = 1 To 3
                       picked &= """" & Path.GetFileName(MakeImage(d, "p" & n & ".png", 4, 4)) & """ "
                   Next
                   Answer("Open|" & Path.Combine(d, "p1.png"))
                   f.Button2.PerformClick()
                   Answer("Open|" & picked)
                   f.Button2.PerformClick()
                   Assert.Equal("p1.png p1.png p2.png p3.png", Names(f))
                   Assert.EndsWith("<>" & Path.Combine(d, "p3.png"), f.ListBox1.Items(3).ToString())
                   Assert.Equal("4 files", f.lblFileCount.Text)

                   Dim captions = Answer("Open|" & Path.Combine(d, "p2.png"), "No")
                   f.Button2.PerformClick()
                   Assert.Equal({"Notice"}, captions.Skip(1).ToArray())
                   Assert.Equal("4 files", f.lblFileCount.Text)
               End Sub)
    End Sub
End Class
