Imports System.IO
Imports NORRALIN

''' <summary>
''' Reads and writes through FILEIO, a file cursor whose numbers follow the byte order given to its
''' constructor.
''' </summary>
Public Class FileioTests

    <Fact>
    Public Sub NumbersAndStringsFollowTheByteOrderAtTheCursor()
        Dim Name As String = NewFolder("fileio") & "data.bin"
        ' The file holds the 14 bytes 1 to 14, so every value read below can be worked out by
        ' hand.
        File.WriteAllBytes(Name, New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14})

        Dim Big As New FILEIO(BYTE_ORDER.MOTOROLA)
        Assert.True(Big.__fileopen(Name))
        Assert.Equal(CByte(3), Big.__byte(CLng(2)))
        ' Motorola order is big-endian: the bytes 01 02 at offset 0 give &H102, and the cursor
        ' moves on to offset 2.
        Assert.Equal(CShort(&H102), Big.__int16(CLng(0)))
        ' With no position given, the read starts at the cursor: the bytes 3, 4, 5 and 6 give
        ' &H3040506, and the cursor ends at 6.
        Assert.Equal(&H3040506, Big.__int32)
        Assert.Equal(&H708090A0B0C0D0EL, Big.__int64(CLng(6)))
        ' The write puts 11 22 33 44 at offset 0 and leaves the cursor at 4, so the string that
        ' follows fills bytes 4 to 7.
        Big.__int32(CLng(0)) = &H11223344
        Big.__str(False, 4) = "moov"
        Big.__fileclose()

        Dim Little As New FILEIO(BYTE_ORDER.INTEL)
        Assert.True(Little.__fileopen(Name))
        ' Intel order is little-endian, so the same four bytes 11 22 33 44 now read as &H44332211.
        Assert.Equal(&H44332211, Little.__int32(CLng(0)))
        Assert.Equal("moov", Little.__str(False, 4))
        ' The bytes 9 and 10 at offset 8 read little-endian as &HA09; the write below stores
        ' &H1234 there as 34 12.
        Assert.Equal(CShort(&HA09), Little.__int16(CLng(8)))
        Little.__int16(CLng(8)) = CShort(&H1234)
        ' The bytes past the end of the file read as zeros.
        Assert.Equal(&HE0DL, Little.__int64(CLng(12)))
        Little.__fileclose()

        Assert.Equal(New Byte() {&H11, &H22, &H33, &H44, AscW("m"c), AscW("o"c), AscW("o"c), AscW("v"c), &H34, &H12, 11, 12, 13, 14}, File.ReadAllBytes(Name))
    End Sub

    <Fact>
    Public Sub AStringFieldKeepsItsBytesAndIsPaddedToItsLength()
        Dim Name As String = NewFolder("fileio-str") & "data.bin"
        ' The file starts as 16 zero bytes.
        File.WriteAllBytes(Name, New Byte(15) {})
        Dim IO As New FILEIO(BYTE_ORDER.MOTOROLA)
        IO.__fileopen(Name)
        IO.__str(CLng(0), True, 8) = "ab" & ChrW(200)
        ' Read back with True, the value comes without its padding; read with False, all 8
        ' characters come back. ChrW(200) is stored as the single byte 200.
        Assert.Equal("ab" & ChrW(200), IO.__str(CLng(0), True, 8))
        Assert.Equal(8, CInt(IO.__str(CLng(0), False, 8).Length))
        IO.__zerofill = False
        ' With __zerofill off, the 4-byte field is padded with spaces, byte 32, instead of zeros.
        IO.__str(CLng(8), True, 4) = "x"
        IO.__fileclose()
        Assert.Equal(New Byte() {97, 98, 200, 0, 0, 0, 0, 0, 120, 32, 32, 32, 0, 0, 0, 0}, File.ReadAllBytes(Name))
    End Sub

End Class

''' <summary>
''' Loads AVI files through LOAD_VIDEO and the AVI reader.
''' </summary>
Public Class AviTests

    <Fact>
    Public Sub LoadVideoReadsTheTracksOfAnAvi()
        Dim Folder As String = NewFolder("avi")
        Dim Tool As New COMMON(BYTE_ORDER.INTEL)

        Dim Mp3 As TRACK_LIST_RECORD = Tool.LOAD_VIDEO(MakeXvidAvi(Folder & "mp3.avi", "-c:a libmp3lame -b:a 128k -ac 2"))
        Assert.Equal(MEDIA_FORMAT.AVI, Mp3.Format)
        Assert.Equal("XVID", Mp3.VIDEO.Format)
        Assert.Equal(320, Mp3.VIDEO.Width)
        Assert.Equal(240, Mp3.VIDEO.Height)
        Assert.Equal(25.0F, Mp3.VIDEO.FPS)
        Assert.InRange(Mp3.VIDEO.Length, 1900, 2100)
        Assert.Single(Mp3.AUDIO)
        Assert.Equal("MP3", Mp3.AUDIO(0).Format)
        Assert.Equal(44100, Mp3.AUDIO(0).SamplingRate)
        Assert.Equal(2, Mp3.AUDIO(0).Channels)
        ' The audio bit rate is given in bits per second, so 128k reads back as 128000.
        Assert.Equal(128000, Mp3.AUDIO(0).BitRate)

        Dim Aac As TRACK_LIST_RECORD = Tool.LOAD_VIDEO(MakeXvidAvi(Folder & "aac.avi", "-c:a aac"))
        Assert.Equal(MEDIA_FORMAT.AVI, Aac.Format)
        ' A format tag that WAVE_FORMAT does not name comes out as its number.
        Assert.Equal("255", Aac.AUDIO(0).Format)
    End Sub

    <Fact>
    Public Sub FindWalksTheChunkTreeAndARiffThatIsNotAnAviIsInvalid()
        Dim Folder As String = NewFolder("avi-find")
        Dim Name As String = MakeXvidAvi(Folder & "a.avi", "-c:a libmp3lame")
        Dim Reader As New AVI(Name)
        Assert.True(Reader.IsVALID)
        Assert.Equal("AVI ", Reader.ATOMS(0).FourCC)
        ' There is one strh per stream, two in all, and each path runs below the top list, so it
        ' begins with "hdrl\".
        Assert.Equal(2, Reader.FIND("hdrl\strl\strh").Length)
        Assert.Equal("strl\strh", Reader.FIND("hdrl\strl\strh")(0).Path.Substring(5))
        ' The size of the top atom equals the file's length.
        Assert.Equal(New FileInfo(Name).Length, Reader.ATOMS(0).Size)
        ' TRACK is zero-based with the video first, so TRACK(1) is the audio stream.
        Assert.Equal("auds", CType(Reader.TRACK(1).strh.DATA, AVI.strh_record).fccType)

        ' An empty LIST at the end of the RIFF is read as a record with no children.
        Dim Bytes() As Byte = File.ReadAllBytes(Name).Concat(System.Text.Encoding.ASCII.GetBytes("LIST" & ChrW(4) & New String(ChrW(0), 3) & "INFO")).ToArray
        ' The RIFF size at offset 4 is rewritten to the new length minus the 8 bytes of the RIFF
        ' id and the size field itself.
        BitConverter.GetBytes(Bytes.Length - 8).CopyTo(Bytes, 4)
        File.WriteAllBytes(Folder & "empty-list.avi", Bytes)
        ' The load runs on another thread with a time limit, because a modal error box would block
        ' it indefinitely.
        Dim Load As Task(Of AVI) = Task.Run(Function() New AVI(Folder & "empty-list.avi"))
        Assert.True(Load.Wait(20000), "the load showed an error box")
        Assert.Equal(2, Load.Result.TRACKS.Length)

        Dim Wave As String = Make(Folder & "a.wav", "-map 1 -c:a pcm_s16le")
        ' The WAVE file is a RIFF file but not an AVI, and giving it the .avi extension is not
        ' enough to make it load as one.
        File.Move(Wave, Folder & "wave.avi")
        Assert.Equal(MEDIA_FORMAT.INVALID, New COMMON().LOAD_VIDEO(Folder & "wave.avi").Format)
        Assert.False(New AVI("").IsVALID)
    End Sub

End Class

''' <summary>
''' Loads and saves SAMI and SRT subtitles.
''' </summary>
Public Class SubtitleTests

    <Fact>
    Public Sub SmiAndSrtLoadAndSaveAsUtf8Srt()
        Dim Folder As String = NewFolder("subtitle")
        Dim Smi As New SUBTITLE
        Assert.True(Smi.SMI_LOAD(WriteSmi(Folder & "a [kor].smi")))
        Assert.Equal(1, Smi.__lines)
        ' The saved file takes the .srt extension in place of ".any", and it begins with the UTF-8
        ' byte order mark EF BB BF.
        Assert.True(Smi.SRT_SAVE(Folder & "out.any"))
        Dim Saved() As Byte = File.ReadAllBytes(Folder & "out.srt")
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, Saved.Take(3).ToArray)
        ' The caption ends where the blank SYNC after it starts.
        Assert.Equal("1|00:00:00,500 --> 00:00:02,000|Annyeong|Line two|", String.Join("|", File.ReadAllLines(Folder & "out.srt")).TrimEnd("|"c) & "|")
        ' A P tag with no class, and a last caption with no blank SYNC after it, which ends a second later.
        File.WriteAllText(Folder & "short.smi", "<SAMI><BODY><SYNC Start=100><P>Hi</BODY></SAMI>")
        Assert.True(Smi.SMI_LOAD(Folder & "short.smi"))
        Assert.Equal(1, Smi.__lines)
        ' The caption starts at 100 ms, so ending one second later gives 1100.
        Assert.Equal(1100, Smi.__time_final)

        ' An ANSI file with a byte that is not UTF-8 still loads.
        File.WriteAllBytes(Folder & "ansi.srt", System.Text.Encoding.Default.GetBytes("1" & vbCrLf & "00:00:01,000 --> 00:00:02,500" & vbCrLf & "caf") .Concat(New Byte() {&HE9, 13, 10}).ToArray)
        Dim Srt As New SUBTITLE
        Assert.True(Srt.SRT_LOAD(Folder & "ansi.srt"))
        ' SRT times are held in milliseconds: 00:00:01,000 becomes 1000 and 00:00:02,500 becomes
        ' 2500.
        Assert.Equal(1000, Srt.__time_first)
        Assert.Equal(2500, Srt.__time_final)
        ' A missing file fails; an empty one and one cut after an index line load what they hold.
        Assert.False(Srt.SRT_LOAD(Folder & "missing.srt"))
        File.WriteAllText(Folder & "empty.srt", "")
        Assert.True(Srt.SRT_LOAD(Folder & "empty.srt"))
        Assert.Equal(0, Srt.__lines)
        File.WriteAllText(Folder & "cut.srt", "1" & vbCrLf & "00:00:01,000 --> 00:00:02,000" & vbCrLf & "A" & vbCrLf & vbCrLf & "2")
        Assert.True(Srt.SRT_LOAD(Folder & "cut.srt"))
        Assert.Equal(1, Srt.__lines)
        ' 3723004 ms is 1 h 2 min 3 s 4 ms (3600000 + 120000 + 3000 + 4), and it comes back
        ' unchanged through an SRT timestamp.
        Assert.Equal(3723004, Srt.__FromSRTime(Srt.__ToSRTime(3723004)))
    End Sub

    <Fact>
    Public Sub Utf8CheckRejectsOverlongSurrogateAndCutSequences()
        Dim Check As New UTF8
        ' A plain byte, a valid two-byte sequence and a valid three-byte sequence pass together.
        Assert.True(Check.__IsUTF8(New Byte() {&H41, &HC3, &HA9, &HE2, &H82, &HAC}))
        ' An overlong two-byte form is rejected.
        Assert.False(Check.__IsUTF8(New Byte() {&HC0, &HAF}))
        ' A three-byte form that encodes a UTF-16 surrogate is rejected.
        Assert.False(Check.__IsUTF8(New Byte() {&HED, &HA0, &H80}))
        ' A three-byte sequence cut off at the end of the data is rejected.
        Assert.False(Check.__IsUTF8(New Byte() {&H41, &HE2, &H82}))
        ' A lead byte followed by a byte that is not a continuation byte is rejected.
        Assert.False(Check.__IsUTF8(New Byte() {&HE9, &H41}))
    End Sub

End Class

Public Class CommonTests

    <Fact>
    Public Sub NeedToConvertChecksSizeThenCodecFeatures()
        Dim Tool As New COMMON
        Dim Video As New VIDEO_RECORD With {.Width = 320, .Height = 240, .Format = "avc1", .Profile = "Baseline@L3"}
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(Video))
        ' The profile is still Baseline, so CABAC on its own is the reason reported.
        Video.__CABAC = True
        Assert.Equal(REASON_TO_CONVERT.AVC_CABAC, Tool.NEED_TO_CONVERT(Video))
        ' With CABAC still on, a Main profile is reported as NotBaseLine, which puts the profile
        ' check before the CABAC check.
        Video.Profile = "Main@L3"
        Assert.Equal(REASON_TO_CONVERT.AVC_NotBaseLine, Tool.NEED_TO_CONVERT(Video))
        Video.Format = "XVID"
        ' The AVC flags stay set but are not checked for XVID.
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(Video))
        Video.__BVOP = True
        Assert.Equal(REASON_TO_CONVERT.ASP_BFrame, Tool.NEED_TO_CONVERT(Video))
        Video.Width = 1280
        ' The size reason wins over the B-frame one, since the size is checked first.
        Assert.Equal(REASON_TO_CONVERT.GENERAL_ToBigSize, Tool.NEED_TO_CONVERT(Video))
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(New AUDIO_RECORD With {.Format = "aac"}))
        ' Audio is judged by its format alone: "aac" needs no conversion, and "MP3" is reported as
        ' an unsupported codec.
        Assert.Equal(REASON_TO_CONVERT.GENERAL_UnsupportedCodec, Tool.NEED_TO_CONVERT(New AUDIO_RECORD With {.Format = "MP3"}))
    End Sub

    <Fact>
    Public Sub HexFollowsTheByteOrderAndFileListMatchesAPattern()
        ' The hex string follows the bytes in memory order, so Intel gives 04030201 and Motorola
        ' gives 01020304.
        Assert.Equal("04030201", New COMMON(BYTE_ORDER.INTEL).__ToHEX(&H1020304))
        Assert.Equal("01020304", New COMMON(BYTE_ORDER.MOTOROLA).__ToHEX(&H1020304))
        ' A byte array is written as two upper-case hex digits per byte, joined with the
        ' separator.
        Assert.Equal("0A-FF", New COMMON().__ToHEX(New Byte() {10, 255}, "-"))

        Dim Folder As String = NewFolder("filelist")
        For Each Name As String In {"a [eng].srt", "a [kor].srt", "a.srt", "a [long].srt"}
            File.WriteAllText(Folder & Name, "")
        Next
        ' Only the three-letter tags match: a [long].srt and a.srt are left out.
        Dim Found() As String = New COMMON().__getfilelist(Folder, "a [???].srt")
        Array.Sort(Found)
        Assert.Equal(New String() {"a [eng].srt", "a [kor].srt"}, Found)
        ' A pattern with no match gives Nothing, not an empty array.
        Assert.Null(New COMMON().__getfilelist(Folder, "b*.srt"))
    End Sub

    <Fact>
    Public Sub GetInfoReadsAnAviThroughMediaInfo()
        Environment.CurrentDirectory = Root
        Dim Folder As String = NewFolder("getinfo")
        Dim List As TRACK_LIST_RECORD = New COMMON().GET_INFO(MakeXvidAvi(Folder & "a.avi", "-c:a libmp3lame -b:a 128k"))
        Assert.Equal(MEDIA_FORMAT.AVI, List.Format)
        Assert.Equal("XVID", List.VIDEO.Format)
        Assert.Equal(320, List.VIDEO.Width)
        Assert.Equal("MP3", List.AUDIO(0).Format)
        Assert.True(List.AUDIO(0).Checked)
        ' a.mkv was never made, so the result is UNKNOWN rather than INVALID.
        Assert.Equal(MEDIA_FORMAT.UNKNOWN, New COMMON().GET_INFO(Folder & "a.mkv").Format)

        ' A subtitle track of an MP4 has its own length.
        Dim Mp4 As TRACK_LIST_RECORD = New COMMON().GET_INFO(MakeH264Mp4(Folder & "a.mp4", WriteSrt(Folder & "a.srt")))
        Assert.InRange(Mp4.TITLE(0).Length, 1500, 2000)

        Dim Info As New MediaInfo("", True)
        Assert.StartsWith("MediaInfoLib", Info.__OPTION("Info_Version"))
        ' Opening a file that does not exist returns False.
        Assert.False(Info.__OPEN(Folder & "missing.avi"))
    End Sub

End Class

''' <summary>
''' Drives the tool wrappers for mencoder, mp4box and ffmpeg.
''' </summary>
Public Class MencoderTests

    <Fact>
    Public Sub AudioOptionsReachTheArgumentsForEachCodec()
        Dim Lines As New List(Of String)
        ' /bin/echo stands in for the encoder, so each run ends at once, and the Arguments line
        ' from the callback shows what would have been passed.
        Dim Encoder As New MENCODER("/bin/echo")
        Encoder.__callback(Sub(Text As String, ID As String)
                               SyncLock Lines
                                   Lines.Add(Text)
                               End SyncLock
                           End Sub)
        Encoder.__opt_audio_samplerate = 44100
        Encoder.__opt_audio_codec = MENCODER.AUDIO_CODEC.MP3
        Encoder.__opt_input_filename = "in.avi"
        Encoder.__opt_output_filename = "out.mp4"
        ' The second argument True makes the call wait for the run; without it, as below, __wait
        ' is needed.
        Assert.True(Encoder.__transcoding(New TRACK_LIST_RECORD, True))
        Dim Echoed As String = Lines.Last(Function(Line) Line IsNot Nothing AndAlso Line.StartsWith("Arguments"))
        ' No audio bit rate is set, so 96 is used. Normalizing is on until it is turned off below,
        ' which is why volnorm appears here.
        Assert.Contains("-oac mp3lame -lameopts abr:br=96", Echoed)
        Assert.Contains("-af volnorm -srate 44100", Echoed)

        Lines.Clear()
        Encoder.__opt_audio_codec = MENCODER.AUDIO_CODEC.AAC
        Encoder.__transcoding(New TRACK_LIST_RECORD, True)
        Echoed = Lines.Last(Function(Line) Line IsNot Nothing AndAlso Line.StartsWith("Arguments"))
        Assert.Contains("-oac faac -faacopts br=96:object=2:mpeg=4:raw -channels 2 -af volnorm -srate 44100", Echoed)
        Assert.Contains("-ovc x264", Echoed)

        ' Two passes of XVID in MP4 name their pass, and a run that does not wait still starts pass
        ' 2 after pass 1. A new height at the same width is cropped and scaled.
        Lines.Clear()
        Encoder.__opt_audio_normalize = False
        Encoder.__opt_video_codec = MENCODER.VIDEO_CODEC.XVID
        Encoder.__opt_video_twopass = True
        ' The source is 320x240, and only the height is set, so the width stays 320 and the
        ' picture is cropped to 320:180 before it is scaled.
        Encoder.__opt_video_height = 180
        Dim Record As New TRACK_LIST_RECORD
        Record.VIDEO.Width = 320 : Record.VIDEO.Height = 240
        Assert.True(Encoder.__transcoding(Record))
        Assert.True(Encoder.__wait(20))
        Dim Passes() As String = Lines.Where(Function(Line) Line IsNot Nothing AndAlso Line.StartsWith("Arguments")).ToArray
        Assert.Equal(2, Passes.Length)
        Assert.Contains("vpass=1:turbo", Passes(0))
        Assert.Contains("vpass=2 -ofps", Passes(1))
        Assert.Contains("-vf-add crop=320:180:-1:-1 -vf-add scale=320:180", Passes(1))
        Assert.DoesNotContain("volnorm", Passes(1))
    End Sub

    <Fact>
    Public Sub AStopEndsTheToolsProcess()
        ' An encoder that goes on writing, even once nobody reads it.
        Dim Tool As String = NewFolder("stop") & "endless"
        ' The script writes its process id next to itself and ignores SIGPIPE, so losing its
        ' reader does not end it; only the wrapper stopping the process can.
        File.WriteAllText(Tool, "#!/bin/sh" & vbLf & "echo $$ > ""$0.pid""" & vbLf & "trap '' PIPE" & vbLf & "while :; do echo x; sleep 0.05; done" & vbLf)
        Process.Start("chmod", "+x " & Tool).WaitForExit()
        Dim Encoder As New MENCODER(Tool)
        Encoder.__transcoding(New TRACK_LIST_RECORD)
        Threading.Thread.Sleep(500)
        ' Setting __done asks the wrapper to stop; the process counts as ended once its /proc
        ' entry is gone.
        Encoder.__done = True
        Assert.True(Encoder.__wait(20))
        Dim Running As String = "/proc/" & File.ReadAllText(Tool & ".pid").Trim
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Directory.Exists(Running), 5000))
    End Sub

    <Fact>
    Public Sub AMuxerThatCanNotStartEndsItsJob()
        Dim Box As New MP4BOX("/nonexistent/mp4box.exe")
        ' The tool cannot start, yet the call returns and __done is set, so the job ends instead
        ' of leaving the caller waiting.
        Assert.True(Box.__muxing(New TRACK_LIST_RECORD, True, 20))
        Assert.True(Box.__done)
    End Sub

    <Fact>
    Public Sub FfmpegRunsEachCallWithItsOwnArguments()
        Dim Lines As New List(Of String)
        Dim Tool As New FFMPEG("/bin/true")
        Tool.__CallBack(Sub(Text As String, ID As String)
                            SyncLock Lines
                                Lines.Add(Text)
                            End SyncLock
                        End Sub)
        Tool.__DEMUX_AUDIO_IN_AVI(New AUDIO_RECORD With {.Filename = "one.avi", .TemporaryFilename = "one.aac"}, 128000)
        Tool.__DEMUX_AUDIO_IN_AVI(New AUDIO_RECORD With {.Filename = "two.avi", .TemporaryFilename = "two.aac"}, 128000)
        ' Two PROCESS DONE lines mean both runs have finished before the arguments are counted.
        Assert.True(Threading.SpinWait.SpinUntil(Function()
                                                     SyncLock Lines
                                                         Return Lines.Where(Function(Line) Line.StartsWith("PROCESS DONE")).Count = 2
                                                     End SyncLock
                                                 End Function, 10000))
        ' one.avi shows up in exactly one Arguments line, so the second call did not repeat the
        ' first call's arguments.
        Assert.Single(Lines.Where(Function(Line) Line.StartsWith("Arguments") AndAlso Line.Contains("one.avi")))
    End Sub

End Class

''' <summary>
''' Reads MP4 files and writes track headers back into them.
''' </summary>
Public Class Mp4Tests

    <Fact>
    Public Sub LoadVideoReadsTheTracksOfAnMp4AndAnM4v()
        Dim Folder As String = NewFolder("mp4")
        Dim List As TRACK_LIST_RECORD = New COMMON().LOAD_VIDEO(MakeH264Mp4(Folder & "a.mp4", WriteSrt(Folder & "a.srt")))
        Assert.Equal(MEDIA_FORMAT.MP4, List.Format)
        Assert.Equal("avc1", List.VIDEO.Format)
        Assert.Equal(320, List.VIDEO.Width)
        Assert.Equal(240, List.VIDEO.Height)
        Assert.Equal(25.0F, List.VIDEO.FPS)
        Assert.InRange(List.VIDEO.Length, 1900, 2100)
        Assert.Equal("mp4a", List.AUDIO(0).Format)
        Assert.Equal(44100, List.AUDIO(0).SamplingRate)
        Assert.Equal("tx3g", List.TITLE(0).Format)
        Assert.Equal("kor", List.TITLE(0).Language)
        ' The subtitle muxed in comes after the video and the audio, so it is track 3.
        Assert.Equal(3, List.TITLE(0).TrackID)

        File.Copy(Folder & "a.mp4", Folder & "a.m4v")
        ' The content is the same as a.mp4, so the .m4v extension alone is what gives M4V.
        Assert.Equal(MEDIA_FORMAT.M4V, New COMMON().LOAD_VIDEO(Folder & "a.m4v").Format)
        File.WriteAllText(Folder & "text.mp4", "not an mp4 at all")
        Assert.Equal(MEDIA_FORMAT.INVALID, New COMMON().LOAD_VIDEO(Folder & "text.mp4").Format)
    End Sub

    <Fact>
    Public Sub TrackWritesBackItsHeadersInPlace()
        Dim Folder As String = NewFolder("mp4-write")
        Dim Name As String = MakeH264Mp4(Folder & "a.mp4", WriteSrt(Folder & "a.srt"))
        Dim Before() As Byte = File.ReadAllBytes(Name)

        Dim Writer As New MP4(Name)
        For Each ID As Integer In {1, 2, 3}
            ' Storing each record back unchanged must leave the file byte for byte the same.
            Writer.TRACK(ID) = Writer.TRACK(ID)
        Next
        Assert.Equal(Before, File.ReadAllBytes(Name))

        Dim Record As MP4.TRACK_RECORD = Writer.TRACK(3)
        Dim TKHD As MP4.tkhd_record = Record.tkhd.DATA
        Dim HDLR As MP4.hdlr_record = Record.hdlr.DATA
        TKHD.alternate_group = 5
        HDLR.subtype = "text"
        ' The changed values are put back into the record, and the record into TRACK(3), before
        ' anything is written to the file.
        Record.tkhd.DATA = TKHD
        Record.hdlr.DATA = HDLR
        Writer.TRACK(3) = Record

        Dim After() As Byte = File.ReadAllBytes(Name)
        ' The length stays the same and only a few bytes differ, so the headers are rewritten in
        ' place.
        Assert.Equal(Before.Length, After.Length)
        Assert.Equal(5, Enumerable.Range(0, Before.Length).Count(Function(I) Before(I) <> After(I)))
        Dim Reader As New MP4(Name)
        Assert.Equal(CShort(5), CType(Reader.TRACK(3).tkhd.DATA, MP4.tkhd_record).alternate_group)
        Assert.Equal("text", CType(Reader.TRACK(3).hdlr.DATA, MP4.hdlr_record).subtype)
        ' After the handler change, the track still reads as a tx3g subtitle.
        Assert.Equal("tx3g", Reader.TRACKLIST.TITLE(0).Format)
    End Sub

End Class
