' Main window of a batch converter that gathers video files, with their audio and subtitle tracks,
' and turns each one into an MP4 using mencoder, ffmpeg and mp4box from the tools folder under the
' start-up directory. Dropped files go through PROCESS_VIDEO and PROCESS_TITLE into LISTS, and
' ListAdd rebuilds the list view from that array, so its rows and LISTS share the same indices.
' The Generate button runs STAGE_ALL_RUNNING, which takes each record in turn through PREPARE,
' SUBTITLE, one of TRANSCODING, REMUXING or MUXING, then FIXING and RENAME. FORM_PROCESS is set
' only while a batch runs. The clear commands check it and leave the list alone during a batch,
' and Message uses it to send tool output to the progress window.
Option Explicit On

Imports System.IO
Imports NORRALIN

Public Class frmMain
    ''' <summary>
    ''' One record per added video, kept in the same order as the rows of lvList. It is Nothing when
    ''' no file has been added.
    ''' </summary>
    Dim LISTS() As TRACK_LIST_RECORD
    ''' <summary>
    ''' Start-up folder, always ending in "\". The option file and the tool executables are found
    ''' under it.
    ''' </summary>
    Dim varRoot As String = ""
    ''' <summary>
    ''' Folder where intermediate audio, video and subtitle files are written. It is used as a plain
    ''' prefix, so it needs its trailing "\".
    ''' </summary>
    Dim varWork As String = ""
    ''' <summary>
    ''' Rows built by ListAdd from LISTS. They replace the whole list view on each rebuild.
    ''' </summary>
    Dim ITEMS() As ListViewItem
    Dim MI As New MediaInfo("", True)
    ''' <summary>
    ''' Shared helper used here for media probing (GET_INFO), for deciding whether a track must be
    ''' converted (NEED_TO_CONVERT) and for pattern file listing.
    ''' </summary>
    Dim TOOL_COMMON As New NORRALIN.COMMON(BYTE_ORDER.INTEL)
    ''' <summary>
    ''' Progress window of the running batch. It is not Nothing only between the start and the end
    ''' of STAGE_ALL_RUNNING, and Message, EventProcess and the clear commands all test it.
    ''' </summary>
    Dim FORM_PROCESS As frmProcess = Nothing


#Region " ScreenControl "
Private Sub ListScreen()
    lvList.FullRowSelect = True
    lvList.GridLines = True
    lvList.View = View.Details
    ' Each column starts at an equal third of the width; ListScreenAdjust then sets the final
    ' proportions.
    lvList.Columns.Add("VIDEO", lvList.Width \ 3, HorizontalAlignment.Left)
    lvList.Columns.Add("AUDIO", lvList.Width \ 3, HorizontalAlignment.Left)
    lvList.Columns.Add("TITLE", lvList.Width \ 3, HorizontalAlignment.Left)
    Call ListScreenAdjust()
End Sub
Private Sub ListScreenAdjust()
    ' Resize can fire before ListScreen has added the columns, so widths are only set once all
    ' three exist.
    If lvList.Columns.Count = 3 Then
        ' The columns take 58%, 12% and 30% of the control width. For example, a width of 500
        ' gives columns of 290, 60 and 150.
        lvList.Columns(0).Width = lvList.Width * 0.58
        lvList.Columns(1).Width = lvList.Width * 0.12
        lvList.Columns(2).Width = lvList.Width * 0.3
    End If
End Sub
Private Sub ListAdd()

    ' With no records, the cached rows are dropped and the view is left as it is.
    If LISTS Is Nothing Then ITEMS = Nothing : Exit Sub
    Dim INDEX As Integer
    Dim AUDIO, SUBTITLE As String

    ReDim ITEMS(0 To LISTS.Length - 1)
    For INDEX = 0 To LISTS.Length - 1

        ' The first column shows the file name followed by size and format, for example "clip.avi
        ' (720x480,<format>)".
        ITEMS(INDEX) = New ListViewItem(Path.GetFileName(LISTS(INDEX).VIDEO.Filename) & " (" & LISTS(INDEX).VIDEO.Width & "x" & LISTS(INDEX).VIDEO.Height & "," & LISTS(INDEX).VIDEO.Format & ")")

        If LISTS(INDEX).AUDIO Is Nothing Then
            ITEMS(INDEX).SubItems.Add("NO AUDIO")
        Else
            AUDIO = LISTS(INDEX).AUDIO.Length & " track(s)"
            ITEMS(INDEX).SubItems.Add(AUDIO)
        End If

        If LISTS(INDEX).TITLE Is Nothing Then
            ITEMS(INDEX).SubItems.Add("NO SUBTITLE")
        Else
            SUBTITLE = LISTS(INDEX).TITLE.Length & " track(s) "
            ' The subtitle column shows the track count followed by the full path of the first
            ' subtitle only.
            SUBTITLE = SUBTITLE & LISTS(INDEX).TITLE(0).Filename
            ITEMS(INDEX).SubItems.Add(SUBTITLE)
        End If
    Next

    ' The view is cleared and refilled inside BeginUpdate and EndUpdate, so the replacement is
    ' drawn once.
    lvList.BeginUpdate()
    lvList.Items.Clear()
    lvList.Items.AddRange(ITEMS)
    lvList.EndUpdate()    
End Sub
#End Region

#Region " Screen Main "

Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' The current directory at start-up becomes the root for the option file and for the "tools\"
    ' paths used by every stage.
    varRoot = My.Computer.FileSystem.CurrentDirectory
    If Not varRoot.EndsWith("\") Then varRoot &= "\"

    varWork = varRoot
    Call OPTION_Load(varRoot & "MP4TE.OPTION")
    txtWorkingFolder.Text = varWork

    Call ListScreen()

    Me.Text = My.Application.Info.Title & "  ver " & My.Application.Info.Version.ToString & " (experimental) "

End Sub

Private Sub txtOutputFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtOutputFolder.Click
    ' An output folder beginning with "{" means "next to each source file" (see
    ' STAGE_000_PREPARE), so the dialog opens at the current directory instead.
    If txtOutputFolder.Text.StartsWith("{") Then fbd.SelectedPath = CurDir() Else fbd.SelectedPath = txtOutputFolder.Text
    fbd.ShowNewFolderButton = True
    If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then txtOutputFolder.Text = fbd.SelectedPath
    ' The trailing "\" is added even when the dialog is cancelled, so later code can concatenate a
    ' file name directly.
    If Not txtOutputFolder.Text.EndsWith("\") Then txtOutputFolder.Text &= "\"
End Sub
Private Sub txtWorkingFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtWorkingFolder.Click
    fbd.SelectedPath = txtWorkingFolder.Text
    fbd.ShowNewFolderButton = True
    If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then txtWorkingFolder.Text = fbd.SelectedPath
    ' A "{" placeholder is kept as typed; any real folder gets a trailing "\".
    If Not txtWorkingFolder.Text.StartsWith("{") Then If Not txtWorkingFolder.Text.EndsWith("\") Then txtWorkingFolder.Text &= "\"
    ' varWork follows the text box after every click, whether or not the dialog was confirmed.
    varWork = txtWorkingFolder.Text
End Sub

Private Sub lvList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvList.DoubleClick
    Dim f As New frmTrackSelector
    ' The selected row index is also the LISTS index, because ListAdd builds the rows in LISTS
    ' order.
    f.__record = LISTS(lvList.SelectedIndices(0))
    f.StartPosition = FormStartPosition.CenterParent
    ' The edited record replaces the stored one only on OK, and the list is rebuilt in both cases.
    If f.ShowDialog() = Windows.Forms.DialogResult.OK Then LISTS(lvList.SelectedIndices(0)) = f.__record
    f.Dispose()
    Call ListAdd()
End Sub
Private Sub lvList_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles lvList.DragDrop
    ' FileDrop data is an array of full paths, one for each dropped item.
    Dim files() As String = e.Data.GetData(DataFormats.FileDrop, False)
    Dim Filename As String
    Dim Index As Integer

    For Index = 0 To files.Length - 1
        Filename = ("" & files(Index)).Trim
        ' PROCESS_VIDEO appends a new record only on success. When it does, that record is the
        ' last element, and subtitles found beside the video are attached to it.
        If PROCESS_VIDEO(Filename) Then
            ' The folder and the bare name are passed separately, so inside PROCESS_TITLE the
            ' directory part of the bare name is empty and the search stays in the video's folder.
            LISTS(LISTS.Length - 1).TITLE = PROCESS_TITLE(Path.GetDirectoryName(Filename), Path.GetFileName(Filename), LISTS(LISTS.Length - 1).TITLE)
        End If
    Next

    Call ListAdd()

End Sub
Private Sub lvList_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles lvList.DragOver
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
        ' Any drag that carries files is accepted. The file type is checked later by
        ' PROCESS_VIDEO.
        e.Effect = DragDropEffects.All
    Else
        e.Effect = DragDropEffects.None
    End If
End Sub
Private Sub lvList_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles lvList.Resize
    Call ListScreenAdjust()
End Sub
Private Sub ClearAllToolStripMenuItem_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearAllToolStripMenuItem.Click
    ' The list stays as it is while a batch runs through it.
    If FORM_PROCESS IsNot Nothing Then Exit Sub
    lvList.Items.Clear()
    LISTS = Nothing
End Sub
Private Sub ClearSelectedItemsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSelectedItemsToolStripMenuItem.Click
    Dim INDEX As Integer

    ' Only the first selected row is removed, even when several rows are selected.
    If lvList.SelectedItems.Count <= 0 Or FORM_PROCESS IsNot Nothing Then Exit Sub

    ' An empty LISTS array, which is what remains after the last entry is removed below, is reset
    ' to Nothing here.
    If LISTS.Length = 0 And lvList.SelectedIndices(0) = 0 Then
        LISTS = Nothing
    Else
        If lvList.SelectedIndices(0) <= LISTS.Length - 1 Then

            ' Entries after the removed index shift down one place, and then the array shrinks by
            ' one. Removing the only entry therefore leaves an empty array rather than Nothing.
            For INDEX = lvList.SelectedIndices(0) To LISTS.Length - 2
                LISTS(INDEX) = LISTS(INDEX + 1)
            Next

            ReDim Preserve LISTS(0 To LISTS.Length - 2)
        End If
    End If

    ' The row is removed directly instead of rebuilding the list, which keeps rows and LISTS
    ' aligned after the shift above.
    lvList.Items.RemoveAt(lvList.SelectedIndices(0))

End Sub

Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
    Call STAGE_ALL_RUNNING()
End Sub
Private Sub btnConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfig.Click
    Dim f As New frmAdvanced

    f.ShowDialog()
    ' Options are written back to the file in the root folder after the dialog closes, whatever
    ' way it was closed.
    Call OPTION_Save(varRoot & "MP4TE.OPTION")

End Sub

#End Region

#Region " Screen Process "

''' <summary>
''' Sends one line of tool output or one status command to the progress window. An ID beginning with
''' "system" is a command, and any other ID names the tool whose output is parsed for progress.
''' </summary>
Private Sub Message(ByVal Text As String, Optional ByVal ID As String = "system_log")
    ' The tools call back from their reader threads: the call is handed over to this form's thread.
    If InvokeRequired Then Invoke(New MethodInvoker(Sub() Message(Text, ID))) : Exit Sub
    Dim ITEM As String
    Dim VALUES(), LIST() As String
    Dim INDEX As Integer

    If FORM_PROCESS IsNot Nothing Then
        If ID.StartsWith("system") Then
            ' The "system_" prefix is 7 characters long. For example, "system_value" gives the
            ' command "value".
            ITEM = ID.Substring(7, ID.Length - 7)
            If ITEM = "message" Then
                FORM_PROCESS.__message = Text
            ElseIf ITEM = "value" Then
                ' Numeric commands go through CInt, so the text must be a whole number such as "0"
                ' or "100".
                FORM_PROCESS.__value = CInt(Text)
            ElseIf ITEM = "maximum" Then
                FORM_PROCESS.__maximum = CInt(Text)
            ElseIf ITEM = "log_clear" Then
                FORM_PROCESS.__log_clear()
            ElseIf ITEM = "log_save" Then
                FORM_PROCESS.__log_save(Text)
            ElseIf ITEM = "filename" Then
                FORM_PROCESS.__filename = Text
            ElseIf ITEM = "task" Then
                FORM_PROCESS.__task = CInt(Text)
            ElseIf ITEM = "tasks" Then
                FORM_PROCESS.__tasks = CInt(Text)
            Else
                ' Unknown system commands, including the default "system_log", are written to the
                ' log with their full ID.
                FORM_PROCESS.__log = ID & " --> " & Text
            End If
        Else

            Select Case ID
                Case "ffmpeg"

                    ' Progress comes from the "time=" token. For example, "time=12.34" sets
                    ' __value to 12340, which is compared with the maximum taken from the audio
                    ' track length.
                    If InStr(Text & "", "time=") > 0 Then
                        LIST = Text.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
                        For INDEX = 0 To LIST.Length - 1
                            ' Val reads the leading number and ignores any text after it, so a
                            ' token with a unit suffix still gives a number.
                            If LIST(INDEX).StartsWith("time=") Then FORM_PROCESS.__value = Val(LIST(INDEX).Replace("time=", "")) * 1000
                        Next
                    End If

                Case "mp4box"
                    If Not Text Is Nothing Then
                        ' Only lines starting with "importing" or "iso", in any letter case, are
                        ' read for progress.
                        If Text.ToLower.StartsWith("importing") Or Text.ToLower.StartsWith("iso") Then
                            LIST = Text.Trim.Split(" ")
                            If LIST IsNot Nothing Then
                                ' The last token carries "current/total". For example, "(12/100)"
                                ' becomes "12" and "100", which set value 12 of maximum 100.
                                VALUES = LIST(LIST.Length - 1).Replace("(", "").Replace(")", "").Split("/")
                                ' A last token with no "/" carries no progress.
                                If VALUES.Length > 1 Then
                                    FORM_PROCESS.__maximum = Val(VALUES(1))
                                    FORM_PROCESS.__value = Val(VALUES(0))
                                End If
                            End If
                        End If
                    End If
                Case "mencoder"
                    If Not Text Is Nothing Then
                        'Pos: 401.8s   47f ( 3%)
                        If InStr(Text, "%)") > 0 Then
                            ' Splitting "Pos: 401.8s   47f ( 3%)" on "(" and "%" gives "Pos:
                            ' 401.8s   47f ", " 3" and ")". The second piece, " 3", becomes a
                            ' value of 3 on a scale of 100.
                            LIST = Text.Split(New String() {"(", "%"}, StringSplitOptions.RemoveEmptyEntries)
                            FORM_PROCESS.__maximum = 100
                            FORM_PROCESS.__value = CInt(LIST(1))
                        End If
                    End If
                Case Else

            End Select

            ' Tool lines are logged after their progress is read, whether or not they held any
            ' progress.
            FORM_PROCESS.__log = ID & " --> " & Text
        End If

        FORM_PROCESS.Refresh()
    End If

    ' Every message also goes to the console, including those sent when no batch is running.
    System.Console.WriteLine(ID & " --> " & Text)

    ' The batch runs on the UI thread, so pending window messages are processed here between tool
    ' outputs.
    Application.DoEvents()
End Sub
Private Sub EventProcess()
    ' Same hand-off as in Message. The call runs on this form's thread, refreshes the progress
    ' window if a batch is running, and processes pending window messages.
    If InvokeRequired Then Invoke(New MethodInvoker(AddressOf EventProcess)) : Exit Sub
    If FORM_PROCESS IsNot Nothing Then
        FORM_PROCESS.Refresh()
    End If
    Application.DoEvents()
End Sub

#End Region

#Region " Stage Process "

''' <summary>
''' Fills in all target and intermediate file names for one record and decides which tracks must be
''' converted. The updated copy is returned and stored back into LISTS by STAGE_ALL_RUNNING.
''' </summary>
Private Function STAGE_000_PREPARE(ByVal RECORD As TRACK_LIST_RECORD) As TRACK_LIST_RECORD
    Dim INDEX As Integer
    Dim FOLDER As String = txtOutputFolder.Text.Trim

    If txtOutputFolder.Text.Trim.StartsWith("{") Then
        ' With a "{" placeholder, the output goes next to the source. For example, "D:\v\clip.avi"
        ' with header "ip_" gives "D:\v\ip_clip.MP4" and the temporary file "D:\v\$$TEMP$$.MP4".
        FOLDER = Path.GetDirectoryName(Path.GetFullPath(RECORD.VIDEO.Filename))
    End If
    FOLDER = FOLDER & IIf(FOLDER.EndsWith("\"), "", "\")

    RECORD.Filename = FOLDER & txtFilenameHeader.Text & Path.GetFileNameWithoutExtension(RECORD.VIDEO.Filename) & ".MP4"
    ' The whole mux is written to this temporary name first. STAGE_004_RENAME then moves it onto
    ' Filename.
    RECORD.TemporaryFilename = FOLDER & "$$TEMP$$.MP4"

    RECORD.VIDEO.ReasonToConvert = TOOL_COMMON.NEED_TO_CONVERT(RECORD.VIDEO)


    ' A ReasonToConvert of NONE means the track is used as it is. Its temporary name equals the
    ' source name, and that equality is what stops STAGE_004 from deleting the input file.
    If RECORD.VIDEO.ReasonToConvert = REASON_TO_CONVERT.NONE Then
        RECORD.VIDEO.NeedToConvert = False
        RECORD.VIDEO.TemporaryFilename = RECORD.VIDEO.Filename
    Else
        RECORD.VIDEO.NeedToConvert = True
        ' A converted video always uses "$$0000$$.MP4" in the working folder, so records processed
        ' one after another reuse the same name.
        RECORD.VIDEO.TemporaryFilename = varWork & "$$0000$$.MP4"
    End If

    If RECORD.AUDIO IsNot Nothing Then
        For INDEX = 0 To RECORD.AUDIO.Length - 1
            RECORD.AUDIO(INDEX).ReasonToConvert = TOOL_COMMON.NEED_TO_CONVERT(RECORD.AUDIO(INDEX))

            If RECORD.AUDIO(INDEX).ReasonToConvert = REASON_TO_CONVERT.NONE Then
                RECORD.AUDIO(INDEX).NeedToConvert = False
                RECORD.AUDIO(INDEX).TemporaryFilename = RECORD.AUDIO(INDEX).Filename
            Else
                RECORD.AUDIO(INDEX).NeedToConvert = True
                ' Format with "$$0000$$" gives the track index padded to four digits between
                ' literal "$$" marks. For example, index 1 gives "$$0001$$.AAC".
                RECORD.AUDIO(INDEX).TemporaryFilename = varWork & Format(INDEX, "$$0000$$") & ".AAC"
            End If
        Next
    End If

    If RECORD.TITLE IsNot Nothing Then
        For INDEX = 0 To RECORD.TITLE.Length - 1
            ' MP4 and M4V subtitle sources are used in place. SRT and SMI sources get a temporary
            ' SRT in the working folder, and other extensions keep the temporary name given when
            ' they were added.
            Select Case Path.GetExtension(RECORD.TITLE(INDEX).Filename.ToLower)
                Case ".mp4", ".m4v"
                    RECORD.TITLE(INDEX).TemporaryFilename = RECORD.TITLE(INDEX).Filename
                Case ".srt", ".smi"
                    RECORD.TITLE(INDEX).TemporaryFilename = varWork & Format(INDEX, "$$0000$$") & ".srt"
            End Select
        Next
    End If

    ' The error state is reset each time a record is prepared.
    RECORD.SkipByError = False
    RECORD.ErrorMessage = ""

    Return RECORD

End Function
''' <summary>
''' Converts every checked SRT or SMI subtitle of the record into its temporary SRT file before any
''' muxing. It returns False on the first subtitle that cannot be read, saved or recognised, and the
''' batch then skips the record.
''' </summary>
Private Function STAGE_001_SUBTITLE(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    Dim INDEX As Integer
    ' One parser object is reused for all subtitle tracks of the record; each load reads a new
    ' file into it.
    Dim S As New SUBTITLE
    Dim FORMAT As String

    If RECORD.TITLE IsNot Nothing Then
        For INDEX = 0 To RECORD.TITLE.Length - 1

            If RECORD.TITLE(INDEX).Checked Then

                Message(RECORD.TITLE(INDEX).Filename, "system_filename")
                ' The maximum is the track Length, which PROCESS_TITLE sets to 0 when the track is
                ' added.
                Message(RECORD.TITLE(INDEX).Length.ToString, "system_maximum")
                Message("0", "system_value")

                FORMAT = Path.GetExtension(RECORD.TITLE(INDEX).Filename.ToLower)

                Select Case FORMAT
                    Case ".smi"
                        Message("CONVERT SMI Title to SRT UTF-8 Format", "system_message")

                        If S.SMI_LOAD(RECORD.TITLE(INDEX).Filename) Then
                            ' An SMI file is loaded by its own reader and then saved in SRT form
                            ' to the temporary name chosen by STAGE_000_PREPARE.
                            If Not S.SRT_SAVE(RECORD.TITLE(INDEX).TemporaryFilename, True) Then
                                Message("ERROR : Can not save '" & RECORD.TITLE(INDEX).Filename & "'")
                                Return False
                            End If
                        Else
                            Message("ERROR : Can not open '" & RECORD.TITLE(INDEX).Filename & "'")
                            Return False
                        End If
                    Case ".srt"
                        Message("CONVERT to SRT UTF-8 Format", "system_message")

                        If S.SRT_LOAD(RECORD.TITLE(INDEX).Filename) Then
                            If Not S.SRT_SAVE(RECORD.TITLE(INDEX).TemporaryFilename, True) Then
                                Message("ERROR : Can not save '" & RECORD.TITLE(INDEX).Filename & "'")
                                Return False
                            End If
                        Else
                            Message("ERROR : Can not open '" & RECORD.TITLE(INDEX).Filename & "'")
                            Return False
                        End If
                    Case ".mp4", ".m4v"
                        ' An MP4's own subtitle track is added from the MP4 as it is.
                    Case Else
                        Message("ERROR : Unknown format '" & RECORD.TITLE(INDEX).Filename & "'")
                        Return False
                End Select
            End If
        Next
    End If

    Return True

End Function
''' <summary>
''' Re-encodes video and audio together with mencoder straight into the record's temporary MP4, then
''' adds the subtitle tracks to that same file with mp4box. Encoder settings come from Config and
''' from the probed source values.
''' </summary>
Private Function STAGE_001_TRANSCODING(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    Dim MENCODER As New MENCODER(varRoot & "tools\mencoder.exe")
    Dim MP4BOX As MP4BOX
    Dim param() As String

    'PUT CALL BACK INTO MENCODER.EXE
    MENCODER.__callback(AddressOf Message, AddressOf EventProcess)
    ' SELECT TRANSFORMATION OPTION

    Select Case Config.VideoBitRate
        Case VideoBitRate._Automatic
            ' Automatic video bit rate is capped at 1500 kbps. For example, 2,000,000 bps gives
            ' 1500, and 800,000 bps gives 800.
            If RECORD.VIDEO.Bitrate > 1500000 Then
                MENCODER.__opt_video_bitrate = 1500
            Else
                MENCODER.__opt_video_bitrate = RECORD.VIDEO.Bitrate \ 1000
            End If
        Case Else
            ' The number comes from the enum member name with "_" and "kbps" or "kpbs" removed.
            ' Renaming the members breaks this conversion.
            MENCODER.__opt_video_bitrate = Config.VideoBitRate.ToString.Replace("_", "").Replace("kpbs", "").Replace("kbps", "")
    End Select

    Select Case Config.VideoTransCodeMethod
        Case VideoTransCodeMethod._H264_FAST
            MENCODER.__opt_video_codec = MENCODER.VIDEO_CODEC.X264
            MENCODER.__opt_video_level = 3.0
            MENCODER.__opt_video_CABAC = False
            MENCODER.__opt_video_SPEEDY = True
        Case VideoTransCodeMethod._H264
            MENCODER.__opt_video_codec = MENCODER.VIDEO_CODEC.X264
            MENCODER.__opt_video_level = 3.0
            MENCODER.__opt_video_CABAC = False
            MENCODER.__opt_video_SPEEDY = False
        Case VideoTransCodeMethod._XVID
            MENCODER.__opt_video_codec = MENCODER.VIDEO_CODEC.XVID
            MENCODER.__opt_video_BVOP = False
            MENCODER.__opt_video_SPEEDY = False
    End Select

    Select Case Config.VideoScreenSize
        Case VideoScreenSize._Automatic
            ' Automatic size only scales down wider sources, keeping the aspect ratio. For
            ' example, 1280x720 becomes 640x360, and sources 640 wide or less keep mencoder's
            ' default.
            If RECORD.VIDEO.Width > 640 Then
                MENCODER.__opt_video_width = 640
                MENCODER.__opt_video_height = CInt(RECORD.VIDEO.Height * 640 / RECORD.VIDEO.Width)
            End If
        Case Else
            ' The member name, with "_" removed, is split on "x" into width and height. For
            ' example, "_320x240" gives 320 and 240.
            param = Config.VideoScreenSize.ToString.Replace("_", "").Split("x")
            MENCODER.__opt_video_width = param(0)
            MENCODER.__opt_video_height = param(1)
    End Select

    If Config.MultiThreadsForH264 Then
        ' Multi-threading sets a fixed count of 4 threads.
        MENCODER.__opt_video_thread = 4
    End If

    MENCODER.__opt_video_globalheader = True

    MENCODER.__opt_audio_codec = MENCODER.AUDIO_CODEC.AAC
    MENCODER.__opt_audio_normalize = True
    MENCODER.__opt_audio_quality = 5

    Select Case Config.AudioBitRate
        Case AudioBitRate._Automatic
            ' CHECK IF AUDIO RATE > 160K = 160K 
            '       IF AUDIO RATE < 160K = SELECT ORIGINAL
            ' With no audio track the encoder keeps its own bit rate.
            If RECORD.AUDIO Is Nothing Then Exit Select
            ' Automatic audio bit rate uses the first audio track only, capped at 160 kbps. For
            ' example, 192,000 bps gives 160, and 128,000 bps gives 128.
            If RECORD.AUDIO(0).BitRate > 160000 Then
                MENCODER.__opt_audio_bitrate = 160
            Else
                MENCODER.__opt_audio_bitrate = RECORD.AUDIO(0).BitRate \ 1000
            End If
        Case Else
            MENCODER.__opt_audio_bitrate = Config.AudioBitRate.ToString.Replace("_", "").Replace("kpbs", "").Replace("kbps", "")
    End Select


    ' ADD SOURCE & TARGET FILENAME
    MENCODER.__opt_input_filename = RECORD.VIDEO.Filename
    ' The encoder writes directly to the record's temporary MP4, so the subtitle step below and
    ' FIXING both work on that file.
    MENCODER.__opt_output_filename = RECORD.TemporaryFilename
    Message(RECORD.VIDEO.Filename, "system_filename")
    Message("Transcoding Video & Audio using MENCODER", "system_message")
    Message("100", "system_maximum")
    Message("0", "system_value")
    ' RUN TRANSCODING PROCESS
    If MENCODER.__transcoding(RECORD, True) Then
        ' With no subtitle tracks, the transcoded file is complete at this point.
        If RECORD.TITLE Is Nothing Then
            Return True
        Else
            'MUX SUBTITLE
            MP4BOX = New MP4BOX(varRoot & "tools\mp4box.exe")

            MP4BOX.__callback(AddressOf Message, AddressOf EventProcess)
            MP4BOX.__opt_ipod = chkOptimize.Checked
            MP4BOX.__opt_output_filename = RECORD.TemporaryFilename
            Message("MUX Subtitle Into Converted Media using MP4BOX", "system_message")
            Message("0", "system_value")
            ' The add step appends to the file mencoder produced. Its result becomes the stage
            ' result.
            Return MP4BOX.__adding(RECORD.TITLE, True, Double.MaxValue)
        End If
    Else
        Return False
    End If

End Function
''' <summary>
''' Used when the video can be kept as it is but some audio must change. Each audio track that needs
''' converting is turned into AAC with ffmpeg, and then mp4box muxes video, audio and subtitles into
''' the temporary MP4.
''' </summary>
Private Function STAGE_001_REMUXING(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    Dim FFMPEG As FFMPEG
    Dim MP4BOX As MP4BOX
    Dim AUDIO_BITRATE As Integer
    Dim FORMAT As String
    Dim INDEX As Integer

    'MUX AUDIO TO AAC
    If RECORD.AUDIO IsNot Nothing Then
        FFMPEG = New FFMPEG(varRoot & "tools\ffmpeg.exe")

        FFMPEG.__CallBack(AddressOf Message, AddressOf EventProcess)

        For INDEX = 0 To RECORD.AUDIO.Length - 1
            If RECORD.AUDIO(INDEX).NeedToConvert Then
                FORM_PROCESS.__value = 0
                FORM_PROCESS.__maximum = CInt(RECORD.AUDIO(INDEX).Length)
                'REMUXING AUDIO STREAM

                Message(RECORD.AUDIO(INDEX).Filename, "system_filename")
                Message("0", "system_value")
                Message(RECORD.AUDIO(INDEX).Length.ToString, "system_maximum")

                ' Bit rates here are in bits per second, unlike the kbps values given to mencoder.
                AUDIO_BITRATE = RECORD.AUDIO(INDEX).BitRate
                Select Case Config.AudioBitRate
                    Case AudioBitRate._Automatic
                        ' Automatic mode caps the rate at 160000 bps and otherwise keeps the
                        ' source rate.
                        If AUDIO_BITRATE > 160000 Then AUDIO_BITRATE = 160000
                    Case Else
                        ' ffmpeg's -ab takes bits per second.
                        AUDIO_BITRATE = Config.AudioBitRate.ToString.Replace("_", "").Replace("kpbs", "").Replace("kbps", "") * 1000
                End Select


                FORMAT = Path.GetExtension(RECORD.AUDIO(INDEX).Filename.ToLower)
                Select Case FORMAT
                    Case ".avi"
                        Message("CONVERT Audio Stream to AAC format using FFMPEG.EXE", "system_message")
                        ' AVI audio is always extracted and converted into the temporary AAC name
                        ' set by STAGE_000_PREPARE.
                        FFMPEG.__DEMUX_AUDIO_IN_AVI(RECORD.AUDIO(INDEX), AUDIO_BITRATE, True) 'FORCE TO TEMPORARY
                    Case ".mp4", ".m4v"
                        Message("CONVERT Audio Stream in MP4 file", "system_message")
                        ' MP4 audio is re-encoded only when the target rate differs from the
                        ' source rate. Otherwise the source file itself is used, and because the
                        ' two names match again, STAGE_004_RENAME leaves that source file in
                        ' place.
                        If AUDIO_BITRATE <> RECORD.AUDIO(INDEX).BitRate Then
                            FFMPEG.__DEMUX_AUDIO_IN_MP4(RECORD.AUDIO(INDEX), AUDIO_BITRATE, True) 'FORCE TO TEMPORARY
                        Else
                            RECORD.AUDIO(INDEX).TemporaryFilename = RECORD.AUDIO(INDEX).Filename
                        End If
                End Select
            End If
        Next
    End If

    MP4BOX = New MP4BOX(varRoot & "tools\mp4box.exe")

    MP4BOX.__callback(AddressOf Message, AddressOf EventProcess)
    MP4BOX.__opt_ipod = chkOptimize.Checked
    MP4BOX.__opt_output_filename = RECORD.TemporaryFilename

    Message("MUX Video, Audio, and Subtitle Stream using MP4BOX", "system_message")
    Message("0", "system_value")

    ' mp4box reads each track's TemporaryFilename from the record, so the audio names changed
    ' above decide which files are muxed.
    Return MP4BOX.__muxing(RECORD, True, Double.MaxValue)
End Function
''' <summary>
''' Used when neither video nor audio needs converting. mp4box muxes the tracks as they are into the
''' record's temporary MP4.
''' </summary>
Private Function STAGE_001_MUXING(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    Dim MP4BOX As New MP4BOX(varRoot & "tools\mp4box.exe")

    'CALL BACK FROM MP4BOX.EXE
    MP4BOX.__callback(AddressOf Message, AddressOf EventProcess)

    'SET OPTION FOR MUX
    MP4BOX.__opt_ipod = chkOptimize.Checked

    'SET OUTPUT_FILENAME FOR MUX
    MP4BOX.__opt_output_filename = RECORD.TemporaryFilename

        Message("MUX Video, Audio, and Subtitle Stream using MP4BOX", "system_message")
        Message("0", "system_value")

        'MUX LIST
        Return MP4BOX.__muxing(RECORD, True, Double.MaxValue)

    End Function
''' <summary>
''' When tag modification is on, reopens the finished temporary MP4 and updates every subtitle
''' track: a new flag value, alternate group 2 and handler subtype "sbtl". It returns False only
''' when the temporary file is missing.
''' </summary>
Private Function STAGE_003_FIXING(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    'IF SUBTITLE TAG DESCRIPTION NEED TO MODIFY
    'SET TAG DESCRIPTION HANDLER IS TRACK = "text"
    'SET TAG DESCRIPTION TKHD ENABLE MP4.TRACK_ENABLED + TRACK_IN_PREVIEW

    'BECAUSE IPOD CONTAIN ONLY ONE AUDIO.VIDEO.SUBTITLE
    'AND DEFAULT FILTER BY TAG DESCRIPTION IF HANDLER IS SUBTITLE
    'AND TRACK SHOW IF TKHD HAVE FLAGS MP4.TRACK_ENABLED + TRACK_IN_PREVIEW
    'ONLY ONE SUITABLE SUBTITLE CAPTION LANGUAGE FOR DVD PLAYER IN IPOD

    If chkTagModify.Checked Then
        Dim ID, TRACK_INDEX, TRACK_COUNT As Integer
        Dim FLAGS() As Byte
        Dim RECORD_TK As MP4.TRACK_RECORD
        Dim TKHD As New MP4.tkhd_record
        Dim HDLR As New MP4.hdlr_record
        Dim MP4 As MP4
        Dim TRACKLIST As TRACK_LIST_RECORD

        If File.Exists(RECORD.TemporaryFilename) Then
            MP4 = New MP4(RECORD.TemporaryFilename)
            TRACKLIST = MP4.TRACKLIST

            If TRACKLIST.TITLE IsNot Nothing Then

                ' FLAGS holds one byte per track: video at index 0, then audio, then each edited
                ' subtitle track. TRACK_COUNT counts how many entries are filled.
                ReDim FLAGS(0 To MP4.TRACKS.Length - 1)
                TRACK_COUNT = 1

                'GET VIDEO FLAGS
                FLAGS(0) = TRACKLIST.VIDEO.Flags(2)

                'GET AUDIO FLAGS
                If TRACKLIST.AUDIO IsNot Nothing Then
                    For ID = 0 To TRACKLIST.AUDIO.Length - 1
                        FLAGS(ID + 1) = TRACKLIST.AUDIO(ID).Flags(2)
                        TRACK_COUNT = TRACK_COUNT + 1
                    Next
                End If


                For ID = 0 To TRACKLIST.TITLE.Length - 1
                    RECORD_TK = MP4.TRACK(TRACKLIST.TITLE(ID).TrackID)

                    TKHD = RECORD_TK.TKHD.DATA
                    HDLR = RECORD_TK.HDLR.DATA

                    Dim GROUP_TK As Byte = FLAGS(0)
                    ' Each subtitle takes one more than the largest flag byte so far. For example,
                    ' a video with 1 and two audio tracks with 1 give the first subtitle 2 and the
                    ' second subtitle 3.
                    For TRACK_INDEX = 1 To TRACK_COUNT - 1
                        If GROUP_TK < FLAGS(TRACK_INDEX) Then GROUP_TK = FLAGS(TRACK_INDEX)
                    Next

                    ' The new value is recorded so that the next subtitle track counts above it.
                    FLAGS(TRACK_COUNT) = GROUP_TK + 1

                    TRACK_COUNT = TRACK_COUNT + 1

                    TKHD.flags(2) = GROUP_TK + 1
                    TKHD.alternate_group = 2

                    HDLR.subtype = "sbtl"

                    RECORD_TK.TKHD.DATA = TKHD
                    RECORD_TK.HDLR.DATA = HDLR

                    ' The edited headers are assigned back through MP4.TRACK, keyed by the track
                    ' ID read from the header.
                    MP4.TRACK(TKHD.track_ID) = RECORD_TK

                    Message("Track # " & ID & " has been modified in '" & RECORD.TemporaryFilename & "'", "system_log")
                Next
            Else
                ' A file with no subtitle tracks needs no change.
                Return True
            End If
        Else
            Message("ERROR : File is not exist '" & RECORD.TemporaryFilename & "'", "system_log")
            Return False
        End If
    End If

    Return True

End Function
''' <summary>
''' Moves the temporary MP4 onto the final name and then removes every intermediate file that
''' differs from its source. The clean-up runs in Finally, so it happens even when the rename fails.
''' </summary>
Private Function STAGE_004_RENAME(ByVal RECORD As TRACK_LIST_RECORD) As Boolean
    Dim INDEX As Integer
    Try

        ' An existing output is deleted first, so the rename can take its name.
        If File.Exists(RECORD.Filename) Then Kill(RECORD.Filename)
        Rename(RECORD.TemporaryFilename, RECORD.Filename)

    Catch ex As Exception
        Message("ERROR : Can't change filename '" & RECORD.Filename & "'", "system_log")
        Return False
    Finally
        ' Each intermediate file is deleted only if its name differs from the source name. Tracks
        ' used in place share the source name, so source files are never deleted here.
        If Not RECORD.TemporaryFilename = RECORD.Filename Then
            If File.Exists(RECORD.TemporaryFilename) Then Kill(RECORD.TemporaryFilename)
        End If

        If Not RECORD.VIDEO.TemporaryFilename = RECORD.VIDEO.Filename Then
            If File.Exists(RECORD.VIDEO.TemporaryFilename) Then Kill(RECORD.VIDEO.TemporaryFilename)
        End If

        If RECORD.AUDIO IsNot Nothing Then

            For INDEX = 0 To RECORD.AUDIO.Length - 1
                If Not RECORD.AUDIO(INDEX).TemporaryFilename = RECORD.AUDIO(INDEX).Filename Then
                    If File.Exists(RECORD.AUDIO(INDEX).TemporaryFilename) Then Kill(RECORD.AUDIO(INDEX).TemporaryFilename)
                End If
            Next
        End If

        If RECORD.TITLE IsNot Nothing Then
            For INDEX = 0 To RECORD.TITLE.Length - 1
                If Not RECORD.TITLE(INDEX).TemporaryFilename = RECORD.TITLE(INDEX).Filename Then
                    ' Subtitle temporaries that were never written, such as unchecked tracks, are
                    ' skipped because they do not exist on disk.
                    If File.Exists(RECORD.TITLE(INDEX).TemporaryFilename) Then Kill(RECORD.TITLE(INDEX).TemporaryFilename)
                End If
            Next
        End If
    End Try

    Return True

End Function
''' <summary>
''' Runs every record in LISTS through the stages in order while showing frmProcess. It counts
''' records that reach a successful rename and finally reports totals or an interruption.
''' </summary>
Private Sub STAGE_ALL_RUNNING()

    ' A batch already running is not started again.
    If LISTS Is Nothing Or FORM_PROCESS IsNot Nothing Then Exit Sub

    Dim LIST_INDEX, LIST_SUCCESS As Integer
    Dim CONDITION_TRANSCODE As Boolean
    Dim CONDITION, CONDITION_DEMUXING As Boolean
    Dim AUDIO_INDEX As Integer

    ' Turns off the WinForms cross-thread check for the whole application. Tool callbacks reach
    ' frmProcess through Message and EventProcess, which run them on this form's thread.
    Control.CheckForIllegalCrossThreadCalls = False
    ' A non-Nothing FORM_PROCESS marks the batch as running. This blocks a second start and the
    ' list clear commands until the end of this method.
    FORM_PROCESS = New frmProcess

    ' __tasks is the total record count, and __task below is the 1-based number of the current
    ' record.
    FORM_PROCESS.__tasks = LISTS.Length
    FORM_PROCESS.Show()

    pb.Visible = True
    pb.Minimum = 0
    pb.Maximum = LISTS.Length

    LIST_SUCCESS = 0

    For LIST_INDEX = 0 To LISTS.Length - 1
        ' A stop asked for on the progress window ends the batch before the next file.
        If FORM_PROCESS.__stop Then Exit For

        FORM_PROCESS.__task = LIST_INDEX + 1
        FORM_PROCESS.__value = 0

        ' The prepared record is stored back, so the later stages and the final clean-up use the
        ' same temporary names.
        LISTS(LIST_INDEX) = STAGE_000_PREPARE(LISTS(LIST_INDEX))
        CONDITION = STAGE_001_SUBTITLE(LISTS(LIST_INDEX))

        CONDITION_TRANSCODE = False

        If Not CONDITION Then
            ' A subtitle that can not be converted leaves the record out, counted as an error.
        ElseIf Config.ForceToTransCoding Then
            If Config.ForceToUseOriginalIfCompatible Then
                'IF ALREADY PATCH iPod/iPhone
                If LISTS(LIST_INDEX).VIDEO.NeedToConvert Then
                    CONDITION_TRANSCODE = STAGE_001_TRANSCODING(LISTS(LIST_INDEX))
                Else
                    CONDITION_TRANSCODE = STAGE_001_REMUXING(LISTS(LIST_INDEX))
                End If
            Else
                'NO CONDITION TO ASK CONDITION VIDEO/AUDIO ALL OF THE AUDIO
                'MUST TRANSCODE & DEMUX IN SINGLE PROCESS
                CONDITION_TRANSCODE = STAGE_001_TRANSCODING(LISTS(LIST_INDEX))
            End If
        Else
            'ALWAYS DEMUX IF SOME AUDIO STREAM IS INCOMPATIBLE
            If LISTS(LIST_INDEX).VIDEO.NeedToConvert Then
                ' Without forced transcoding, a video that needs converting is not processed, and
                ' the record counts as an error.
                CONDITION_TRANSCODE = False
            Else
                CONDITION_DEMUXING = False
                ' Remuxing is chosen as soon as any one audio track needs converting. If none
                ' does, and also when there is no audio at all, plain muxing is used.
                If LISTS(LIST_INDEX).AUDIO IsNot Nothing Then
                    For AUDIO_INDEX = 0 To LISTS(LIST_INDEX).AUDIO.Length - 1
                        If LISTS(LIST_INDEX).AUDIO(AUDIO_INDEX).NeedToConvert Then
                            CONDITION_DEMUXING = True
                            Exit For
                        End If
                    Next
                End If

                If CONDITION_DEMUXING Then
                    CONDITION_TRANSCODE = STAGE_001_REMUXING(LISTS(LIST_INDEX))
                Else
                    CONDITION_TRANSCODE = STAGE_001_MUXING(LISTS(LIST_INDEX))
                End If
            End If
        End If

        If CONDITION_TRANSCODE Then
            ' FIXING and RENAME run only after a successful build step. A record counts as a
            ' success only when both of them succeed.
            If STAGE_003_FIXING(LISTS(LIST_INDEX)) Then
                If STAGE_004_RENAME(LISTS(LIST_INDEX)) Then
                    LIST_SUCCESS = LIST_SUCCESS + 1
                End If
            End If
        End If


        ' The main form's bar advances by one per record, whatever the record's result.
        pb.Value = LIST_INDEX + 1

        Me.Refresh()
        FORM_PROCESS.Refresh()
        Application.DoEvents()
    Next

    ' The stop flag is reset here, after the loop has ended.
    If FORM_PROCESS.__stop Then
        FORM_PROCESS.__stop = False
        MsgBox("Process has been interrupted by user !!!", MsgBoxStyle.OkOnly, "Information")
    Else
        ' Every record that did not count as a success is reported as an error, including records
        ' skipped because of their subtitles.
        MsgBox("Total   = " & LISTS.Length & vbNewLine & _
               "Success = " & LIST_SUCCESS & vbNewLine & _
               "Error   = " & LISTS.Length - LIST_SUCCESS, MsgBoxStyle.Information, "Job completed !!!")
    End If


    pb.Value = 0
    pb.Visible = False
    ' The progress window is disposed and FORM_PROCESS is cleared, which unlocks the list and
    ' allows the next batch.
    FORM_PROCESS.Dispose()
    FORM_PROCESS = Nothing

End Sub

#End Region

#Region " Process Video "

''' <summary>
''' Probes one file and, if its format is recognised and supported, appends its record to LISTS. It
''' returns True only in that case, and False for duplicates and for rejected formats.
''' </summary>
Public Function PROCESS_VIDEO(ByVal Filename As String) As Boolean
    Dim INDEX As Integer
    Dim RECORD As TRACK_LIST_RECORD
    Dim FORMAT As MEDIA_FORMAT

    ' CHECK IF FILES IS EXIST
    If LISTS IsNot Nothing Then
        For INDEX = 0 To LISTS.Length - 1
            ' A file already in the list, compared by full path ignoring letter case, is skipped
            ' without a message.
            If Filename.ToLower = LISTS(INDEX).VIDEO.Filename.ToLower Then
                Filename = "" : Exit For
            End If
        Next
    End If

    If Not Filename = "" Then
        'GET INFO
        RECORD = TOOL_COMMON.GET_INFO(Filename)

        FORMAT = RECORD.Format
        If FORMAT = NORRALIN.MEDIA_FORMAT.UNKNOWN Then
            ' When no batch is running, FORM_PROCESS is Nothing, so these errors reach only the
            ' console.
            Message("Error : Unknown file format '" & Filename)
        ElseIf FORMAT = NORRALIN.MEDIA_FORMAT.UNSUPPORTED Then
            Message("Error : Unsupported file format '" & Filename)
        ElseIf FORMAT = NORRALIN.MEDIA_FORMAT.INVALID Then
            Message("Error : Invalid file format '" & Filename)
        Else
            If LISTS Is Nothing Then
                ReDim LISTS(0 To 0)
            Else
                ' ReDim Preserve with the current length as upper bound grows the array by one
                ' element, keeping the existing records.
                ReDim Preserve LISTS(0 To LISTS.Length)
            End If

            LISTS(LISTS.Length - 1) = RECORD

            Return True
        End If

    End If

End Function
''' <summary>
''' Looks for subtitle files that share the video's base name in its folder and appends one
''' TITLE_RECORD for each to LIST, which may already hold entries. A name with a three-character
''' "[xxx]" tag gives the language, and SRT files take precedence over SMI files of the same base
''' name.
''' </summary>
Public Function PROCESS_TITLE(ByVal SubFolder As String, ByVal Filename As String, Optional ByVal LIST As TITLE_RECORD() = Nothing) As TITLE_RECORD()
    Dim Title_Name As String
    Dim TITLE_LIST(), TEMP_LIST() As String
    Dim Index, INDEX_TITLE As Integer

    Filename = ("" & Filename).Trim

    If Not Filename = "" Then
        SubFolder = SubFolder.Trim
        If Not SubFolder = "" Then
            If Not SubFolder.EndsWith("\") Then SubFolder = SubFolder & "\"
        End If

        ' The directory part of Filename is appended to SubFolder, so callers may pass either a
        ' folder plus a bare name or a path relative to SubFolder.
        SubFolder = SubFolder & Path.GetDirectoryName(Filename)
        If Not SubFolder = "" Then If Not SubFolder.EndsWith("\") Then SubFolder = SubFolder & "\"

        ' Title_Name is the bare base name. For "clip.avi" it is "clip".
        Title_Name = Path.GetFileNameWithoutExtension(Path.GetFullPath(Filename))

        If File.Exists(SubFolder & Title_Name & ".srt") Then
            TITLE_LIST = New String() {SubFolder & Title_Name & ".srt"}
        End If


        ' The bracketed variants such as "clip [eng].srt" are listed by pattern. The helper
        ' returns bare names, which are joined to SubFolder below.
        TEMP_LIST = TOOL_COMMON.__getfilelist(SubFolder, Title_Name & " [???].srt")

        If TEMP_LIST IsNot Nothing Then
            For Index = 0 To TEMP_LIST.Length - 1
                If TITLE_LIST Is Nothing Then
                    ReDim TITLE_LIST(0 To 0)
                Else
                    ReDim Preserve TITLE_LIST(0 To TITLE_LIST.Length)
                End If

                TITLE_LIST(TITLE_LIST.Length - 1) = SubFolder & TEMP_LIST(Index)
            Next
        End If

        Dim LIST_SORT() As String = Nothing

        If Not TITLE_LIST Is Nothing Then
            ' LIST_SORT holds the lower-case base names of the SRT files found, for the SMI
            ' duplicate check.
            ReDim LIST_SORT(0 To TITLE_LIST.Length - 1)
            For Index = 0 To TITLE_LIST.Length - 1
                LIST_SORT(Index) = Path.GetFileNameWithoutExtension(TITLE_LIST(Index)).ToLower
            Next
        End If

        TEMP_LIST = TOOL_COMMON.__getfilelist(SubFolder, Title_Name & " [???].smi")
        ' The SMI names are made into full paths before the plain "clip.smi" is added last.
        If TEMP_LIST IsNot Nothing Then TEMP_LIST = Array.ConvertAll(TEMP_LIST, Function(Name) SubFolder & Name)

        If File.Exists(SubFolder & Title_Name & ".smi") Then
            If TEMP_LIST Is Nothing Then
                TEMP_LIST = New String() {SubFolder & Title_Name & ".smi"}
            Else
                ReDim Preserve TEMP_LIST(0 To TEMP_LIST.Length)
                TEMP_LIST(TEMP_LIST.Length - 1) = SubFolder & Title_Name & ".smi"
            End If
        End If

        If TEMP_LIST IsNot Nothing Then
            If TITLE_LIST Is Nothing Then
                TITLE_LIST = TEMP_LIST
            Else
                Dim LIST_FILENAME As String
                For Index = 0 To TEMP_LIST.Length - 1
                    LIST_FILENAME = Path.GetFileNameWithoutExtension(TEMP_LIST(Index)).ToLower
                    ' An SMI file is added only when no SRT file has the same base name. LIST_SORT
                    ' is filled whenever this branch runs, because TITLE_LIST is not Nothing here.
                    If Array.IndexOf(LIST_SORT, LIST_FILENAME) < 0 Then
                        ReDim Preserve TITLE_LIST(0 To TITLE_LIST.Length)
                        TITLE_LIST(TITLE_LIST.Length - 1) = TEMP_LIST(Index)
                    End If
                Next
            End If
        End If

        If TITLE_LIST IsNot Nothing Then
            For Index = 0 To TITLE_LIST.Length - 1
                If LIST Is Nothing Then
                    ReDim LIST(0 To 0)
                Else
                    ReDim Preserve LIST(0 To LIST.Length)
                End If

                INDEX_TITLE = LIST.Length - 1

                LIST(INDEX_TITLE).Filename = TITLE_LIST(Index)
                ' The temporary name stays empty until STAGE_000_PREPARE fills it.
                LIST(INDEX_TITLE).TemporaryFilename = ""
                ' New tracks start checked, with font Arial at size 12 and length and track ID set
                ' to 0.
                LIST(INDEX_TITLE).Checked = True
                LIST(INDEX_TITLE).CheckedToModify = True
                LIST(INDEX_TITLE).FontName = "Arial"
                LIST(INDEX_TITLE).FontSize = 12.0F
                LIST(INDEX_TITLE).Length = 0
                LIST(INDEX_TITLE).TrackID = 0
                LIST(INDEX_TITLE).Format = Path.GetExtension(TITLE_LIST(Index))
                ' The language is read from the fixed positions of a "[xxx]." ending. For example,
                ' in "a [eng].srt" (length 11) the two characters at index 6 are "]." and the
                ' three at index 3 give "eng". Any other name gets "und".
                If (TITLE_LIST(Index).Substring(TITLE_LIST(Index).Length - 5, 2) = "].") Then
                    LIST(INDEX_TITLE).Language = TITLE_LIST(Index).Substring(TITLE_LIST(Index).Length - 8, 3)
                Else
                    LIST(INDEX_TITLE).Language = "und"
                End If

            Next
        End If
    End If

    Return LIST

End Function

#End Region
End Class
