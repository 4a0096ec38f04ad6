''' <summary>
''' Collects helpers for a media tool: hex formatting of bytes and integers in a chosen byte order,
''' extension checks, file listing, codec compatibility rules, and loaders that turn a file into
''' track records. The byte order given to the constructor is the only field, and only the Int16,
''' Int32 and Int64 hex overloads use it. Loading first checks the extension, then lets MediaInfo,
''' AVI, MP4 or SUBTITLE fill the records, and finally marks default tracks as checked.
''' NEED_TO_CONVERT then inspects a loaded video or audio record and returns the first rule it
''' breaks.
''' </summary>
Public Class COMMON
    ''' <summary>
    ''' Set once in the constructor; MOTOROLA reverses the bytes BitConverter produces, while INTEL
    ''' keeps them as given.
    ''' </summary>
    Private varByteOrder As BYTE_ORDER = BYTE_ORDER.INTEL
    Public Sub New(Optional ByVal ORDER As BYTE_ORDER = BYTE_ORDER.INTEL)
        varByteOrder = ORDER
    End Sub

    Public Function __ToHEX(ByVal value As Byte) As String
        ' Adding 256 forces a three-digit hex value so a leading zero survives: 10 becomes 266,
        ' Hex gives "10A", and Substring(1, 2) keeps "0A"; 255 gives "1FF" and then "FF".
        Return Hex(value + 256).Substring(1, 2)
    End Function

    Public Function __ToHEX(ByVal value() As Byte, Optional ByVal Separator As String = "") As String
        Dim varReturn As String = ""
        ' An empty array skips the loop and returns an empty string.
        For varIndex As Integer = 0 To value.Length - 1
            ' The separator goes only between bytes, never before the first: {1, 171} with ":"
            ' gives "01:AB"; each byte adds two characters, so varReturn is never empty after the
            ' first pass.
            If varReturn <> "" Then
                varReturn = varReturn & Separator & __ToHEX(value(varIndex))
            Else
                varReturn = __ToHEX(value(varIndex))
            End If

        Next
        Return varReturn
    End Function

    Public Function __ToHEX(ByVal value As Int16) As String
        ' GetBytes follows the machine's byte order; on a little-endian machine 258 becomes 02 01,
        ' so INTEL prints "0201" and MOTOROLA, after the reverse, prints "0102".
        Dim varBuffer() As Byte = System.BitConverter.GetBytes(value)

        If varByteOrder = BYTE_ORDER.MOTOROLA Then
            System.Array.Reverse(varBuffer, 0, varBuffer.Length)
        End If

        Return __ToHEX(varBuffer, "")
    End Function


    Public Function __ToHEX(ByVal value As Int32) As String
        ' Same scheme with four bytes: on a little-endian machine 258 gives "02010000" in INTEL
        ' order and "00000102" in MOTOROLA order.
        Dim varBuffer() As Byte = System.BitConverter.GetBytes(value)

        If varByteOrder = BYTE_ORDER.MOTOROLA Then
            System.Array.Reverse(varBuffer, 0, varBuffer.Length)
        End If

        Return __ToHEX(varBuffer, "")
    End Function

    Public Function __ToHEX(ByVal value As Int64) As String
        ' Eight bytes, so the result is always sixteen hex digits.
        Dim varBuffer() As Byte = System.BitConverter.GetBytes(value)

        If varByteOrder = BYTE_ORDER.MOTOROLA Then
            System.Array.Reverse(varBuffer, 0, varBuffer.Length)
        End If

        Return __ToHEX(varBuffer, "")
    End Function

    ''' <summary>
    ''' Dispatches on the exact runtime type; Int16 and any type not tested below fall through to an
    ''' empty string. value must not be Nothing, since GetType is called on it.
    ''' </summary>
    Public Function __ToHEX(ByVal value As Object) As String
        If value.GetType Is GetType(Byte) Then
            Return __ToHEX(CByte(value))
        End If

        If value.GetType Is GetType(Byte()) Then
            Dim varBuffer() As Byte = DirectCast(value, System.Byte())
            Return __ToHEX(varBuffer, "")
        End If

        If value.GetType Is GetType(Int32) Then
            Return __ToHEX(CInt(value))
        End If

        If value.GetType Is GetType(Int64) Then
            Return __ToHEX(CLng(value))
        End If

        Return ""
    End Function

    Public Function __getfilelist(ByVal FilePath As String, ByVal FileName As String) As String()
        ' Stays Nothing when no file matches, so callers get Nothing rather than an empty array.
        Dim varFileList() As String = Nothing

        Dim varName As String
        ' FilePath and FileName are joined as given, so FilePath needs its trailing separator and
        ' FileName may hold wildcards.
        varName = Dir(FilePath & FileName, FileAttribute.Normal)

        If varName <> "" Then
            Do While varName <> ""
                If varFileList Is Nothing Then
                    ReDim varFileList(0)
                Else
                    ' ReDim takes an upper bound, so passing the current Length grows the array by
                    ' exactly one slot, which the next line fills.
                    ReDim Preserve varFileList(varFileList.Length)
                End If

                varFileList(varFileList.Length - 1) = varName

                ' Dir with no argument continues the search begun above; the runtime keeps its
                ' position, so another Dir call in between would disturb this loop.
                varName = Dir()
            Loop
        End If

        Return varFileList
    End Function

    Public Function IsSupportedVideo(ByVal Filename As String) As Boolean
        ' The lower-cased extension keeps its dot, so "Clip.MP4" matches ".mp4".
        Dim varRead As String = IO.Path.GetExtension(Filename).ToLower
        ' Only .mp4, .m4v and .avi return True; the checks below and any unlisted or missing
        ' extension all return False.
        If varRead = ".mp4" OrElse varRead = ".m4v" Then Return True
        If varRead = ".avi" Then Return True

        If varRead = ".mkv" Then Return False
        If varRead = ".h264" Then Return False
        If varRead = ".x264" Then Return False
        If varRead = ".264" Then Return False
        Return False
    End Function

    Public Function IsSupportedAudio(ByVal Filename As String) As Boolean
        Dim varRead As String = IO.Path.GetExtension(Filename).ToLower
        ' Audio is accepted only from the same .mp4, .m4v and .avi containers; .aac, .wav and .mp3
        ' give False here even though LOAD_AUDIO reads them.
        If varRead = ".mp4" OrElse varRead = ".m4v" Then Return True
        If varRead = ".avi" Then Return True

        If varRead = ".aac" Then Return False
        If varRead = ".wav" Then Return False
        If varRead = ".mp3" Then Return False

        If varRead = ".mkv" Then Return False
        Return False
    End Function

    Public Function IsSupportedTitle(ByVal Filename As String) As Boolean
        Dim varRead As String = IO.Path.GetExtension(Filename).ToLower
        ' These are the two extensions LOAD_TITLE knows how to load.
        If varRead = ".srt" Then Return True
        If varRead = ".smi" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failing rule is returned, so a 1280x720 AVC
    ''' Baseline clip reports GENERAL_ToBigSize, not its codec state; 720x480 is the largest size
    ''' that passes, since either dimension over its limit fails.
    ''' </summary>
    Public Function NEED_TO_CONVERT(ByVal Video As VIDEO_RECORD) As REASON_TO_CONVERT
        '''GENERAL SIZE
        If Video.Width > 720 Or Video.Height > 480 Then Return REASON_TO_CONVERT.GENERAL_ToBigSize

        '''AVC
        Select Case Video.Format.ToUpper
            Case "AVC1", "AVC"
                If Video.Profile.StartsWith("Baseline") Then
                    If Video.__CABAC = True Then
                        Return REASON_TO_CONVERT.AVC_CABAC
                    Else
                        Return REASON_TO_CONVERT.NONE
                    End If
                Else
                    Return REASON_TO_CONVERT.AVC_NotBaseLine
                End If
            Case "DX50", "DIVX", "XVID", "ASP"
                ' Tested in the order __BVOP, __GMC above zero, then __QPel; only the first one
                ' present is reported.
                If Video.__BVOP = True Then Return REASON_TO_CONVERT.ASP_BFrame
                If Video.__GMC > 0 Then Return REASON_TO_CONVERT.ASP_GMC
                If Video.__QPel = True Then Return REASON_TO_CONVERT.ASP_QPel
                Return REASON_TO_CONVERT.NONE

            Case "H264"
                Return REASON_TO_CONVERT.AVC_UnknownProfile

            Case "MP4V", "3IV2", "RMP4", "SEDG", "PVMM", "M4CC", "NDIG", "FVFW"
                Return REASON_TO_CONVERT.MPEG4_LowCompatiblity

            Case "MP4S"
                Return REASON_TO_CONVERT.MPEG4_NotSupprtedByMP4BOX

            Case "MPG4", "MP42", "MP43"
                Return REASON_TO_CONVERT.MPEG4_NonStandadCodec

            Case "DIV3", "DIV4"
                Return REASON_TO_CONVERT.MPEG4_LowCompatiblity

            Case "MPG1", "MPG2", "MPG4", "WMV1", "WMV2"
                Return REASON_TO_CONVERT.GENERAL_UnsupportedCodec

            ' Any format string not listed, including an empty one, is reported as unknown.
            Case Else
                Return REASON_TO_CONVERT.GENERAL_UnknownCodec

        End Select
    End Function

    Public Function NEED_TO_CONVERT(ByVal Audio As AUDIO_RECORD) As REASON_TO_CONVERT
        ' Only AAC, in any letter case, is accepted as it is; every other format needs converting.
        Select Case Audio.Format.ToUpper
            Case "AAC"
                Return REASON_TO_CONVERT.NONE
        End Select

        Return REASON_TO_CONVERT.GENERAL_UnsupportedCodec
    End Function

    ''' <summary>
    ''' MediaInfo reads the tracks, and an empty VIDEO.Filename in its result marks the file
    ''' INVALID; MP4 files are also parsed by the MP4 class to fill the subtitle tracks.
    ''' </summary>
    Public Function GET_INFO(ByVal Filename As String) As TRACK_LIST_RECORD
        Dim varTRACKLIST As TRACK_LIST_RECORD
        Dim varMediaInfo As New MediaInfo("", True)
        varTRACKLIST = Nothing

        If IsSupportedVideo(Filename) Then
            Select Case IO.Path.GetExtension(Filename).ToLower
                Case ".avi"
                    varTRACKLIST = varMediaInfo.__RECORDS(Filename)
                    If varTRACKLIST.VIDEO.Filename <> "" Then
                        varTRACKLIST.Format = MEDIA_FORMAT.AVI
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case ".mp4", ".m4v"
                    varTRACKLIST = varMediaInfo.__RECORDS(Filename)
                    If varTRACKLIST.VIDEO.Filename <> "" Then
                        varTRACKLIST.Format = MEDIA_FORMAT.MP4
                        varTRACKLIST.VIDEO.TemporaryFilename = varTRACKLIST.VIDEO.Filename
                        Dim varMP4 As New MP4(Filename)
                        Dim varList As TRACK_LIST_RECORD = varMP4.TRACKLIST
                        ' The MP4 parser's subtitle list replaces MediaInfo's when MediaInfo found
                        ' none or a different count; an equal count keeps MediaInfo's records.
                        If varTRACKLIST.TITLE Is Nothing Then
                            varTRACKLIST.TITLE = varList.TITLE
                        Else
                            If varList.TITLE IsNot Nothing AndAlso varList.TITLE.Length <> varTRACKLIST.TITLE.Length Then varTRACKLIST.TITLE = varList.TITLE
                        End If
                        If varTRACKLIST.TITLE IsNot Nothing Then
                            ' Every MP4 subtitle track gets the same Arial 12 defaults and is
                            ' selected.
                            For Index As Integer = 0 To varTRACKLIST.TITLE.Length - 1
                                varTRACKLIST.TITLE(Index).FontName = "Arial"
                                varTRACKLIST.TITLE(Index).FontSize = 12
                                varTRACKLIST.TITLE(Index).Checked = True
                            Next
                        End If
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case ".m4v"
                    varTRACKLIST = varMediaInfo.__RECORDS(Filename)
                    If varTRACKLIST.VIDEO.Filename <> "" Then
                        varTRACKLIST.Format = MEDIA_FORMAT.M4V
                        varTRACKLIST.VIDEO.TemporaryFilename = varTRACKLIST.VIDEO.Filename
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case Else
                    varTRACKLIST.Format = MEDIA_FORMAT.UNSUPPORTED
            End Select
            ' After parsing, the video track and the first audio and subtitle tracks are selected
            ' by default.
            varTRACKLIST.VIDEO.Checked = True
            If varTRACKLIST.AUDIO IsNot Nothing Then varTRACKLIST.AUDIO(0).Checked = True
            If varTRACKLIST.TITLE IsNot Nothing Then varTRACKLIST.TITLE(0).Checked = True
        Else
            varTRACKLIST.Format = MEDIA_FORMAT.UNKNOWN
        End If
        Return varTRACKLIST
    End Function

    ''' <summary>
    ''' Same flow as GET_INFO, but the AVI and MP4 parsers read the file, and their IsVALID decides
    ''' between a real track list and MEDIA_FORMAT.INVALID.
    ''' </summary>
    Public Function LOAD_VIDEO(ByVal Filename As String) As TRACK_LIST_RECORD
        Dim varTRACKLIST As TRACK_LIST_RECORD

        varTRACKLIST = Nothing
        If IsSupportedVideo(Filename) Then
            Select Case IO.Path.GetExtension(Filename).ToLower
                Case ".avi"
                    Dim varAVI As New AVI(Filename)
                    If varAVI.IsVALID Then
                        varTRACKLIST = varAVI.TRACKLIST
                        varTRACKLIST.Format = MEDIA_FORMAT.AVI
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case ".mp4"
                    Dim varMP4 As New MP4(Filename)
                    If varMP4.IsVALID Then
                        varTRACKLIST = varMP4.TRACKLIST
                        varTRACKLIST.Format = MEDIA_FORMAT.MP4
                        ' For MP4 input, the video's temporary file is the source file itself.
                        varTRACKLIST.VIDEO.TemporaryFilename = varTRACKLIST.VIDEO.Filename
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case ".m4v"
                    Dim varMP4 As New MP4(Filename)
                    If varMP4.IsVALID Then
                        varTRACKLIST = varMP4.TRACKLIST
                        varTRACKLIST.Format = MEDIA_FORMAT.M4V
                        varTRACKLIST.VIDEO.TemporaryFilename = varTRACKLIST.VIDEO.Filename
                    Else
                        varTRACKLIST.Format = MEDIA_FORMAT.INVALID
                    End If
                Case Else
                    varTRACKLIST.Format = MEDIA_FORMAT.UNSUPPORTED
            End Select
            varTRACKLIST.VIDEO.Checked = True
            If varTRACKLIST.AUDIO IsNot Nothing Then varTRACKLIST.AUDIO(0).Checked = True
            If varTRACKLIST.TITLE IsNot Nothing Then varTRACKLIST.TITLE(0).Checked = True
        Else
            varTRACKLIST.Format = MEDIA_FORMAT.UNKNOWN
        End If
        Return varTRACKLIST
    End Function

    Public Function LOAD_AUDIO(ByVal Filename As String) As AUDIO_RECORD
        ' Fields start at empty or zero, so an unknown extension still returns a record, with an
        ' empty Format.
        Dim varReturn As New AUDIO_RECORD
        varReturn.Filename = Filename : varReturn.TemporaryFilename = Filename
        varReturn.Format = "" : varReturn.TrackID = 0
        varReturn.Length = 0
        varReturn.Channels = 0 : varReturn.SamplingRate = 0 : varReturn.BitRate = 0
        Select Case IO.Path.GetExtension(Filename).ToLower
            Case ".aac"
                Dim varMP4 As New MP4(Filename)
                If varMP4.IsVALID Then
                    Dim varList As TRACK_LIST_RECORD = varMP4.TRACKLIST
                    If varList.AUDIO IsNot Nothing Then
                        ' The parsed file's first audio track replaces the whole record, defaults
                        ' included; Format is then forced to "aac" whatever the parser reported.
                        varReturn = varMP4.TRACKLIST.AUDIO(0)
                        varReturn.Format = "aac"
                    End If
                End If

            Case ".wav"
                ' .wav and .mp3 are not parsed; only Format is set, and the numeric fields stay
                ' zero.
                varReturn.Format = "wav"

            Case ".mp3"
                varReturn.Format = "mp3"

        End Select

        varReturn.Checked = True
        Return varReturn
    End Function

    ''' <summary>
    ''' A failed or unknown load still returns a record with an empty Format and zero Length, but
    ''' with the shared defaults set below.
    ''' </summary>
    Public Function LOAD_TITLE(ByVal Filename As String) As TITLE_RECORD
        Dim varReturn As New TITLE_RECORD
        varReturn.Filename = Filename : varReturn.TemporaryFilename = Filename : varReturn.TrackID = 0
        varReturn.Format = "" : varReturn.Length = 0
        Dim varSUBTITLE As New SUBTITLE
        Select Case IO.Path.GetExtension(Filename).ToLower
            Case ".srt"
                If varSUBTITLE.SRT_LOAD(Filename) = True Then
                    ' Length is the final time the loaded subtitle reports.
                    varReturn.Length = varSUBTITLE.__time_final()
                    varReturn.Format = "srt"
                End If

            Case ".smi"
                If varSUBTITLE.SMI_LOAD(Filename) = True Then
                    varReturn.Length = varSUBTITLE.__time_final()
                    varReturn.Format = "smi"
                    ' The converted subtitle goes beside the source with the last three characters
                    ' swapped, so "movie.smi" becomes "movie.srt"; this relies on the extension
                    ' having matched ".smi" above.
                    varReturn.TemporaryFilename = Filename.Substring(0, Filename.Length - 3) & "srt"
                End If
        End Select

        ' "und" is the ISO 639 code for an undetermined language.
        varReturn.Language = "und"
        varReturn.CheckedToModify = False
        varReturn.FontName = "Arial"
        varReturn.FontSize = 12
        varReturn.Checked = True
        Return varReturn
    End Function
End Class
