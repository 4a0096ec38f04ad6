' Converts subtitles between SAMI (.smi) markup and SubRip (.srt) text, and declares the records
' and enums that describe media files and their tracks. SMI_LOAD or SRT_LOAD reads a file through
' __file_load, which uses the UTF8 class to choose a decoding, and parses it into the shared SMI
' array; __optimize then cleans and compacts that array. SRT_SAVE and the __time_ and __lines
' queries only read that array, so a load must come first. Until a load succeeds, or when a file
' yields no captions, SMI is Nothing: the queries return 0 and SRT_SAVE returns False.
Imports System.Text.RegularExpressions

Public Class SUBTITLE

    ''' <summary>
    ''' BTime and FTime are milliseconds. LCode is the class value of a P tag. Once __optimize has
    ''' run, TEXT holds trimmed, non-empty lines joined by CrLf.
    ''' </summary>
    Private Structure SMI_SUB_TITLE_RECORD
        Dim BTime As Integer
        Dim FTime As Integer
        Dim LCode As String
        Dim TEXT As String
    End Structure

    ''' <summary>
    ''' The one caption list shared by every public method. Each successful load replaces it, and it
    ''' is Nothing when no captions are held.
    ''' </summary>
    Private SMI() As SMI_SUB_TITLE_RECORD

    ''' <summary>
    ''' Splits milliseconds into fields with integer division and Mod, e.g. 3723004 gives 1 h, 2
    ''' min, 3 s, 4 ms, which formats as "01:02:03,004".
    ''' </summary>
    Public Function __ToSRTime(ByVal value As Integer) As String
        Dim hh, mm, ss, xxx As Integer
        hh = CInt(value \ 3600000)
        mm = CInt((value Mod 3600000) \ 60000)
        ss = CInt((value Mod 60000) \ 1000)
        xxx = value Mod 1000
        __ToSRTime = Format(hh, "00:") & Format(mm, "00:") & Format(ss, "00") & "," & Format(xxx, "000")
    End Function

    ''' <summary>
    ''' CInt throws an OverflowException for values beyond the Integer range, which is about 596
    ''' hours.
    ''' </summary>
    Public Function __ToSRTime(ByVal value As Long) As String
        __ToSRTime = __ToSRTime(CInt(value))
    End Function

    ''' <summary>
    ''' Expects four numeric fields separated by ":", "." or ",", e.g. "00:01:02,500" gives 62500.
    ''' With fewer fields, S(3) is out of range and an exception is thrown.
    ''' </summary>
    Public Function __FromSRTime(ByVal value As String) As Integer
        Dim S() As String
        S = value.Trim.Split(New Char() {":", ".", ","}, StringSplitOptions.RemoveEmptyEntries)
        __FromSRTime = (CInt(S(0)) * 3600000) + (CInt(S(1)) * 60000) + (CInt(S(2)) * 1000) + CInt(S(3))
    End Function

    ''' <summary>
    ''' Negative values report failures and positive values name the decoding to use.
    ''' </summary>
    Enum FILE_FORMAT
        FILE_NOT_FOUND = -1
        INVALID = -2
        [ASCII] = 1
        [UTF8] = 8
    End Enum

    ''' <summary>
    ''' Reads the whole file into memory and classifies its bytes. An empty file yields an empty
    ''' buffer, which __IsUTF8 accepts, so it counts as UTF8.
    ''' </summary>
    Public Function __file_format(ByVal filename As String) As FILE_FORMAT
        Dim fp As IO.FileStream
        Dim buffer() As Byte
        Dim checker As UTF8

        If IO.File.Exists(filename) = False Then Return FILE_FORMAT.FILE_NOT_FOUND
        fp = New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        ReDim buffer(0 To fp.Length - 1)
        ' A single Read returning fewer bytes than the file length is treated as a failure and is
        ' not retried.
        If fp.Read(buffer, 0, fp.Length) <> fp.Length Then
            fp.Close()
            Return FILE_FORMAT.INVALID
        End If
        fp.Close()

        checker = New UTF8
        ' Bytes that are all 7-bit also pass the check, so ASCII here means only that the content
        ' is not valid UTF-8 and is decoded with the system default code page.
        If checker.__IsUTF8(buffer) = True Then
            Return FILE_FORMAT.UTF8
        End If
        Return FILE_FORMAT.ASCII

    End Function

    ''' <summary>
    ''' Returns Nothing for FILE_NOT_FOUND and INVALID, because neither case is matched.
    ''' </summary>
    Private Function __file_load(ByVal filename As String) As String()
        Dim buffer() As String = Nothing
        Select Case __file_format(filename)
            Case FILE_FORMAT.ASCII
                buffer = IO.File.ReadAllLines(filename, System.Text.Encoding.Default)
            Case FILE_FORMAT.UTF8
                buffer = IO.File.ReadAllLines(filename, System.Text.Encoding.UTF8)
        End Select
        Return buffer
    End Function

    ''' <summary>
    ''' Joins trimmed lines with CR behind a leading CR and then collapses blank lines. For a
    ''' missing file only that CR remains, and the Trim in SMI_LOAD turns it into "".
    ''' </summary>
    Private Function __file_load_as_string(ByVal filename As String) As String
        Dim i As Integer
        Dim buffer() As String
        __file_load_as_string = vbCr
        buffer = __file_load(filename)
        If buffer IsNot Nothing Then
            For i = 0 To buffer.Length - 1
                __file_load_as_string += vbCr & buffer(i).Trim
            Next
            ' One Replace pass turns three CRs into two, so it repeats until no pair is left.
            Do While True
                __file_load_as_string = __file_load_as_string.Replace(vbCr & vbCr, vbCr)
                If InStr(__file_load_as_string, vbCr & vbCr) <= 0 Then Exit Do
            Loop
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive search: finds "&lt;startkey", the first "&gt;" after it, then "&lt;endkey"
    ''' after that, and returns the text between. For example "&lt;BODY x&gt;abc&lt;/BODY&gt;" with
    ''' BODY and /BODY gives "abc". A missing tag or empty content gives "".
    ''' </summary>
    Private Function __smi_extract_by_key(ByVal buffer As String, ByVal startkey As String, ByVal endkey As String) As String
        Dim startpos As Integer
        Dim endpos As Integer
        Dim tagend As Integer
        startpos = InStr(buffer.ToUpper, "<" & startkey.ToUpper)
        If startpos > 0 Then
            tagend = InStr(startpos + 1, buffer, ">")
            If tagend > 0 Then
                endpos = InStr(tagend + 1, buffer.ToUpper, "<" & endkey.ToUpper)
                If (endpos - tagend - 1) > 0 Then
                    Return Mid(buffer, tagend + 1, endpos - tagend - 1)
                End If
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same arithmetic as __ToSRTime, e.g. 62500 formats as "00:01:02,500".
    ''' </summary>
    Private Function __srt_time_format(ByVal time As Integer) As String
        __srt_time_format = Format(time \ 3600000, "00:") & Format((time Mod 3600000) \ 60000, "00:") & Format((time Mod 60000) \ 1000, "00") & "," & Format((time Mod 1000), "000")
    End Function

    ''' <summary>
    ''' Arrays are reference types, so the cleaned TEXT is also written into the caller's elements.
    ''' The result holds only records that have text, in their original order, and is Nothing when
    ''' none do.
    ''' </summary>
    Private Function __optimize(ByVal title() As SMI_SUB_TITLE_RECORD) As SMI_SUB_TITLE_RECORD()
        Dim r() As SMI_SUB_TITLE_RECORD
        Dim T() As String
        Dim n, i, k As Integer
        Dim merged As String
        ReDim r(0 To title.Length - 1)
        n = 0
        For i = 0 To r.Length - 1
            ' <br> in any case becomes a line break before the split, so each line can be trimmed
            ' and blank lines dropped.
            T = Regex.Replace(title(i).TEXT, "<br>", vbCrLf, RegexOptions.IgnoreCase).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            If T IsNot Nothing Then
                merged = ""
                For k = 0 To T.Length - 1
                    If T(k).Trim <> String.Empty Then
                        If merged = String.Empty Then
                            merged = T(k).Trim
                        Else
                            merged &= vbCrLf & T(k).Trim
                        End If
                    End If
                Next
                If merged <> String.Empty Then
                    title(i).TEXT = merged
                    r(n) = title(i)
                    n += 1
                End If
            End If
        Next
        If n > 0 Then
            ' Keeps the first n entries, which are the compacted records.
            ReDim Preserve r(0 To n - 1)
            Return r
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Start of the first caption, or 0 with no captions.
    ''' </summary>
    Public Function __time_first() As Integer
        If SMI IsNot Nothing Then
            Return SMI(0).BTime
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Start time of the last caption.
    ''' </summary>
    Public Function __time_last() As Integer
        If SMI IsNot Nothing Then
            Return SMI(SMI.Length - 1).BTime
        End If
        Return 0
    End Function

    ''' <summary>
    ''' End time of the last caption, which is the latest time covered.
    ''' </summary>
    Public Function __time_final() As Integer
        If SMI IsNot Nothing Then
            Return SMI(SMI.Length - 1).FTime
        End If
        Return 0
    End Function

    Public Function __lines() As Integer
        If SMI IsNot Nothing Then
            Return SMI.Length
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Flattens the file to one string, removes spaces beside angle brackets, keeps only the BODY
    ''' content, splits it so each tag and each text run is its own element, then builds records.
    ''' For example SYNC 1000 "Hi", SYNC 3000 "&amp;nbsp;", SYNC 4000 "Yo" gives Hi from 1000 to
    ''' 3000 and Yo from 4000 to 5000.
    ''' </summary>
    Public Function SMI_LOAD(ByVal Filename As String) As Boolean
        Dim buff() As String
        Dim buffer As String
        Dim skipper() As String
        Dim i, k, p, q As Integer
        Dim synctag, ptag As String

        buffer = __file_load_as_string(Filename).Trim
        ' A missing or empty file returns False and leaves the previous captions untouched.
        If buffer = "" Then Return False
        ' Replace is single-pass, so the loop repeats until, for example, "a  <" has become "a<".
        skipper = New String() {" <", "< ", " >", "> "}
        For i = 0 To skipper.Length - 1
            Do While True
                buffer = buffer.Replace(skipper(i), skipper(i).Trim)
                If InStr(buffer, skipper(i)) <= 0 Then Exit Do
            Loop
        Next

        ' Without a BODY element the buffer becomes empty, no records are built, SMI ends as
        ' Nothing and the method still returns True.
        buffer = __smi_extract_by_key(buffer, "BODY", "/BODY")
        ' Puts a CR after every ">" and before every "<", so that "<SYNC Start=1000><P Class=X>Hi"
        ' splits into "<SYNC Start=1000>", "<P Class=X>" and "Hi".
        buffer = buffer.Replace(">", ">" & vbCr).Replace(vbCr & vbCr, vbCr)
        buffer = buffer.Replace("<", vbCr & "<").Replace(vbCr & vbCr, vbCr)

        k = 0
        buff = buffer.Split(New Char() {vbCr})
        ' One more slot than there are elements, so the end marker always fits.
        ReDim SMI(0 To buff.Length)

        For i = 0 To buff.Length - 1
            ' A SYNC opens a new record only when the current one already has text. Otherwise it
            ' resets the start of the still-empty record. Val reads the leading digits after
            ' "START=".
            If buff(i).ToUpper.StartsWith("<SYNC") Then
                If SMI(k).TEXT <> "" Then k += 1
                synctag = buff(i).Replace(" ", "").ToUpper
                p = InStr(synctag, "START=")
                SMI(k).BTime = CInt(Val(Mid(synctag, p + 6)))
            ElseIf buff(i).ToUpper.StartsWith("<P") Then
                If SMI(k).TEXT <> "" Then k += 1
                ptag = buff(i).Replace(" ", "").ToUpper
                p = InStr(ptag, "CLASS=")
                ' Drops the last character, the ">" that closes the tag. A P tag with no class
                ' leaves the code empty.
                If p > 0 Then SMI(k).LCode = Mid(ptag, p + 6, ptag.Length - p - 6)
            ElseIf buff(i).ToUpper.StartsWith("<BR") Then
                ' Kept as a marker here. __optimize turns it into a line break.
                SMI(k).TEXT &= "<BR>"
            ElseIf buff(i).ToUpper.StartsWith("<") Then
            Else
                ' Text runs between tags are appended to the current record, so text split by
                ' ignored tags stays in one record.
                SMI(k).TEXT &= buff(i)
            End If
        Next
        ' Record k ends the list as a blank end marker: a SYNC with no text keeps its own time, and
        ' after a last record with text a marker is added one second after it, so the last real
        ' caption always gets an end time.
        If SMI(k).TEXT <> "" Then
            k += 1
            SMI(k).BTime = SMI(k - 1).BTime + 1000
        End If
        ReDim Preserve SMI(0 To k)
        ' Marked "&nbsp;" so the loop below treats it as an end marker only.
        SMI(k).TEXT = "&nbsp;"

        q = 0
        ' Each caption ends where the next record starts, blank or not. "&nbsp;" records only mark
        ' ends and are dropped. Stopping at Length - 2 keeps i + 1 in range and never emits the
        ' marker.
        For i = 0 To SMI.Length - 2
            If SMI(i).TEXT.ToLower <> "&nbsp;" Then
                SMI(q).TEXT = SMI(i).TEXT
                SMI(q).BTime = SMI(i).BTime
                SMI(q).FTime = SMI(i + 1).BTime
                SMI(q).LCode = SMI(i).LCode
                q += 1
            End If
        Next
        ' Writes never pass reads because q never exceeds i. With no captions q is 0, and the
        ' array becomes empty.
        ReDim Preserve SMI(0 To q - 1)
        ' May set SMI to Nothing when every caption is blank after cleaning.
        SMI = __optimize(SMI)
        Return True
    End Function

    ''' <summary>
    ''' Always writes &lt;name&gt;.srt beside the given path, whatever extension was passed. Each
    ''' caption takes four lines: its index counted from 1, the time range, the text and a blank
    ''' separator.
    ''' </summary>
    Public Function SRT_SAVE(ByVal Filename As String, Optional ByVal UTF8 As Boolean = True) As Boolean
        Dim Path, Name, Ext As String
        Dim buffer() As String
        Dim p As Integer

        If SMI Is Nothing Then Return False
        ' GetFullPath resolves a relative name against the current directory.
        Path = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Filename))
        Name = IO.Path.GetFileNameWithoutExtension(Filename)
        Ext = IO.Path.GetExtension(Filename)

        ReDim buffer(0 To SMI.Length * 4)
        For p = 0 To SMI.Length - 1
            buffer(p * 4 + 0) = (p + 1).ToString
            buffer(p * 4 + 1) = __srt_time_format(SMI(p).BTime) & " --> " & __srt_time_format(SMI(p).FTime)
            buffer(p * 4 + 2) = SMI(p).TEXT.Replace("<BR>", vbCrLf)
            buffer(p * 4 + 3) = ""
        Next
        If UTF8 = True Then
            ' Encoding.UTF8 writes a byte order mark, which __IsUTF8 recognizes when the file is
            ' read back.
            IO.File.WriteAllLines(Path & "\" & Name & ".srt", buffer, System.Text.Encoding.UTF8)
        Else
            IO.File.WriteAllLines(Path & "\" & Name & ".srt", buffer, System.Text.Encoding.Default)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads blocks made of an index line, a time line and up to eight text lines ending at a blank
    ''' line. For example "1", "00:00:01,000 --&gt; 00:00:02,500", "Hello" gives a record from 1000
    ''' to 2500 with the text Hello.
    ''' </summary>
    Public Function SRT_LOAD(ByVal SRTFilename As String) As Boolean
        Dim buff() As String
        Dim buffer, temp As String
        Dim time As String()
        Dim i, k, p As Integer
        Dim records() As SMI_SUB_TITLE_RECORD = Nothing

        buff = __file_load(SRTFilename)
        If buff Is Nothing Then Return False
        k = 0
        For i = 0 To buff.Length - 1
            ' Skips blank lines before a block. A run of ten or more returns False and leaves SMI
            ' unchanged.
            p = 0
            Do While True
                If (i + p) > buff.Length - 1 Then Exit Do
                If buff(i + p).Trim <> "" Then Exit Do
                p += 1
                If p > 9 Then Exit Do
            Loop
            If p > 9 Then Return False
            i += p
            ' An index line needs a time line after it.
            If i >= buff.Length - 1 Then Exit For
            ' The index must be numeric or CInt throws. Its value is not kept, because p is
            ' reused.
            p = CInt(buff(i + 0).Trim)
            temp = buff(i + 1).Trim
            buffer = ""
            ' A block with an empty time line is skipped one line at a time.
            If temp <> "" Then
                p = 2
                ' Text lines start two lines below the index and stop at a blank line, at the end
                ' of the file or after eight lines.
                Do While True
                    If (i + p) > buff.Length - 1 Then Exit Do
                    If buff(i + p).Trim = String.Empty Then Exit Do
                    If buffer <> "" Then buffer &= vbCrLf
                    buffer &= buff(i + p).Trim
                    p += 1
                    If p > 9 Then Exit Do
                Loop
                ' Leaves i on the last consumed line, so that Next moves to the line after the
                ' block.
                i = i + p - 1
                If i > buff.Length - 1 Then Exit For
                If records Is Nothing Then
                    ReDim records(0)
                Else
                    ' Grows the array by one element for each block.
                    ReDim Preserve records(0 To records.Length)
                End If

                ' Space, "-" and ">" are separators too, so "00:00:01,000 --> 00:00:02,500" yields
                ' eight fields: four for the start and four for the end. Fewer fields throw.
                time = temp.Split(New Char() {":", ".", ",", "-", " ", ">"}, StringSplitOptions.RemoveEmptyEntries)
                records(records.Length - 1).BTime = (CInt(time(0)) * 3600000) + (CInt(time(1)) * 60000) + (CInt(time(2)) * 1000) + CInt(time(3))
                records(records.Length - 1).FTime = (CInt(time(4)) * 3600000) + (CInt(time(5)) * 60000) + (CInt(time(6)) * 1000) + CInt(time(7))
                ' SRT carries no class code.
                records(records.Length - 1).LCode = ""
                records(records.Length - 1).TEXT = buffer
            End If
        Next

        ' A file with no entries leaves no captions.
        If records Is Nothing Then SMI = Nothing Else SMI = __optimize(records)
        Return True
    End Function

End Class

Public Class UTF8

    ''' <summary>
    ''' Reads the sequence length from the lead byte's high bits, e.g. &amp;HE4 And &amp;HF0 =
    ''' &amp;HE0 gives 3. Continuation bytes (10xxxxxx) and &amp;HFE or &amp;HFF match no branch and
    ''' return the default 0.
    ''' </summary>
    Private Function __UTF8_length_of_code(ByVal CODE As Byte) As Integer
        If (CODE And &HE0) = &HC0 Then
            Return 2
        ElseIf (CODE And &HF0) = &HE0 Then
            Return 3
        ElseIf (CODE And &HF8) = &HF0 Then
            Return 4
        ElseIf (CODE And &HFC) = &HF8 Then
            Return 5
        ElseIf (CODE And &HFE) = &HFC Then
            Return 6
        End If
    End Function

    ''' <summary>
    ''' Returns True for Nothing, for a leading byte order mark, or when every byte above &amp;H7F
    ''' starts a complete, well-formed multi-byte sequence.
    ''' </summary>
    Public Function __IsUTF8(ByVal CODE() As Byte) As Boolean
        Dim i, L, n As Integer
        If CODE Is Nothing Then Return True
        If CODE.Length >= 3 AndAlso (CODE(0) = &HEF And CODE(1) = &HBB And CODE(2) = &HBF) Then Return True
        i = 0
        Do While i < CODE.Length
            If CODE(i) > &H7F Then
                L = __UTF8_length_of_code(CODE(i))
                ' A sequence cut off by the end of the data fails.
                If (i + L) > CODE.Length Then Return False
                Select Case L
                    Case 2
                        ' Lead bytes &HC0 and &HC1 would encode values that fit in seven bits, an
                        ' overlong form.
                        If (CODE(i) And &H1E) = 0 Then Return False
                    Case 3
                        ' Rejects overlong three-byte forms: lead &HE0 with a second byte below
                        ' &HA0.
                        If (CODE(i) And &HF) = 0 And (CODE(i + 1) And &H20) = 0 Then Return False
                        ' &HED followed by &HA0 to &HBF would encode a surrogate code point.
                        If CODE(i) = &HED And (CODE(i + 1) And &HA0) = &HA0 Then Return False
                    Case 4
                        ' Rejects overlong four-byte forms: lead &HF0 with a second byte below
                        ' &H90.
                        If (CODE(i) And 7) + (CODE(i + 1) And &H30) = 0 Then Return False
                    Case 5
                        If (CODE(i) And 3) + (CODE(i + 1) And &H38) = 0 Then Return False
                    Case 6
                        If (CODE(i) And 1) + (CODE(i + 1) And &H3E) = 0 Then Return False
                    ' Covers length 0: a stray continuation byte, &HFE or &HFF.
                    Case Else
                        Return False
                End Select
                ' Every following byte of the sequence must have the form 10xxxxxx.
                For n = 1 To L - 1
                    If (CODE(i + n) And &HC0) <> &H80 Then Return False
                Next
                i += L
            Else
                i += 1
            End If
        Loop
        Return True
    End Function

End Class

Public Enum REASON_TO_CONVERT
    NONE = 0
    AVC_NotBaseLine = 1
    AVC_CABAC = 2
    AVC_UnknownProfile = 3
    ASP_BFrame = 4
    ASP_GMC = 5
    ASP_QPel = 6
    MPEG4_LowCompatiblity = 7
    MPEG4_NotSupprtedByMP4BOX = 8
    MPEG4_NonStandadCodec = 9
    MPEG4_NotCompatibleCodec = 10
    MPEG4_ForcedConvert = 11
    GENERAL_UnsupportedCodec = 12
    GENERAL_UnknownCodec = 13
    GENERAL_ToBigSize = 14
    AAC_SamplingRate = 15
    AAC_BitRate = 16
    AAC_Channel = 17
    ''' <summary>
    ''' Has no explicit value, so it takes 18, one more than the member before it.
    ''' </summary>
    h264
End Enum

''' <summary>
''' Dim inside a Structure declares public fields, so every field here is public, just like those
''' marked Public.
''' </summary>
Public Structure TITLE_RECORD
    Dim Filename As String
    Dim TemporaryFilename As String
    Dim Checked As Boolean
    Dim CheckedToModify As Boolean
    Public TrackID As Integer
    Public Flags() As Byte
    Public Length As Long
    Public Language As String
    Public Format As String
    Public Profile As String
    Dim FontName As String
    Dim FontSize As Single
End Structure

Public Structure AUDIO_RECORD
    Dim Filename As String
    Dim TemporaryFilename As String
    Dim NeedToConvert As Boolean
    Dim ReasonToConvert As REASON_TO_CONVERT
    Dim Checked As Boolean
    Public TrackID As Integer
    Public Flags() As Byte
    Public Length As Long
    Public Format As String
    Public Profile As String
    Public SamplingRate As Integer
    Public Channels As Integer
    Public BitRateMode As String
    Public BitRate As Integer
    Public MaxBitRate As Integer
End Structure

''' <summary>
''' Flags is an array, so copying this structure copies the reference, and both copies share the
''' same bytes.
''' </summary>
Public Structure VIDEO_RECORD
    Dim Filename As String
    Dim TemporaryFilename As String
    Dim NeedToConvert As Boolean
    Dim ReasonToConvert As REASON_TO_CONVERT
    Dim Checked As Boolean
    Public TrackID As Integer
    Public Flags() As Byte
    Public Length As Long
    Public Language As String
    Public Format As String
    Public Height As Integer
    Public Width As Integer
    Public FPS As Single
    Public Bitrate As Long
    Public MaxBitrate As Long
    Public BitRateMode As String
    Public Colorimetry As String
    Public BitPerColor As Integer
    Public Profile As String
    Dim __MP4_Compatible As Boolean
    Dim __MP4_NeedToConvert As Boolean
    Dim __CABAC As Boolean
    Dim __ReFrames As Integer
    Dim __PacketBitStream As Boolean
    Dim __BVOP As Boolean
    Dim __QPel As Boolean
    Dim __GMC As Single
End Structure

''' <summary>
''' Subtypes share their base's leading digits, e.g. AVI_XVID 111 under AVI 110, and WAV_AAC 212
''' under WAV 210.
''' </summary>
Public Enum MEDIA_FORMAT
    AVI = 110
    AVI_XVID = 111
    AVI_DVIX = 112
    AVI_DX50 = 113
    MP4 = 120
    M4V = 121
    H264 = 130
    X264 = 131
    WAV = 210
    WAV_MP3 = 211
    WAV_AAC = 212
    WAV_AC3 = 213
    MP3 = 240
    AAC = 250
    AC3 = 260
    UNKNOWN = 0
    INVALID = -1000
    UNSUPPORTED = -2000
End Enum

''' <summary>
''' Groups one file's single video record with arrays of audio and title records, which stay Nothing
''' until they are assigned.
''' </summary>
Public Structure TRACK_LIST_RECORD
    Public Format As MEDIA_FORMAT
    Public Filename, TemporaryFilename As String
    Public SkipByError As Boolean
    Public ErrorMessage As String
    Public VIDEO As VIDEO_RECORD
    Public AUDIO() As AUDIO_RECORD
    Public TITLE() As TITLE_RECORD
End Structure

Public Enum BYTE_ORDER
    MOTOROLA = 1
    INTEL = 0
End Enum

Public Enum TYPE_OF_RECORD
    MP4_ATOM = 100001
    AVI_CHUNK = 200001
    AVI_LIST = 200002
End Enum

''' <summary>
''' LIST holds child records of the same type, so a file's structure can be held as a tree. DATA is
''' typed Object and can hold a payload of any type.
''' </summary>
Public Structure ID_RECORD
    Public Index As Long
    Public Size As Long
    Public Type As TYPE_OF_RECORD
    Public Path As String
    Public ID As String
    Public Length As Integer
    Public FourCC As String
    Public DATA As Object
    Public LIST() As ID_RECORD
End Structure
