Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' xUnit makes a new instance for each test, so nothing is carried from one test to the next.
''' </summary>
Public Class BarDecoderTests

    ''' <summary>
    ''' Started from its folder (here the tests' own, where the build puts it too), BarDecoder
    ''' makes the real frmMain, whose ImgEdit control is refused by its licence check.
    ''' </summary>
    <Fact>
    Public Sub StartsAndIsStoppedByImgEditsLicence()
        ' BarDecoder.exe runs under mono from the current directory, where it must lie beside its
        ' resources and the ImgEdit control.
        Dim start As New ProcessStartInfo("mono", "BarDecoder.exe")
        start.UseShellExecute = False
        start.RedirectStandardError = True
        start.RedirectStandardOutput = True
        start.WorkingDirectory = Environment.CurrentDirectory
        Using program As Process = Process.Start(start)
            ' Both output streams are read to the end before the wait of at most 60 seconds. The
            ' stack trace must show the licence check failing inside frmMain's constructor while
            ' the application creates its main form.
            Dim errors As String = program.StandardError.ReadToEnd & program.StandardOutput.ReadToEnd
            Assert.True(program.WaitForExit(60000))
            Assert.NotEqual(0, program.ExitCode)
            Assert.Contains("ImgEdit.ImgEdit+ImgEditLicense.GetLicense", errors)
            Assert.Contains("BarDecoder.frmMain..ctor", errors)
            Assert.Contains("BarDecoder.My.MyApplication.OnCreateMainForm", errors)
        End Using

        ' What the window loads after the control is there too.
        Dim resources As New ComponentResourceManager(GetType(BarDecoder.frmMain))
        ' The form's resources are read through ComponentResourceManager without building the
        ' form, which the licence check would stop. Each toolbar image and the icon must resolve.
        For Each button As String In New String() {"tsbtnOpen", "tsbtnRotateLeft", "tsbtnFlip", "tsbtnRotateRight", "tsbtnZoomUp", "tsbtnZoomDown",
                                                    "tsbtnPageDown", "tsbtnPageUp", "tsbtnActualSize", "tsbtnBestFit", "tsbtnFitWidth", "tsbtnHelp"}
            Assert.IsAssignableFrom(Of Image)(resources.GetObject(button & ".Image"))
        Next
        Assert.IsType(Of Icon)(resources.GetObject("$this.Icon"))
    End Sub

    <Fact>
    Public Sub TheAboutBoxOpensAndCloses()
        ' The Shown handler clicks the AcceptButton, so that must be a Button whose DialogResult
        ' is OK. Otherwise ShowDialog would not return OK and close the box.
        Using about As New BarDecoder.frmAbout
            Dim shown As Boolean
            AddHandler about.Shown, Sub()
                                        shown = True
                                        CType(about.AcceptButton, Button).PerformClick()
                                    End Sub
            Assert.Equal(DialogResult.OK, about.ShowDialog())
            Assert.True(shown)
            Assert.False(about.Visible)
        End Using
    End Sub

End Class
