Imports System.Threading

''' <summary>
''' Drives FileAnalyzer and the main window end to end: the file name and content choose the stream
''' class, and the window's tree and status bar reflect a finished, aborted or unsupported analysis.
''' A closed window must leave no analysis thread running.
''' </summary>
Public Class AnalysisTests

    ''' <summary>Runs FileAnalyzer as the window does and returns the stream it hands on.</summary>
    Private Shared Function Analyze(file As String) As GenericStream
        Dim analyzer As New FileAnalyzer(file)
        Dim done As New ManualResetEvent(False)
        Dim result As GenericStream = Nothing
        ' The handler runs on the analyzer's thread. It stores the result before setting done, so
        ' the test reads it only after WaitOne returns. An unsupported file hands on Nothing,
        ' which the .txt case below expects.
        AddHandler analyzer.TaskCompleted, Sub(s As Object, e As String, ByRef e2 As GenericStream)
                                               result = e2
                                               done.Set()
                                           End Sub
        analyzer.Start()
        ' Twenty seconds bounds a hung analysis. A timeout fails here instead of returning a
        ' Nothing that was never set.
        Assert.True(done.WaitOne(20000))
        Return result
    End Function

    <Fact>
    Public Sub EachExtensionGivesItsStreamClass()
        Dim expected As New Dictionary(Of String, Type) From {
            {"aac", GetType(GenericStream)}, {"mp4", GetType(MP4Stream)}, {"m4a", GetType(MP4Stream)}, {"aif", GetType(AIFStream)}, {"aiff", GetType(AIFStream)},
            {"ofr", GetType(OFRStream)}, {"asf", GetType(ASFStream)}, {"wma", GetType(ASFStream)}, {"wmv", GetType(ASFStream)}, {"mp3", GetType(MPAStream)},
            {"mp2", GetType(MPAStream)}, {"mp1", GetType(MPAStream)}, {"ape", GetType(MACStream)}, {"flac", GetType(FLACStream)}, {"fla", GetType(FLACStream)},
            {"mpc", GetType(MPCStream)}, {"ogg", GetType(OGGStream)}, {"spx", GetType(OGGSpeexStream)}, {"tta", GetType(TTAStream)}, {"wv", GetType(WVStream)},
            {"wvc", GetType(WVStream)}, {"wav", GetType(WAVStream)}, {"wave", GetType(WAVStream)}}
        For Each pair In expected
            ' Every file holds the same text, so the expected class differs only by the extension,
            ' given in upper case so the lookup must match it regardless of case.
            Dim s = Analyze(New TestFiles().Text("tiny").Save("tiny." & pair.Key.ToUpper, 100))
            Assert.Equal(pair.Value, s.GetType)
        Next
        ' Ogg files holding Vorbis or FLAC packets give their own classes, unlike the text file
        ' named .ogg, which got OGGStream.
        Assert.Equal(GetType(OGGVorbisStream), Analyze(OggTests.VorbisOgg("dispatch.ogg")).GetType)
        Assert.Equal(GetType(OGGFLACStream), Analyze(OggTests.FlacOgg("dispatch-flac.ogg")).GetType)
        Assert.Null(Analyze(New TestFiles().Text("notes").Save("notes.txt", 100)))
    End Sub

    ''' <summary>Pumps the window's messages until done says so.</summary>
    Private Shared Sub WaitFor(done As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(20)
        ' Application.DoEvents lets anything the analyzer posts to the window run on this thread.
        ' After 20 seconds the loop gives up and the final assert reports the timeout.
        Do Until done() OrElse DateTime.Now > until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Assert.True(done())
    End Sub

    Private Shared Function Find(nodes As TreeNodeCollection, text As String) As TreeNode
        ' First throws when no node has the text, so a missing node fails the test at the lookup
        ' itself.
        Return nodes.Cast(Of TreeNode).First(Function(n) n.Text = text)
    End Function

    Private Shared Function Mp3(name As String, ParamArray tag As Byte()) As String
        Dim t As New TestFiles()
        t.Bytes(tag)
        ' 300 frames of 417 bytes follow the tag bytes; 417 bytes is the length of a 128 kbit/s
        ' MPEG-1 Layer III frame at 44.1 kHz. The TotalFrames: 300 asserted below comes from these
        ' frames.
        MpegAudioTests.Frames(t, MpegAudioTests.Cbr128, 417, 300)
        Return t.Save(name, 0)
    End Function

    <Fact>
    Public Sub WindowAnalysesTheSelectedFile()
        Using frm = MainWindowTests.ShowMain()
            frm.TakeIn({Mp3("shown.mp3", ContainerTests.Id3Title("Shown"))})
            WaitFor(Function() frm.tsslText1.Text = "shown.mp3")
            Assert.False(frm.m_StatusPanel.Visible)
            Assert.Equal("0 errors, 0 warnings", frm.tsslText2.Text)
            Assert.StartsWith("Parsed in ", frm.tsslText3.Text)

            Dim root = frm.tvResult.Nodes
            Assert.Contains("Type: Mpeg Audio", Find(root, "Summary").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            ' Each lookup descends one level: Tags, then ID3 v2.3, then the frame list, whose text
            ' carries the frame count.
            Dim frames = Find(Find(Find(root, "Tags").Nodes, "ID3 v2.3").Nodes, "Frames: (1)")
            frames.Expand()
            Assert.Equal("[0]: TIT2 = Shown", frames.Nodes(0).Text)
            Dim layout = root.Cast(Of TreeNode).Single(Function(n) n.Text = "Structure (MPAStream)")
            Assert.Contains("TotalFrames: 300", layout.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Assert.Contains("[info] File seems to be a valid Mpeg Audio file...", Find(root, "Log").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))

            ' Only the WM/Picture descriptor is read as a picture.
            frm.TakeIn({AsfTests.TaggedWma("shown.wma")})
            WaitFor(Function() frm.tsslText1.Text = "shown.wma")
            Dim ext = Find(Find(root, "Tags").Nodes, "Windows Media").Nodes.Cast(Of TreeNode).Single(Function(n) n.Text.StartsWith("GetASFExtendedContentDescriptionObject"))
            ext.Expand()
            Dim descriptors = ext.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text.StartsWith("ContentDescriptors"))
            descriptors.Expand()
            ' Expands each descriptor and joins its child texts with "|", giving one string per
            ' descriptor in file order: the two text descriptors, then WM/Picture.
            Dim members = descriptors.Nodes.Cast(Of TreeNode).Select(Function(d)
                                                                            d.Expand()
                                                                            Return String.Join("|", d.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                                                        End Function).ToArray()
            Assert.DoesNotContain("GetWMPictureRaw", members(0))
            Assert.DoesNotContain("GetPicInfo", members(1))
            Assert.Contains("GetWMPictureRaw: <4 bytes>|GetPicInfo: Pic Type:", members(2))

            ' An unsupported type sends the window back to its start panel, with the reason in the
            ' status bar.
            frm.TakeIn({New TestFiles().Text("notes").Save("notes.txt", 100)})
            WaitFor(Function() frm.tsslText1.Text = "notes.txt: this file type is not supported.")
            Assert.True(frm.m_StatusPanel.pnlInit.Visible)
        End Using
    End Sub

    ''' <summary>An MP3 whose junk between the frames keeps the analyser searching for seconds.</summary>
    Private Shared Function LongMp3(name As String) As String
        Dim t As New TestFiles()
        For i As Integer = 1 To 10
            ' Ten rounds of two valid frames, each followed by 200,000 zero bytes, give about 2 MB
            ' to scan. That keeps the analysis running long enough to abort it or close the window
            ' mid-run.
            MpegAudioTests.Frames(t, MpegAudioTests.Cbr128, 417, 2)
            t.Zeros(200000)
        Next
        Return t.Save(name, 0)
    End Function

    <Fact>
    Public Sub AbortReturnsToTheStartPage()
        Using frm = MainWindowTests.ShowMain()
            frm.TakeIn({LongMp3("long.mp3")})
            ' The progress panel being visible shows that the analysis is under way.
            WaitFor(Function() frm.m_StatusPanel.pnlProgress.Visible)
            Assert.True(frm.tsbAbort.Enabled)
            ' Aborting must clear the partial tree, disable the abort button and show the start
            ' panel at once, without waiting for the thread.
            frm.tbAbortAnalysis()
            Assert.True(frm.m_StatusPanel.pnlInit.Visible)
            Assert.Equal("Analysis aborted.", frm.tsslText1.Text)
            Assert.False(frm.tsbAbort.Enabled)
            Assert.Equal(0, frm.tvResult.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsItsAnalysis()
        Dim frm = MainWindowTests.ShowMain()
        frm.TakeIn({LongMp3("closed.mp3")})
        WaitFor(Function() frm.m_StatusPanel.pnlProgress.Visible)
        ' Takes the thread before Close, because the window and its analyzer are disposed
        ' afterwards.
        Dim analysis = frm.m_Analyzer.Thread
        frm.Close()
        Assert.True(frm.IsDisposed)
        ' A thread still running would post its result to a window that is gone, and end the run.
        Assert.True(analysis.Join(1000))
    End Sub

    <Fact>
    Public Sub PictureBytesOpenAsAnImage()
        Dim png As Byte()
        Using bmp As New Drawing.Bitmap(3, 2), ms As New MemoryStream()
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            png = ms.ToArray()
        End Using
        Using frm As New frmMain
            ' A 3x2 PNG made in memory opens as a picture window whose title ends with the image
            ' size.
            Using cover = frm.OpenPicture(New TreeNode() With {.Tag = png})
                Assert.NotNull(cover)
                cover.Show()
                Assert.EndsWith("[3x2]", cover.Text)
            End Using
            ' Three bytes that are no image give Nothing rather than an exception.
            Assert.Null(frm.OpenPicture(New TreeNode() With {.Tag = New Byte() {1, 2, 3}}))
        End Using
    End Sub

End Class
