Imports System.IO
Imports System.Reflection
Imports MP4TE
Imports NORRALIN

''' <summary>
''' MP4TE's jobs, run through frmMain's own handlers on a real window. The program folder is the
''' tests' folder, where the README's test command lays the tools.
''' </summary>
Public Class Mp4teTests

    ''' <summary>
    ''' Looks up a non-public instance method on the object's runtime type and invokes it, so a test
    ''' can run a form's event handler the way the form itself would, with the sender and event
    ''' arguments it passes. A misspelt name makes GetMethod return Nothing and the call fail, and
    ''' an exception thrown inside the handler arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Function CallPrivate(ByVal Target As Object, ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return Target.GetType.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, Args)
    End Function

    ''' <summary>
    ''' Reads the form's private LISTS array, the track records behind the rows of lvList, so tests
    ''' can check the records and the rows separately; when the form holds Nothing, Nothing comes
    ''' back.
    ''' </summary>
    Private Shared Function Lists(ByVal Main As frmMain) As TRACK_LIST_RECORD()
        Return CType(GetType(frmMain).GetField("LISTS", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Main), TRACK_LIST_RECORD())
    End Function

    ''' <summary>
    ''' The current directory is set before the form is built, because the first test expects the
    ''' working folder box to show that directory after a start. Show runs the form's Load, and
    ''' DoEvents lets pending window messages finish before any test touches a control.
    ''' </summary>
    Private Shared Function Start() As frmMain
        Environment.CurrentDirectory = Root
        Dim Main As New frmMain
        Main.Show()
        Application.DoEvents()
        Return Main
    End Function

    ''' <summary>
    ''' Drops Files on Source, as a file manager would, through the form's own Handler.
    ''' </summary>
    Private Shared Sub DropOn(ByVal Target As Form, ByVal Handler As String, ByVal Source As Control, ByVal ParamArray Files() As String)
        ' The paths go into a DataObject under the FileDrop format, which is the shape a file
        ' manager's drop has; the DragEventArgs has no key state, position 0,0, and every effect
        ' allowed.
        Dim Data As New DataObject(DataFormats.FileDrop, Files)
        CallPrivate(Target, Handler, Source, New DragEventArgs(Data, 0, 0, 0, DragDropEffects.All, DragDropEffects.All))
    End Sub

    Private Shared Sub Drop(ByVal Main As frmMain, ByVal ParamArray Files() As String)
        ' Every drop on the main window goes through lvList's own DragDrop handler, with lvList as
        ' the sender.
        DropOn(Main, "lvList_DragDrop", Main.lvList, Files)
    End Sub

    ''' <summary>
    ''' Runs Answer on the next modal dialog of type T that opens, from within its message loop.
    ''' </summary>
    Private Shared Sub OnDialog(Of T As Form)(ByVal Answer As Action(Of T))
        ' A Windows Forms timer ticks on the UI thread's message loop, so it keeps firing inside
        ' the nested loop of ShowDialog while the test is blocked waiting for the dialog to
        ' return. That is why OnDialog must always be called before the action that opens the
        ' dialog, never after it.
        Dim Tick As New Timer With {.Interval = 100}
        AddHandler Tick.Tick, Sub()
                                  ' With T set to Form, any modal form counts, so the first modal
                                  ' window to appear is the one that gets answered.
                                  For Each Dialog As Form In Application.OpenForms
                                      If Dialog.Modal AndAlso TypeOf Dialog Is T Then
                                          ' The timer is stopped before Answer runs, so each call
                                          ' answers exactly one dialog, even if Answer takes
                                          ' longer than a tick.
                                          Tick.Stop()
                                          Try
                                              Answer(CType(Dialog, T))
                                          Catch
                                              ' A failed check inside the dialog closes it, so the test fails instead of hanging.
                                              Dialog.Close()
                                              Throw
                                          End Try
                                          ' Only the first matching dialog is answered; leaving
                                          ' the loop also stops walking OpenForms after Answer may
                                          ' have closed a form.
                                          Exit For
                                      End If
                                  Next
                              End Sub
        Tick.Start()
    End Sub

    ''' <summary>
    ''' Clicks OK on the next message box and gives back its text.
    ''' </summary>
    Private Shared Function OnMessageBox() As Func(Of String)
        ' Text is shared by both lambdas, so the returned function has a value only once the box
        ' has been answered. Callers therefore read it after the action that showed the box has
        ' returned. The box is a form with a private msgbox_text field, and setting DialogResult
        ' on a modal form closes it.
        Dim Text As String = Nothing
        OnDialog(Of Form)(Sub(Box)
                     Text = CStr(Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box))
                     Box.DialogResult = DialogResult.OK
                 End Sub)
        Return Function() Text
    End Function

    ''' <summary>
    ''' Arms an answer for the next modal form and then runs the Click handler named after the
    ''' picker box, such as txtOutputFolder_Click. The path is put into fbd.SelectedPath before
    ''' DialogResult is set, so it is already there when the handler goes on after the dialog
    ''' closes.
    ''' </summary>
    Private Shared Sub PickFolder(ByVal Main As frmMain, ByVal Picker As TextBox, ByVal Folder As String)
        OnDialog(Of Form)(Sub(Dialog)
                     Main.fbd.SelectedPath = Folder
                     Dialog.DialogResult = DialogResult.OK
                 End Sub)
        CallPrivate(Main, Picker.Name & "_Click", Picker, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub StartLoadsTheOptionsAndShowsTheProgramFolder()
        ' With no options file, the start falls back to the defaults checked below: the program
        ' folder with a trailing backslash as the working folder, 750 kbps video, and no forced
        ' transcoding.
        File.Delete(Root & "MP4TE.OPTION")
        Dim Main As frmMain = Start()
        Assert.Equal(Environment.CurrentDirectory & "\", Main.txtWorkingFolder.Text)
        Assert.Equal(VideoBitRate._750kpbs, Config.VideoBitRate)
        Assert.False(Config.ForceToTransCoding)
        Main.Close()

        ' The options dialog keeps its choices, they are saved, and the next start loads them.
        Main = Start()
        OnDialog(Of frmAdvanced)(Sub(Options)
                     Options.chkForceTranscode.Checked = True
                     ' The enum values are used directly as combo box indices, so this only works
                     ' while the item order in each combo box matches the order of the enum.
                     Options.cbVideoBitRate.SelectedIndex = VideoBitRate._1500kbps
                     Options.cbBitRate.SelectedIndex = AudioBitRate._160kbps
                     Options.btnOK.PerformClick()
                 End Sub)
        Main.btnConfig.PerformClick()
        Main.Close()
        ' Config is reset in memory between the close and the next start, so the values asserted
        ' afterwards can only have come from the saved options file.
        OPTION_Default()
        Main = Start()
        Assert.True(Config.ForceToTransCoding)
        Assert.Equal(VideoBitRate._1500kbps, Config.VideoBitRate)
        Assert.Equal(AudioBitRate._160kbps, Config.AudioBitRate)
        Main.Close()
        ' The options file is removed so that later tests start from the defaults again.
        File.Delete(Root & "MP4TE.OPTION")
    End Sub

    <Fact>
    Public Sub DroppedVideosShowTheirRowsWithTheSubtitlesBesideThem()
        Dim Folder As String = NewFolder("drop")
        MakeXvidAvi(Folder & "café.avi", "-c:a libmp3lame")
        WriteSrt(Folder & "café.srt")
        WriteSrt(Folder & "café [eng].srt")
        WriteSmi(Folder & "café [kor].smi")
        WriteSmi(Folder & "café.smi")
        MakeXvidAvi(Folder & "silent.avi", "-an")
        File.WriteAllText(Folder & "other.mkv", "")

        Dim Main As frmMain = Start()
        ' Four paths go in but only two rows come out: the second café.avi and the empty other.mkv
        ' leave no row.
        Drop(Main, Folder & "café.avi", Folder & "silent.avi", Folder & "other.mkv", Folder & "café.avi")

        Assert.Equal(2, Main.lvList.Items.Count)
        Assert.Equal("café.avi (320x240,XVID)", Main.lvList.Items(0).Text)
        Assert.Equal("1 track(s)", Main.lvList.Items(0).SubItems(1).Text)
        ' The subtitle column begins with the count of attached subtitles; only the prefix is
        ' checked, because more text follows the count.
        Assert.StartsWith("3 track(s) ", Main.lvList.Items(0).SubItems(2).Text)
        Assert.Equal("NO AUDIO", Main.lvList.Items(1).SubItems(1).Text)
        Assert.Equal("NO SUBTITLE", Main.lvList.Items(1).SubItems(2).Text)
        Dim Titles() As TITLE_RECORD = Lists(Main)(0).TITLE
        ' café.smi stands behind café.srt, which has the same name.
        Assert.Equal({"café.srt", "café [eng].srt", "café [kor].smi"}, Titles.Select(Function(T) Path.GetFileName(T.Filename.Replace("\", "/"))).ToArray)
        ' A bracketed tag in the subtitle's name becomes its language; a name with no tag gives
        ' "und".
        Assert.Equal({"und", "eng", "kor"}, Titles.Select(Function(T) T.Language).ToArray)
        Assert.True(File.Exists(Titles(2).Filename))
        Main.Close()
    End Sub

    <Fact>
    Public Sub TheTrackSelectorChangesTheRecordOnOkOnly()
        Dim Folder As String = NewFolder("selector")
        MakeXvidAvi(Folder & "movie.avi", "-c:a libmp3lame")
        WriteSrt(Folder & "movie.srt")
        WriteSmi(Folder & "movie [kor].smi")
        WriteSrt(Folder & "extra.srt")
        Dim Main As frmMain = Start()
        Drop(Main, Folder & "movie.avi")
        ' The row is selected and the message loop is run once so that the selection exists when
        ' the double-click handler looks for it.
        Main.lvList.SelectedIndices.Add(0)
        Application.DoEvents()

        OnDialog(Of frmTrackSelector)(Sub(Selector)
                     ' Item 0 of the default list is the video line, with its size set between
                     ' spaces; item 1 is the audio track, as the record checks at the end of the
                     ' test show.
                     Assert.Contains(" 320x240 ", CStr(Selector.clbDefault.Items(0)))
                     Selector.clbDefault.SetItemChecked(1, False)
                     Selector.btnCancel.PerformClick()
                 End Sub)
        ' The double-click handler opens the selector modally; the answer armed just above is what
        ' closes it.
        CallPrivate(Main, "lvList_DoubleClick", Main.lvList, EventArgs.Empty)
        ' The audio track was unchecked in the dialog, but Cancel leaves it checked in the record.
        Assert.True(Lists(Main)(0).AUDIO(0).Checked)
        ' The list is rebuilt after the dialog, so the row is selected again as a double-click does.
        Main.lvList.SelectedIndices.Add(0)

        OnDialog(Of frmTrackSelector)(Sub(Selector)
                     Selector.clbDefault.SetItemChecked(1, False)
                     Selector.clbAddon.SetItemChecked(1, False)
                     ' A dropped subtitle is added once, and the one already attached is not added again.
                     DropOn(Selector, "clbAddOn_DragDrop", Selector.clbAddon, Folder & "extra.srt", Folder & "extra.srt", Folder & "movie.srt")
                     ' The list keeps the check taken off before the drop.
                     Assert.Equal({0, 2}, Selector.clbAddon.CheckedIndices.Cast(Of Integer).ToArray)
                     Selector.clbAddon.SelectedIndex = 0
                     ' FindString returns the first item whose text starts with "[spa]", so the
                     ' language is picked by its tag rather than by its position in the list.
                     Selector.cbLanguage.SelectedIndex = Selector.cbLanguage.FindString("[spa]")
                     ' The font text is split into the name Tahoma and the size 9, as the
                     ' assertions on TITLE(0) show.
                     Selector.txtFont.Text = "Tahoma, 9pt"
                     Selector.btnApply.PerformClick()
                     ' Apply with no language chosen keeps the language.
                     Selector.cbLanguage.SelectedIndex = -1
                     Selector.cbLanguage.Text = ""
                     Selector.btnApply.PerformClick()
                     Selector.ClearAllToolStripMenuItem.PerformClick()
                     Assert.Empty(Selector.clbAddon.CheckedIndices)
                     Selector.SelectAllToolStripMenuItem.PerformClick()
                     ' Select All checks all three rows, the dropped extra.srt included.
                     Assert.Equal(3, Selector.clbAddon.CheckedIndices.Count)
                     Selector.clbAddon.SelectedIndex = 1
                     ' Row 1 is movie [kor].smi, so removing it leaves movie.srt and extra.srt, in
                     ' that order.
                     Selector.RemoveSelectedToolStripMenuItem.PerformClick()
                     Selector.btnOK.PerformClick()
                 End Sub)
        CallPrivate(Main, "lvList_DoubleClick", Main.lvList, EventArgs.Empty)

        Dim Record As TRACK_LIST_RECORD = Lists(Main)(0)
        ' Unchecking item 1 of the default list turned off AUDIO(0) and left the video checked.
        Assert.False(Record.AUDIO(0).Checked)
        Assert.True(Record.VIDEO.Checked)
        Assert.Equal({"movie.srt", "extra.srt"}, Record.TITLE.Select(Function(T) Path.GetFileName(T.Filename.Replace("\", "/"))).ToArray)
        Assert.Equal("spa", Record.TITLE(0).Language)
        Assert.Equal("Tahoma", Record.TITLE(0).FontName)
        Assert.Equal(9.0F, Record.TITLE(0).FontSize)
        Assert.True(Record.TITLE(1).Checked)
        ' The row is rebuilt from the changed record, so it now reports two subtitles.
        Assert.StartsWith("2 track(s) ", Main.lvList.Items(0).SubItems(2).Text)
        Main.Close()
    End Sub

    <Fact>
    Public Sub TheListMenuClearsTheSelectedRowOrAll()
        Dim Folder As String = NewFolder("clear")
        Dim Main As frmMain = Start()
        ' MakeXvidAvi returns the path it wrote, so the three files can be made and dropped in one
        ' statement.
        Drop(Main, MakeXvidAvi(Folder & "one.avi", "-an"), MakeXvidAvi(Folder & "two.avi", "-an"), MakeXvidAvi(Folder & "three.avi", "-an"))
        Main.lvList.Items(1).Selected = True
        Main.ClearSelectedItemsToolStripMenuItem.PerformClick()
        ' Clearing the middle row takes its record out of LISTS and keeps the others in order.
        Assert.Equal({"one.avi", "three.avi"}, Lists(Main).Select(Function(L) Path.GetFileName(L.VIDEO.Filename)).ToArray)
        Assert.Equal(2, Main.lvList.Items.Count)
        Assert.StartsWith("three.avi", Main.lvList.Items(1).Text)
        Main.ClearAllToolStripMenuItem.PerformClick()
        ' Clear All leaves LISTS as Nothing, not as an empty array.
        Assert.Null(Lists(Main))
        Assert.Equal(0, Main.lvList.Items.Count)
        Main.Close()
    End Sub

    ''' <summary>
    ''' Re-reads a written MP4 with the MP4 reader and checks the subtitle languages in track order.
    ''' Every subtitle track must have alternate group 2 in its tkhd box and the handler subtype
    ''' "sbtl" in its hdlr box.
    ''' </summary>
    Private Shared Sub AssertSubtitlesMarked(ByVal Filename As String, ByVal ParamArray Languages() As String)
        Dim Made As New MP4(Filename)
        Dim List As TRACK_LIST_RECORD = Made.TRACKLIST
        Assert.Equal(Languages, List.TITLE.Select(Function(T) T.Language).ToArray)
        For Each Title As TITLE_RECORD In List.TITLE
            Assert.Equal(CShort(2), CType(Made.TRACK(Title.TrackID).tkhd.DATA, MP4.tkhd_record).alternate_group)
            Assert.Equal("sbtl", CType(Made.TRACK(Title.TrackID).hdlr.DATA, MP4.hdlr_record).subtype)
        Next
    End Sub

    <Fact>
    Public Sub BatchRemuxesAndMuxesAvisAndSkipsAVideoThatNeedsTranscoding()
        Dim Folder As String = NewFolder("batch")
        Dim Output As String = NewFolder("batch-out")
        Dim Work As String = NewFolder("batch-work")
        MakeXvidAvi(Folder & "movie.avi", "-c:a libmp3lame")
        WriteSrt(Folder & "movie.srt")
        WriteSmi(Folder & "movie [kor].smi")
        MakeXvidAvi(Folder & "silent.avi", "-an")
        WriteSrt(Folder & "silent [eng].srt")
        ' A main-profile H.264 MP4 needs transcoding, and the defaults do not force it, so this
        ' file is the one the batch counts as an error.
        MakeH264Mp4(Folder & "main.mp4", Profile:="main")
        WriteSrt(Folder & "main.srt")

        Dim Main As frmMain = Start()
        ' The defaults are restored after the start, so the batch runs without forced transcoding
        ' whatever an earlier test saved.
        OPTION_Default()
        PickFolder(Main, Main.txtOutputFolder, Output.TrimEnd("/"c))
        PickFolder(Main, Main.txtWorkingFolder, Work.TrimEnd("/"c))
        ' The folder is chosen without a trailing separator, and the box adds a backslash to it.
        Assert.Equal(Work.TrimEnd("/"c) & "\", Main.txtWorkingFolder.Text)
        Main.txtFilenameHeader.Text = "new_"
        Drop(Main, Folder & "movie.avi", Folder & "silent.avi", Folder & "main.mp4")
        ' The summary box is armed before Generate, since Generate only returns once that box has
        ' been closed.
        Dim Summary As Func(Of String) = OnMessageBox()
        Main.btnGenerate.PerformClick()

        Assert.Equal("Total   = 3" & vbNewLine & "Success = 2" & vbNewLine & "Error   = 1", Summary())
        ' COMMON is qualified with NORRALIN because MP4TE has a COMMON of its own. The file name
        ' header is put in front of the output name, and the output takes an upper-case .MP4
        ' extension.
        Dim Movie As TRACK_LIST_RECORD = New NORRALIN.COMMON().LOAD_VIDEO(Output & "new_movie.MP4")
        Assert.Equal("mp4v", Movie.VIDEO.Format)
        Assert.Equal("mp4a", Movie.AUDIO(0).Format)
        AssertSubtitlesMarked(Output & "new_movie.MP4", "und", "kor")
        Assert.Null(New NORRALIN.COMMON().LOAD_VIDEO(Output & "new_silent.MP4").AUDIO)
        AssertSubtitlesMarked(Output & "new_silent.MP4", "eng")
        Assert.False(File.Exists(Output & "new_main.MP4"))
        ' Temporaries go to the working folder and are removed; only the skipped file's remains.
        Assert.Equal({"$$0000$$.srt"}, Directory.GetFiles(Work).Select(Function(F) Path.GetFileName(F)).ToArray)
        Assert.Equal({"new_movie.MP4", "new_silent.MP4"}, Directory.GetFiles(Output).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F).ToArray)
        Main.Close()
    End Sub

    <Fact>
    Public Sub ABatchStopsBeforeTheNextFileAndKeepsItsList()
        Dim Folder As String = NewFolder("stop")
        Dim Main As frmMain = Start()
        OPTION_Default()
        Drop(Main, MakeXvidAvi(Folder & "one.avi", "-an"), MakeXvidAvi(Folder & "two.avi", "-an"))
        ' A mux progress line with no count in it moves no bar.
        Dim Process As FieldInfo = GetType(frmMain).GetField("FORM_PROCESS", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' A status window is put in FORM_PROCESS just for this one call, so Message has a progress
        ' window to update. It is cleared again straight after, so that Generate builds its own
        ' window.
        Process.SetValue(Main, New frmProcess)
        CallPrivate(Main, "Message", "Importing ISO File: one.avi", "mp4box")
        Process.SetValue(Main, Nothing)

        ' Clear All and Generate do nothing while the batch runs; Cancel stops it.
        Dim Busy As New Timer With {.Interval = 100}
        AddHandler Busy.Tick, Sub()
                                  ' The open windows are copied with ToArray before any clicks,
                                  ' and the timer is stopped at once, so the three clicks happen
                                  ' only once, while the batch window is open.
                                  For Each Status As frmProcess In Application.OpenForms.OfType(Of frmProcess).ToArray
                                      Busy.Stop()
                                      Main.ClearAllToolStripMenuItem.PerformClick()
                                      Main.btnGenerate.PerformClick()
                                      Status.btnCancel.PerformClick()
                                  Next
                              End Sub
        Busy.Start()
        Dim Summary As Func(Of String) = OnMessageBox()
        Main.btnGenerate.PerformClick()

        ' The summary reports the interruption, the list is kept, and one.avi still finished. With
        ' the default options its output lands beside the source with "_" in front of the name,
        ' while two.avi is never made.
        Assert.Equal("Process has been interrupted by user !!!", Summary())
        Assert.Equal(2, Lists(Main).Length)
        Assert.True(File.Exists(Folder & "_one.MP4"))
        Assert.False(File.Exists(Folder & "_two.MP4"))
        Main.Close()
    End Sub

    <Fact>
    Public Sub BatchWithForcedTranscodingEncodesAnMp4()
        ' A folder name with a space in it reaches the tools whole.
        Dim Folder As String = NewFolder("transcode dir")
        ' The MP4 holds a subtitle track of its own (kor), and an .srt stands beside it.
        MakeH264Mp4(Folder & "main.mp4", WriteSrt(Folder & "own.srt"), "main")
        WriteSrt(Folder & "main [eng].srt")
        ' A video with no audio track is encoded with the automatic audio bit rate all the same.
        Make(Folder & "silent.mp4", "-c:v libx264 -profile:v main -pix_fmt yuv420p -an")

        Dim Main As frmMain = Start()
        OPTION_Default()
        ' These options are set after the defaults are restored, so they override them only for
        ' this batch.
        Config.ForceToTransCoding = True
        Config.VideoScreenSize = VideoScreenSize._480x320
        Drop(Main, Folder & "main.mp4", Folder & "silent.mp4")
        Dim Summary As Func(Of String) = OnMessageBox()
        Main.btnGenerate.PerformClick()

        Assert.Contains("Success = 2", Summary())
        Assert.Equal("avc1", New NORRALIN.COMMON().LOAD_VIDEO(Folder & "_silent.MP4").VIDEO.Format)
        Dim Made As TRACK_LIST_RECORD = New NORRALIN.COMMON().LOAD_VIDEO(Folder & "_main.MP4")
        Assert.Equal("avc1", Made.VIDEO.Format)
        ' The output size comes from the chosen screen size, 480x320, not from the size of the
        ' source.
        Assert.Equal(480, Made.VIDEO.Width)
        Assert.Equal(320, Made.VIDEO.Height)
        Assert.Equal("mp4a", Made.AUDIO(0).Format)
        ' The MP4's own kor track comes first, then the eng .srt that stands beside the file.
        AssertSubtitlesMarked(Folder & "_main.MP4", "kor", "eng")
        Main.Close()
        ' The options are reset again so that later tests do not inherit forced transcoding.
        OPTION_Default()
    End Sub

    <Fact>
    Public Sub TheProcessHelpersPassEveryLineAndCancelSafely()
        Dim Lines As New List(Of String)
        Dim Reader As New MP4TE.COMMON
        ' The command runs on its own thread, and each output line is handed to the callback. The
        ' lock keeps additions made from that thread in order with respect to this thread's reads.
        Reader.CreateThread("seq", "1 300", Sub(Text As String)
                                                 SyncLock Lines
                                                     Lines.Add(Text)
                                                 End SyncLock
                                             End Sub)
        Threading.SpinWait.SpinUntil(Function() Lines.Count >= 300, 10000)
        ' The short pause after the count reaches 300 gives any extra line time to arrive, so the
        ' exact comparison would catch it.
        Threading.Thread.Sleep(200)
        Assert.Equal(Enumerable.Range(1, 300).Select(Function(N) N.ToString).ToArray, Lines.ToArray)

        ' Cancel on a status window whose process has not started closes it.
        Dim Status As New frmStatus
        ' The status window's process was never started, so Cancel has nothing to stop and only
        ' disposes the window.
        CallPrivate(Status, "btnCancel_Click", Status.btnCancel, EventArgs.Empty)
        Assert.True(Status.IsDisposed)
    End Sub

End Class
