''' <summary>
''' Parses an AVI (RIFF) file into a tree of records and turns its stream headers into a track list.
''' The constructor sets up a little-endian FILEIO reader. __load then walks every RIFF and LIST
''' record recursively through __get_id_list_all, which decodes each avih, strh and strf chunk into
''' its record's DATA along the way. The top-level records go into ATOMS. FIND locates hdrl\avih and
''' the strh and strf chunks by backslash path, and __load pairs them into TRACKS. The file is
''' closed at the end of loading, so TRACKLIST reads no file data and works only from the decoded
''' records.
''' </summary>
Public Class AVI

    ''' <summary>
    ''' Little-endian reader created in New and shared by every property below. Most reads take an
    ''' absolute file offset.
    ''' </summary>
    Private IOS As FILEIO

    ''' <summary>
    ''' Top-level records of the file, each holding its nested records in LIST. Filled by __load and
    ''' searched by FIND.
    ''' </summary>
    Public ATOMS() As ID_RECORD

    ''' <summary>
    ''' One entry per strh stream header, filled only when an avih was found. Nothing means no
    ''' usable file was loaded.
    ''' </summary>
    Public TRACKS() As TRACK_RECORD

    Public Enum TYPE_OF_RECORD As Integer
        CHUNK = 0
        LIST = 1
    End Enum

#Region "STRUCTURES & TYPES"

    '#####################################################################
    '#####################################################################
    'AVI RECORD STRUCTURES
    '#####################################################################
    '#####################################################################

    '===================[ avi header record ] ===================
    Public Structure avih_record
        Public MicroSecPerFrame As Int32
        Public MaxBytesPerSec As Int32
        Public PaddingGranularity As Int32
        Public Flags As Int32
        Public TotalFrames As Int32
        Public InitialFrames As Int32
        Public Streams As Int32
        Public SuggestedBufferSize As Int32
        Public Width As Int32
        Public Height As Int32
        ''' <summary>
        ''' Read as four Int32 values from offset 40, which makes the decoded header 56 bytes long.
        ''' </summary>
        Public Reserved() As Int32
    End Structure

    ''' <summary>
    ''' Decodes or writes the main header at SeekIndex, which is the start of the chunk's data,
    ''' eight bytes past its ID, as __get_id passes it. Each field sits four bytes after the
    ''' previous one.
    ''' </summary>
    Private Property __avih(ByVal SeekIndex As Int64) As avih_record
        Get
            With __avih

                .MicroSecPerFrame = IOS.__int32(SeekIndex + 0)
                .MaxBytesPerSec = IOS.__int32(SeekIndex + 4)
                .PaddingGranularity = IOS.__int32(SeekIndex + 8)
                .Flags = IOS.__int32(SeekIndex + 12)
                .TotalFrames = IOS.__int32(SeekIndex + 16)
                .InitialFrames = IOS.__int32(SeekIndex + 20)
                .Streams = IOS.__int32(SeekIndex + 24)
                .SuggestedBufferSize = IOS.__int32(SeekIndex + 28)
                .Width = IOS.__int32(SeekIndex + 32)
                .Height = IOS.__int32(SeekIndex + 36)
                .Reserved = IOS.__int32(SeekIndex + 40, 4)
            End With
        End Get
        Set(value As avih_record)
            IOS.__int32(SeekIndex + 0) = value.MicroSecPerFrame
            IOS.__int32(SeekIndex + 4) = value.MaxBytesPerSec
            IOS.__int32(SeekIndex + 8) = value.PaddingGranularity
            IOS.__int32(SeekIndex + 12) = value.Flags
            IOS.__int32(SeekIndex + 16) = value.TotalFrames
            IOS.__int32(SeekIndex + 20) = value.InitialFrames
            IOS.__int32(SeekIndex + 24) = value.Streams
            IOS.__int32(SeekIndex + 28) = value.SuggestedBufferSize
            IOS.__int32(SeekIndex + 32) = value.Width
            IOS.__int32(SeekIndex + 36) = value.Height
            ' Reserved must not be Nothing, because its Length decides how many values are written
            ' back.
            IOS.__int32(SeekIndex + 40, value.Reserved.Length) = value.Reserved
        End Set
    End Property
    '===================[ avi header record ] ===================

    '===================[ strh RECORD ] ===================
    Public Structure strh_record

        ''' <summary>
        ''' Four-character codes are kept as strings, so the stream type compares directly against
        ''' "vids", "auds" and "txts".
        ''' </summary>
        Public fccType As String        '4 bytes
        Public fccHandler As String     '4 bytes
        Public Flags As Int32           '4 bytes 
        Public Priority As Int16        '2 bytes
        Public Language As Int16        '2 bytes
        Public InitialFrames As Int32   '4 bytes
        Public Scale As Int32           '4 bytes
        Public Rate As Int32            '4 bytes
        Public Start As Int32           '4 bytes
        Public Length As Int32          '4 bytes
        Public SuggestedBufferSize As Int32     '4 bytes
        Public Quality As Int32                 '4 bytes
        Public SampleSize As Int32              '4 bytes

        'object which will contain various classes
        Public Frame As Object

    End Structure

    ''' <summary>
    ''' Reads and writes the first 48 bytes of a stream header at fixed offsets from the chunk data.
    ''' Frame is left unset by the getter.
    ''' </summary>
    Private Property __strh(ByVal SeekIndex As Long) As strh_record
        Get

            With __strh

                .fccType = IOS.__str(SeekIndex + 0, , 4)
                .fccHandler = IOS.__str(SeekIndex + 4, , 4)
                .Flags = IOS.__int32(SeekIndex + 8)
                ' Priority and Language are two-byte fields sharing one four-byte slot, which is
                ' why InitialFrames starts at 16.
                .Priority = IOS.__int16(SeekIndex + 12)
                .Language = IOS.__int16(SeekIndex + 14)
                .InitialFrames = IOS.__int32(SeekIndex + 16)
                .Scale = IOS.__int32(SeekIndex + 20)
                .Rate = IOS.__int32(SeekIndex + 24)
                .Start = IOS.__int32(SeekIndex + 28)
                .Length = IOS.__int32(SeekIndex + 32)
                .SuggestedBufferSize = IOS.__int32(SeekIndex + 36)
                .Quality = IOS.__int32(SeekIndex + 40)
                .SampleSize = IOS.__int32(SeekIndex + 44)
            End With

        End Get

        Set(value As strh_record)
            IOS.__str(SeekIndex + 0, , 4) = value.fccType
            IOS.__str(SeekIndex + 4, , 4) = value.fccHandler
            IOS.__int32(SeekIndex + 8) = value.Flags
            IOS.__int16(SeekIndex + 12) = value.Priority
            IOS.__int16(SeekIndex + 14) = value.Language
            IOS.__int32(SeekIndex + 16) = value.InitialFrames
            IOS.__int32(SeekIndex + 20) = value.Scale
            IOS.__int32(SeekIndex + 24) = value.Rate
            IOS.__int32(SeekIndex + 28) = value.Start
            IOS.__int32(SeekIndex + 32) = value.Length
            IOS.__int32(SeekIndex + 36) = value.SuggestedBufferSize
            IOS.__int32(SeekIndex + 40) = value.Quality
            IOS.__int32(SeekIndex + 44) = value.SampleSize
        End Set
    End Property
    '===================[ strh RECORD ] ===================


    '===================[ strf ] ===================
    Public Structure BITMAPINFOHEADER

        Public Size As Int32            '4 bytes
        Public Width As Int32           '4 bytes
        Public Height As Int32          '4 bytes
        Public Planes As Int16          '2 bytes
        Public BitCount As Int16        '2 bytes
        ''' <summary>
        ''' Read as four characters, so the codec shows as its FourCC text rather than as a number.
        ''' </summary>
        Public Compression As String    '4 bytes
        Public SizeImage As Int32       '4 bytes
        Public XPelsPerMeter As Int32   '4 bytes
        Public YPelsPerMeter As Int32   '4 bytes
        Public ClrUsed As Int32         '4 bytes
        Public ClrImportant As Int32    '4 bytes

    End Structure

    ''' <summary>
    ''' Values of the audio format tag. TRACKLIST shows a track's format through this enum's
    ''' ToString, so a tag not listed here shows as its number.
    ''' </summary>
    Public Enum WAVE_FORMAT As Int16
        PCM = &H1
        ADPCM = &H2
        DTS = &H8
        DRM = &H9
        AC2 = &H30   '  AC2 Digital Audio Format
        MPEG = &H50  '  MPEG Audio Layer 1,2
        MP3 = &H55
        WMA1 = &H160
        WMA2 = &H161
        WMA3 = &H162
        WMA_LOSSLESS = &H163
        WMA_SPDIF = &H164
        MPEG2AAC = &H180
        DTS_DS = &H190
        AC3 = &H2000
        MSCE = &H2500
        ''' <summary>
        ''' The S suffix makes &amp;HA106 a Short literal, read as a negative Int16, so it fits the
        ''' enum's Int16 base type. As a plain Integer, 41222 would not fit.
        ''' </summary>
        AAC = &HA106S

    End Enum

    Public Structure WAVEFORMATEX
        Public FormatTag As WAVE_FORMAT     '2 bytes
        Public Channels As Int16            '2 bytes
        Public SamplesPerSec As Int32       '4 bytes
        Public AvgBytesPerSec As Int32      '4 bytes
        Public BlockAlign As Int16          '2 bytes
        Public BitsPerSample As Int16       '2 bytes
        Public Size As Int16                '2 bytes
    End Structure

    ''' <summary>
    ''' Type repeats the strh stream type. RAW holds a boxed BITMAPINFOHEADER or WAVEFORMATEX, or
    ''' Nothing for other stream types.
    ''' </summary>
    Public Structure strf_record

        Public Type As String
        Public RAW As Object

    End Structure

    ''' <summary>
    ''' Reads 40 bytes of video format at fixed offsets from the chunk data start. The setter writes
    ''' back to the same offsets.
    ''' </summary>
    Private Property __strf_vids(ByVal SeekIndex As Long) As BITMAPINFOHEADER
        Get

            With __strf_vids
                .Size = IOS.__int32(SeekIndex + 0)
                .Width = IOS.__int32(SeekIndex + 4)
                .Height = IOS.__int32(SeekIndex + 8)
                .Planes = IOS.__int16(SeekIndex + 12)
                .BitCount = IOS.__int16(SeekIndex + 14)
                .Compression = IOS.__str(SeekIndex + 16, , 4)
                .SizeImage = IOS.__int32(SeekIndex + 20)
                .XPelsPerMeter = IOS.__int32(SeekIndex + 24)
                .YPelsPerMeter = IOS.__int32(SeekIndex + 28)
                .ClrUsed = IOS.__int32(SeekIndex + 32)
                .ClrImportant = IOS.__int32(SeekIndex + 36)
            End With


        End Get
        Set(value As BITMAPINFOHEADER)
            With value
                IOS.__int32(SeekIndex + 0) = .Size
                IOS.__int32(SeekIndex + 4) = .Width
                IOS.__int32(SeekIndex + 8) = .Height
                IOS.__int16(SeekIndex + 12) = .Planes
                IOS.__int16(SeekIndex + 14) = .BitCount
                IOS.__str(SeekIndex + 16, , 4) = .Compression
                IOS.__int32(SeekIndex + 20) = .SizeImage
                IOS.__int32(SeekIndex + 24) = .XPelsPerMeter
                IOS.__int32(SeekIndex + 28) = .YPelsPerMeter
                IOS.__int32(SeekIndex + 32) = .ClrUsed
                IOS.__int32(SeekIndex + 36) = .ClrImportant
            End With
        End Set
    End Property
    Private Property __strf_auds(ByVal SeekIndex As Long) As WAVEFORMATEX
        Get

            With __strf_auds
                .FormatTag = DirectCast(IOS.__int16(SeekIndex + 0), WAVE_FORMAT)
                .Channels = IOS.__int16(SeekIndex + 2)
                .SamplesPerSec = IOS.__int32(SeekIndex + 4)
                .AvgBytesPerSec = IOS.__int32(SeekIndex + 8)
                .BlockAlign = IOS.__int16(SeekIndex + 10)
                .BitsPerSample = IOS.__int16(SeekIndex + 12)
                .Size = IOS.__int16(SeekIndex + 14)
            End With


        End Get
        Set(value As WAVEFORMATEX)

            With value
                IOS.__int16(SeekIndex + 0) = DirectCast(.FormatTag, Int16)
                IOS.__int16(SeekIndex + 2) = .Channels
                IOS.__int32(SeekIndex + 4) = .SamplesPerSec
                IOS.__int32(SeekIndex + 8) = .AvgBytesPerSec
                IOS.__int16(SeekIndex + 10) = .BlockAlign
                IOS.__int16(SeekIndex + 12) = .BitsPerSample
                IOS.__int16(SeekIndex + 14) = .Size
            End With

        End Set
    End Property

    ''' <summary>
    ''' The strh stream type picks the layout. vids reads BITMAPINFOHEADER and auds reads
    ''' WAVEFORMATEX. txts or any other type leaves RAW Nothing, which TRACKLIST never casts.
    ''' </summary>
    Private Property __strf(ByVal SeekIndex As Long, ByVal Type As String) As strf_record
        Get
            With __strf

                ' Type comes from the strh that precedes this strf in the same list. If the strf
                ' comes first, Type is empty and RAW stays Nothing.
                If Type = "vids" Then
                    .RAW = __strf_vids(SeekIndex)
                ElseIf Type = "auds" Then
                    .RAW = __strf_auds(SeekIndex)
                ElseIf Type = "txts" Then
                    .RAW = Nothing

                Else
                    .RAW = Nothing

                End If
                .Type = Type
            End With

        End Get
        Set(value As strf_record)

            ' Writes back only the video or audio layout. A txts stream writes nothing.
            With value
                If .Type = "vids" Then

                    __strf_vids(SeekIndex) = DirectCast(.RAW, BITMAPINFOHEADER)

                ElseIf Type = "auds" Then

                    __strf_auds(SeekIndex) = DirectCast(.RAW, WAVEFORMATEX)

                ElseIf Type = "txts" Then

                End If
            End With

        End Set
    End Property
    '===================[ strf ] ===================


    Public Structure TRACK_RECORD
        ''' <summary>
        ''' Every track gets the same avih, the first one found under hdrl.
        ''' </summary>
        Public avih As ID_RECORD
        Public strh As ID_RECORD
        Public strf As ID_RECORD
    End Structure
#End Region


#Region "BASIC-ROUTINES"
    ''' <summary>
    ''' Reads the record at SeekIndex: its ID, the size of its data and, for RIFF and LIST, the list
    ''' type. Size is the whole step to the next record, header and pad byte included. avih, strh
    ''' and strf are decoded into DATA, strf with the stream type of the strh before it.
    ''' </summary>
    Private Function __get_id(ByVal SeekIndex As Long, ByVal Length As Long, ByVal ParentName As String, ByVal TRACKTYPE As String) As ID_RECORD
        Dim RET As New ID_RECORD
        RET.Index = SeekIndex
        RET.ID = IOS.__str(SeekIndex, False, 4)
        ' No offset is given, so this read relies on the reader position left by the ID read; the
        ' two reads must stay in this order. Example of Size below: a Length of 5 gives 8 + 5 + 1
        ' = 14.
        RET.Length = IOS.__int32
        ' Data is padded to an even size, and the pad byte is not counted in the size field.
        RET.Size = 8 + RET.Length + (RET.Length And 1)
        If RET.ID = "RIFF" OrElse RET.ID = "LIST" Then
            ' RIFF and LIST use their list type as the path segment, so FIND matches lists by
            ' names like hdrl or strl.
            RET.Type = NORRALIN.TYPE_OF_RECORD.AVI_LIST
            ' Also positional: the list type is read straight after the size field, at SeekIndex +
            ' 8.
            RET.FourCC = IOS.__str(False, 4)
            RET.Path = RET.FourCC
        Else
            RET.Type = NORRALIN.TYPE_OF_RECORD.AVI_CHUNK
            RET.FourCC = ""
            RET.Path = RET.ID
        End If
        ' Child paths join the parent's path and their own name with a backslash, e.g.
        ' hdrl\strl\strh, the form FIND splits on.
        If ParentName <> "" Then RET.Path = ParentName & "\" & RET.Path
        ' The 8 skips the ID and size fields. Chunks with other IDs leave DATA empty.
        Select Case RET.ID
            Case "avih" : RET.DATA = __avih(SeekIndex + 8)
            Case "strh" : RET.DATA = __strh(SeekIndex + 8)
            Case "strf" : RET.DATA = __strf(SeekIndex + 8, TRACKTYPE)
        End Select
        Return RET
    End Function

    'Returns the list of all ID from the 
    'specified location of the source
    'all ID are indexed in this list 
    Private Function __get_id_list(ByVal SeekIndex As Long, ByVal Length As Long, ByVal ParentName As String) As ID_RECORD()

        Dim List() As ID_RECORD = Nothing
        ' Callers pass a length that runs 8 bytes past the real end of the list; the loop test
        ' below takes those 8 bytes back.
        Dim LIST_END As Long = SeekIndex + Length

        Dim tmpATOM As ID_RECORD
        ' Carries the stream type of the last strh into later strf records of this list. It starts
        ' empty on each call, so a strh in one strl never affects another strl.
        Dim TRACKTYPE As String = ""
        Dim TMPSTRH As New strh_record
        ' Example: a LIST at 0 with Length 100 has Size 108. Its children start at 12 with Length
        ' 104, so LIST_END is 116 and the loop runs while SeekIndex < 108, the list's true end. At
        ' top level the loop stops once 8 or fewer bytes remain.
        While SeekIndex < LIST_END - 8

            tmpATOM = __get_id(SeekIndex, Length, ParentName, TRACKTYPE)

            ' A size field of -8 or less gives Size <= 0. Stopping here keeps SeekIndex from
            ' standing still or moving backwards.
            If tmpATOM.Size <= 0 Then
                Exit While
            End If

            ' The array grows by one element per record and keeps file order.
            If List Is Nothing Then
                ReDim List(0)
                List(0) = tmpATOM
            Else
                ReDim Preserve List(List.Length)
                List(List.Length - 1) = tmpATOM
            End If

            If tmpATOM.ID = "strh" Then
                ' DATA holds the boxed strh_record decoded by __get_id, and is unboxed here.
                TMPSTRH = tmpATOM.DATA
                TRACKTYPE = TMPSTRH.fccType
            End If

            SeekIndex += tmpATOM.Size

        End While

        Return List
    End Function

    Private Function __get_id_list_all(ByVal SeekIndex As Long, ByVal Length As Long, Optional ByVal ParentName As String = "") As ID_RECORD()

        ' ParentName is "movi" only for the children of a LIST whose full path is movi. Those
        ' children are never indexed, and the movi record itself stays in the tree with LIST
        ' Nothing.
        If ParentName = "movi" Then
            Return Nothing
        End If

        Dim List() As ID_RECORD = __get_id_list(SeekIndex, Length, ParentName)
        ' A RIFF or LIST with no child records keeps its LIST Nothing.
        If List Is Nothing Then Return Nothing

        For i As Integer = 0 To List.Length - 1
            Select Case List(i).ID
                Case "RIFF"
                    ' RIFF children start after the ID, size and list type, at Index + 12, and get
                    ' no parent name, so paths begin below the RIFF, as in hdrl\avih.
                    List(i).LIST = __get_id_list_all(List(i).Index + 12, List(i).Size - 4)
                Case "LIST"
                    ' LIST children take this list's path as their prefix.
                    List(i).LIST = __get_id_list_all(List(i).Index + 12, List(i).Size - 4, List(i).Path)
            End Select

        Next
        Return List

    End Function

#End Region

    Private Sub __load(ByVal Filename As String)
        If IOS.__fileopen(Filename) Then

            Try

                ' Walks the whole file from offset 0. Every top-level record becomes a root of the
                ' tree.
                Dim MainList() As ID_RECORD = __get_id_list_all(0, IOS.__filelength, "")
                Dim i As Int32


                Dim AVIH_TRACK() As ID_RECORD
                Dim STRH_TRACK() As ID_RECORD
                Dim STRF_TRACK() As ID_RECORD

                If Not MainList Is Nothing Then
                    ReDim ATOMS(MainList.Length - 1)
                    For i = 0 To MainList.Length - 1
                        ATOMS(i) = MainList(i)
                    Next
                    ' These paths are searched inside ATOMS(0) only, the first top-level record.
                    AVIH_TRACK = FIND("hdrl\avih")
                    STRH_TRACK = FIND("hdrl\strl\strh")
                    STRF_TRACK = FIND("hdrl\strl\strf")

                    If Not AVIH_TRACK Is Nothing Then

                        ' Pairs the i-th strh with the i-th strf in file order, which lines up
                        ' when each strl holds one strh followed by one strf. With no strh, or
                        ' with fewer strf than strh, the indexing throws and the Catch below
                        ' clears TRACKS.
                        ReDim TRACKS(STRH_TRACK.Length - 1)

                        For i = 0 To TRACKS.Length - 1
                            TRACKS(i).avih = AVIH_TRACK(0)
                            TRACKS(i).strh = STRH_TRACK(i)
                            TRACKS(i).strf = STRF_TRACK(i)
                        Next

                    End If

                End If

            Catch ex As Exception
                ' Any parse failure shows a message box instead of reaching the caller, leaves no
                ' tracks, so IsVALID is False, and the file is closed either way.
                TRACKS = Nothing
                MsgBox("Unkown error occured while loading '" & Filename & "'", MsgBoxStyle.OkOnly, "Error")
            Finally
                IOS.__fileclose()
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Matches one path segment per recursion level: a LIST by its list type, any other record by
    ''' its ID. At the last segment every match is collected. Otherwise the match's children are
    ''' searched with the next segment and their results appended, so results keep file order.
    ''' Returns Nothing when nothing matches.
    ''' </summary>
    Private Function __find(ByVal SUB_LIST() As ID_RECORD, ByVal ID() As String, ByVal ID_Index As Int32) As Object()

        Dim RET() As Object = Nothing
        If SUB_LIST Is Nothing Then Return Nothing
        For i As Integer = 0 To SUB_LIST.Length - 1

            Dim strID As String = SUB_LIST(i).ID
            If strID = "LIST" Then
                strID = SUB_LIST(i).FourCC
            End If
            If (strID = ID(ID_Index)) Then

                If ID.Length - 1 = ID_Index Then
                    If RET Is Nothing Then

                        ReDim RET(0)
                    Else

                        ReDim Preserve RET(RET.Length)
                    End If
                    RET(RET.Length - 1) = SUB_LIST(i)
                Else
                    ' Records without children have LIST Nothing, which the check at the top turns
                    ' into no result.
                    Dim TMP_RET() As Object = __find(SUB_LIST(i).LIST, ID, ID_Index + 1)


                    If Not TMP_RET Is Nothing Then
                        If RET Is Nothing Then
                            RET = TMP_RET
                        Else

                            For j As Integer = 0 To TMP_RET.Length - 1
                                ReDim Preserve RET(RET.Length)

                                RET(RET.Length - 1) = TMP_RET(j)
                            Next
                        End If
                    End If

                End If


            End If
        Next
        Return RET
    End Function

    Public Sub New(Optional ByVal Filename As String = "")
        ' RIFF stores numbers little-endian, hence the Intel byte order.
        IOS = New FILEIO(BYTE_ORDER.INTEL)
        ' Without a filename nothing is loaded: ATOMS and TRACKS stay Nothing and IsVALID returns
        ' False.
        If Not Filename = "" Then
            Me.__load(Filename)
        End If

    End Sub

    ''' <summary>
    ''' True only after __load found an avih and built the tracks without error.
    ''' </summary>
    Public Function IsVALID() As Boolean
        Return Not TRACKS Is Nothing
    End Function

    ''' <summary>
    ''' Splits path on backslashes and searches the children of top-level record RIFFIndex; an index
    ''' beyond ATOMS throws. For example, hdrl\strl\strh returns one record per stream. The Object
    ''' results from __find are copied into a typed array.
    ''' </summary>
    Public Function FIND(ByVal path As String, Optional ByVal RIFFIndex As Int32 = 0) As ID_RECORD()

        If Not ATOMS Is Nothing Then

            Dim RET() As Object = __find(ATOMS(RIFFIndex).LIST, path.Split("\"), 0)
            Dim resID() As ID_RECORD
            If Not RET Is Nothing Then

                ReDim resID(RET.Length - 1)
                For i As Integer = 0 To RET.Length - 1
                    resID(i) = RET(i)
                Next
                Return resID

            End If
        End If
        Return Nothing
    End Function


    Public Property [TRACK](ByVal TrackID As Int32) As TRACK_RECORD
        Get

            If Not TRACKS Is Nothing Then
                ' A negative TrackID passes this check, and the array access then throws. Past the
                ' end, the getter returns a default TRACK_RECORD.
                If TrackID < TRACKS.Length Then
                    Return TRACKS(TrackID)
                End If
            End If
            Return Nothing

        End Get

        Set(value As TRACK_RECORD)

            ' Indexes past the end, or any index when no file was loaded, are ignored.
            If Not TRACKS Is Nothing AndAlso TrackID < TRACKS.Length Then
                TRACKS(TrackID) = value
            End If


        End Set
    End Property

#Region "OUTPUT-CLIP RELATED FUNCTIONALITY"

    ''' <summary>
    ''' Builds one VIDEO entry plus AUDIO and TITLE arrays from TRACKS, in track order. A later vids
    ''' track overwrites the fields of an earlier one.
    ''' </summary>
    Public Function TRACKLIST() As TRACK_LIST_RECORD

        Dim RET As New TRACK_LIST_RECORD

        If Not TRACKS Is Nothing Then

            For i As Integer = 0 To TRACKS.Length - 1
                ' These assignments unbox the DATA decoded at load time; nothing is read from the
                ' file here.
                Dim avih As avih_record = TRACKS(i).avih.DATA
                Dim strh As strh_record = TRACKS(i).strh.DATA
                Dim strf As strf_record = TRACKS(i).strf.DATA

                Select Case strh.fccType

                    Case "vids"

                        RET.VIDEO.Filename = IOS.__filename
                        RET.VIDEO.TrackID = i

                        RET.VIDEO.Width = (CType(strf.RAW, BITMAPINFOHEADER).Width)
                        RET.VIDEO.Height = (CType(strf.RAW, BITMAPINFOHEADER).Height)

                        ' The / operator divides as Double, so a Rate of 30000 over a Scale of
                        ' 1001 gives about 29.97 frames per second rather than 29.
                        RET.VIDEO.FPS = (strh.Rate / strh.Scale)
                        RET.VIDEO.Language = "und"
                        ' Length in milliseconds, using the total frame count from the main
                        ' header: 1500 frames at 25 FPS gives 1500 * 1000 / 25 = 60000.
                        RET.VIDEO.Length = (avih.TotalFrames * 1000) / RET.VIDEO.FPS

                        RET.VIDEO.Format = (CType(strf.RAW, BITMAPINFOHEADER).Compression)
                        RET.VIDEO.TemporaryFilename = IOS.__filename

                    Case "auds"

                        ' Grows by one per audio track, so AUDIO(n) is the n-th auds stream, while
                        ' TrackID keeps its index in TRACKS.
                        If RET.AUDIO Is Nothing Then
                            ReDim RET.AUDIO(0)
                        Else
                            ReDim Preserve RET.AUDIO(RET.AUDIO.Length)
                        End If
                        RET.AUDIO(RET.AUDIO.Length - 1).Filename = IOS.__filename
                        RET.AUDIO(RET.AUDIO.Length - 1).TrackID = i

                        RET.AUDIO(RET.AUDIO.Length - 1).SamplingRate = (CType(strf.RAW, WAVEFORMATEX).SamplesPerSec)
                        ' Copies the video length computed so far, so it is filled only when the
                        ' vids track comes before this one in TRACKS.
                        RET.AUDIO(RET.AUDIO.Length - 1).Length = RET.VIDEO.Length
                        ' Bytes per second times 8 gives bits per second: 16000 gives 128000.
                        RET.AUDIO(RET.AUDIO.Length - 1).BitRate = (CType(strf.RAW, WAVEFORMATEX).AvgBytesPerSec * 8)
                        RET.AUDIO(RET.AUDIO.Length - 1).Channels = (CType(strf.RAW, WAVEFORMATEX).Channels)
                        ' A tag listed in WAVE_FORMAT shows as its name, e.g. &H55 as MP3. Any
                        ' other tag shows as its number.
                        RET.AUDIO(RET.AUDIO.Length - 1).Format = (CType(strf.RAW, WAVEFORMATEX).FormatTag.ToString)
                        RET.AUDIO(RET.AUDIO.Length - 1).TemporaryFilename = ""

                    Case "txts"
                        ' Text tracks have no decoded format, so only the file name, track index,
                        ' video length and fixed defaults are filled.
                        If RET.TITLE Is Nothing Then
                            ReDim RET.TITLE(0)
                        Else
                            ReDim Preserve RET.TITLE(RET.TITLE.Length)
                        End If
                        RET.TITLE(RET.TITLE.Length - 1).Filename = IOS.__filename
                        RET.TITLE(RET.TITLE.Length - 1).TrackID = i


                        RET.TITLE(RET.TITLE.Length - 1).Length = RET.VIDEO.Length
                        RET.TITLE(RET.TITLE.Length - 1).Language = "und"
                        RET.TITLE(RET.TITLE.Length - 1).Format = ""
                        RET.TITLE(RET.TITLE.Length - 1).TemporaryFilename = ""

                End Select

            Next

        End If

        Return RET

    End Function

#End Region

End Class
