Imports System.IO
Imports NORRALIN

Public Class FileioTests

    <Fact>
    Public Sub NumbersAndStringsFollowTheByteOrderAtTheCursor()
        Dim Name As String = NewFolder("fileio") & "data.bin"
        File.WriteAllBytes(Name, New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14})

        Dim Big As New FILEIO(BYTE_ORDER.MOTOROLA)
        Assert.True(Big.__fileopen(Name))
        Assert.Equal(CShort(&H102), Big.__int16(CLng(0)))
        Assert.Equal(&H3040506, Big.__int32)
        Assert.Equal(&H708090A0B0C0D0EL, Big.__int64(CLng(6)))
        Big.__int32(CLng(0)) = &H11223344
        Big.__str(False, 4) = "moov"
        Big.__fileclose()

        Dim Little As New FILEIO(BYTE_ORDER.INTEL)
        Assert.True(Little.__fileopen(Name))
        Assert.Equal(&H44332211, Little.__int32(CLng(0)))
        Assert.Equal("moov", Little.__str(False, 4))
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
        File.WriteAllBytes(Name, New Byte(15) {})
        Dim IO As New FILEIO(BYTE_ORDER.MOTOROLA)
        IO.__fileopen(Name)
        IO.__str(CLng(0), True, 8) = "ab" & ChrW(200)
        Assert.Equal("ab" & ChrW(200), IO.__str(CLng(0), True, 8))
        Assert.Equal(8, CInt(IO.__str(CLng(0), False, 8).Length))
        IO.__zerofill = False
        IO.__str(CLng(8), True, 4) = "x"
        IO.__fileclose()
        Assert.Equal(New Byte() {97, 98, 200, 0, 0, 0, 0, 0, 120, 32, 32, 32, 0, 0, 0, 0}, File.ReadAllBytes(Name))
    End Sub

End Class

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
        Assert.Equal(2, Reader.FIND("hdrl\strl\strh").Length)
        Assert.Equal("strl\strh", Reader.FIND("hdrl\strl\strh")(0).Path.Substring(5))
        Assert.Equal(New FileInfo(Name).Length, Reader.ATOMS(0).Size)
        Assert.Equal("auds", CType(Reader.TRACK(1).strh.DATA, AVI.strh_record).fccType)

        Dim Wave As String = Make(Folder & "a.wav", "-map 1 -c:a pcm_s16le")
        File.Move(Wave, Folder & "wave.avi")
        Assert.Equal(MEDIA_FORMAT.INVALID, New COMMON().LOAD_VIDEO(Folder & "wave.avi").Format)
        Assert.False(New AVI("").IsVALID)
    End Sub

End Class

Public Class SubtitleTests

    <Fact>
    Public Sub SmiAndSrtLoadAndSaveAsUtf8Srt()
        Dim Folder As String = NewFolder("subtitle")
        Dim Smi As New SUBTITLE
        Assert.True(Smi.SMI_LOAD(WriteSmi(Folder & "a [kor].smi")))
        Assert.Equal(1, Smi.__lines)
        Assert.True(Smi.SRT_SAVE(Folder & "out.any"))
        Dim Saved() As Byte = File.ReadAllBytes(Folder & "out.srt")
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, Saved.Take(3).ToArray)
        Assert.Equal("1|00:00:00,500 --> 00:00:01,500|Annyeong|Line two|", String.Join("|", File.ReadAllLines(Folder & "out.srt")).TrimEnd("|"c) & "|")

        ' An ANSI file with a byte that is not UTF-8 still loads.
        File.WriteAllBytes(Folder & "ansi.srt", System.Text.Encoding.Default.GetBytes("1" & vbCrLf & "00:00:01,000 --> 00:00:02,500" & vbCrLf & "caf") .Concat(New Byte() {&HE9, 13, 10}).ToArray)
        Dim Srt As New SUBTITLE
        Assert.True(Srt.SRT_LOAD(Folder & "ansi.srt"))
        Assert.Equal(1000, Srt.__time_first)
        Assert.Equal(2500, Srt.__time_final)
        Assert.Equal(3723004, Srt.__FromSRTime(Srt.__ToSRTime(3723004)))
    End Sub

    <Fact>
    Public Sub Utf8CheckRejectsOverlongSurrogateAndCutSequences()
        Dim Check As New UTF8
        Assert.True(Check.__IsUTF8(New Byte() {&H41, &HC3, &HA9, &HE2, &H82, &HAC}))
        Assert.False(Check.__IsUTF8(New Byte() {&HC0, &HAF}))
        Assert.False(Check.__IsUTF8(New Byte() {&HED, &HA0, &H80}))
        Assert.False(Check.__IsUTF8(New Byte() {&H41, &HE2, &H82}))
        Assert.False(Check.__IsUTF8(New Byte() {&HE9, &H41}))
    End Sub

End Class

Public Class CommonTests

    <Fact>
    Public Sub NeedToConvertChecksSizeThenCodecFeatures()
        Dim Tool As New COMMON
        Dim Video As New VIDEO_RECORD With {.Width = 320, .Height = 240, .Format = "avc1", .Profile = "Baseline@L3"}
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(Video))
        Video.__CABAC = True
        Assert.Equal(REASON_TO_CONVERT.AVC_CABAC, Tool.NEED_TO_CONVERT(Video))
        Video.Profile = "Main@L3"
        Assert.Equal(REASON_TO_CONVERT.AVC_NotBaseLine, Tool.NEED_TO_CONVERT(Video))
        Video.Format = "XVID"
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(Video))
        Video.__BVOP = True
        Assert.Equal(REASON_TO_CONVERT.ASP_BFrame, Tool.NEED_TO_CONVERT(Video))
        Video.Width = 1280
        Assert.Equal(REASON_TO_CONVERT.GENERAL_ToBigSize, Tool.NEED_TO_CONVERT(Video))
        Assert.Equal(REASON_TO_CONVERT.NONE, Tool.NEED_TO_CONVERT(New AUDIO_RECORD With {.Format = "aac"}))
        Assert.Equal(REASON_TO_CONVERT.GENERAL_UnsupportedCodec, Tool.NEED_TO_CONVERT(New AUDIO_RECORD With {.Format = "MP3"}))
    End Sub

    <Fact>
    Public Sub HexFollowsTheByteOrderAndFileListMatchesAPattern()
        Assert.Equal("04030201", New COMMON(BYTE_ORDER.INTEL).__ToHEX(&H1020304))
        Assert.Equal("01020304", New COMMON(BYTE_ORDER.MOTOROLA).__ToHEX(&H1020304))
        Assert.Equal("0A-FF", New COMMON().__ToHEX(New Byte() {10, 255}, "-"))

        Dim Folder As String = NewFolder("filelist")
        For Each Name As String In {"a [eng].srt", "a [kor].srt", "a.srt", "a [long].srt"}
            File.WriteAllText(Folder & Name, "")
        Next
        Dim Found() As String = New COMMON().__getfilelist(Folder, "a [???].srt")
        Array.Sort(Found)
        Assert.Equal(New String() {"a [eng].srt", "a [kor].srt"}, Found)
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
        Assert.Equal(MEDIA_FORMAT.UNKNOWN, New COMMON().GET_INFO(Folder & "a.mkv").Format)

        Dim Info As New MediaInfo("", True)
        Assert.StartsWith("MediaInfoLib", Info.__OPTION("Info_Version"))
        Assert.False(Info.__OPEN(Folder & "missing.avi"))
    End Sub

End Class

Public Class MencoderTests

    <Fact>
    Public Sub AudioOptionsReachTheArgumentsForEachCodec()
        Dim Lines As New List(Of String)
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
        Assert.True(Encoder.__transcoding(New TRACK_LIST_RECORD, True))
        Dim Echoed As String = Lines.Last(Function(Line) Line IsNot Nothing AndAlso Line.StartsWith("Arguments"))
        Assert.Contains("-oac mp3lame", Echoed)
        Assert.Contains("-af volnorm -srate 44100", Echoed)

        Lines.Clear()
        Encoder.__opt_audio_codec = MENCODER.AUDIO_CODEC.AAC
        Encoder.__transcoding(New TRACK_LIST_RECORD, True)
        Echoed = Lines.Last(Function(Line) Line IsNot Nothing AndAlso Line.StartsWith("Arguments"))
        Assert.Contains("-oac faac -faacopts br=96:object=2:mpeg=4:raw -channels 2 -af volnorm -srate 44100", Echoed)
        Assert.Contains("-ovc x264", Echoed)
    End Sub

End Class

Public Class Mp4Tests

    <Fact>
    Public Sub LoadVideoReadsTheTracksOfAnMp4AndAnM4v()
        Dim Folder As String = NewFolder("mp4")
        Dim List As TRACK_LIST_RECORD = New COMMON().LOAD_VIDEO(MakeH264Mp4(Folder & "a.mp4", WriteSrt(Folder & "a.srt")))
        Assert.Equal(MEDIA_FORMAT.MP4, List.Format)
        Assert.Equal("avc1", List.VIDEO.Format)
        Assert.Equal(320, List.VIDEO.Width)
        Assert.Equal(240, List.VIDEO.Height)
        Assert.InRange(List.VIDEO.Length, 1900, 2100)
        Assert.Equal("mp4a", List.AUDIO(0).Format)
        Assert.Equal(44100, List.AUDIO(0).SamplingRate)
        Assert.Equal("tx3g", List.TITLE(0).Format)
        Assert.Equal("kor", List.TITLE(0).Language)
        Assert.Equal(3, List.TITLE(0).TrackID)

        File.Copy(Folder & "a.mp4", Folder & "a.m4v")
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
            Writer.TRACK(ID) = Writer.TRACK(ID)
        Next
        Assert.Equal(Before, File.ReadAllBytes(Name))

        Dim Record As MP4.TRACK_RECORD = Writer.TRACK(3)
        Dim TKHD As MP4.tkhd_record = Record.tkhd.DATA
        Dim HDLR As MP4.hdlr_record = Record.hdlr.DATA
        TKHD.alternate_group = 5
        HDLR.subtype = "text"
        Record.tkhd.DATA = TKHD
        Record.hdlr.DATA = HDLR
        Writer.TRACK(3) = Record

        Dim After() As Byte = File.ReadAllBytes(Name)
        Assert.Equal(Before.Length, After.Length)
        Assert.Equal(5, Enumerable.Range(0, Before.Length).Count(Function(I) Before(I) <> After(I)))
        Dim Reader As New MP4(Name)
        Assert.Equal(CShort(5), CType(Reader.TRACK(3).tkhd.DATA, MP4.tkhd_record).alternate_group)
        Assert.Equal("text", CType(Reader.TRACK(3).hdlr.DATA, MP4.hdlr_record).subtype)
        Assert.Equal("tx3g", Reader.TRACKLIST.TITLE(0).Format)
    End Sub

End Class
