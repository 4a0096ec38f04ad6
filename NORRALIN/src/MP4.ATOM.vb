Partial Public Class MP4

#Region "ATOM"
    ' Sample entry formats whose stsd entry is decoded as a visual or an audio record. Any other
    ' format keeps the bytes after its 16-byte entry header as a Byte() in data.
    Dim STSD_VISUAL() As String = {"avc1", "avc3", "hvc1", "hev1", "mp4v", "s263", "encv"}
    Dim STSD_AUDIO() As String = {"mp4a", "enca", "samr", "sawb", "ac-3", "ec-3", "alac", "Opus", ".mp3"}

    ' The fixed part of a sample entry (size, format, 6 reserved bytes, data_reference_index), and
    ' of a visual and an audio entry as far as their decoded fields go.
    Const STSD_ENTRY_HEADER As Long = 16
    Const STSD_VISUAL_LENGTH As Long = 86
    Const STSD_AUDIO_LENGTH As Long = 36

    ''' <summary>
    ''' Reads the atom at SeekIndex. A 32-bit size of 1 takes the 64-bit size that follows the type,
    ''' and a size of 0 reaches the end of the file for a top-level atom. A size of 0 inside a
    ''' parent (the terminator QuickTime may put in udta), a size smaller than the header or an
    ''' atom that does not fit its header into the file gives Size 0, which ends the list.
    ''' </summary>
    Private Function __get_id(ByVal SeekIndex As Long, ByVal Length As Long, ByVal ParentName As String) As ID_RECORD
        Dim Result As ID_RECORD = Nothing
        Dim Size As Long
        Dim HeaderSize As Long = 8

        Result.Size = 0
        If SeekIndex < 0 OrElse SeekIndex + 8 > IOS.__filelength Then Return Result

        ' The size is unsigned, so 2 GB to 4 GB atoms must not turn negative.
        Size = CLng(IOS.__int32(SeekIndex)) And &HFFFFFFFFL
        Result.ID = IOS.__str(False, 4)

        If Size = 1 Then
            Size = IOS.__int64
            HeaderSize = 16
        ElseIf Size = 0 Then
            If ParentName = "" Then Size = IOS.__filelength - SeekIndex
        End If

        If Size < HeaderSize Then
            Result.Size = 0
            Return Result
        End If

        Result.Index = SeekIndex
        Result.Size = Size
        Result.Type = TYPE_OF_RECORD.MP4_ATOM
        If ParentName = "" Then
            Result.Path = Result.ID
        Else
            Result.Path = ParentName & "/" & Result.ID
        End If
        ' Length is an Integer, so a payload of 2 GB or more (a large mdat) is cut to its maximum.
        If Size - HeaderSize > Integer.MaxValue Then
            Result.Length = Integer.MaxValue
        Else
            Result.Length = CInt(Size - HeaderSize)
        End If

        ' The callers read and write these at Index + 8, so only atoms with an 8-byte header are
        ' decoded.
        If HeaderSize = 8 Then
            Select Case Result.ID
                Case "ftyp"
                    Result.DATA = __ftyp(Result.Index + 8, Result.Size - 8)
                Case "tkhd"
                    Result.DATA = __tkhd(Result.Index + 8)
                Case "mdhd"
                    Result.DATA = __mdhd(Result.Index + 8)
                Case "hdlr"
                    Result.DATA = __hdlr(Result.Index + 8)
                Case "stsd"
                    Result.DATA = __stsd(Result.Index + 8)
                Case "stsz"
                    ' Only the sample count, after version, flags and sample_size.
                    Result.DATA = IOS.__int32(Result.Index + 16)
            End Select
        End If

        Return Result
    End Function

    ''' <summary>
    ''' The payload length of the atom whose payload starts at SeekIndex, from the 32-bit size in
    ''' its 8-byte header at SeekIndex - 8, cut at the end of the file.
    ''' </summary>
    Private Function __payload_length(ByVal SeekIndex As Long) As Long
        Dim Size As Long = CLng(IOS.__int32(SeekIndex - 8)) And &HFFFFFFFFL

        If SeekIndex + Size - 8 > IOS.__filelength Then Return IOS.__filelength - SeekIndex
        Return Size - 8
    End Function

    ''' <summary>
    ''' A time or duration at the cursor: 32 bits kept as Integer in a version 0 box, 64 bits kept as
    ''' Long in a version 1 box.
    ''' </summary>
    Private Property __time(ByVal Version As Byte) As Object
        Get
            If Version = 1 Then Return IOS.__int64
            Return IOS.__int32
        End Get
        Set(ByVal value As Object)
            If Version = 1 Then
                IOS.__int64 = CLng(value)
            Else
                IOS.__int32 = CInt(value)
            End If
        End Set
    End Property

    Private Property __tkhd(ByVal SeekIndex As Long) As tkhd_record
        Get
            Dim D As tkhd_record

            D.version = IOS.__byte(SeekIndex)
            D.flags = IOS.__byte(3)
            D.creation_time = __time(D.version)
            D.modification_time = __time(D.version)
            D.track_ID = IOS.__int32
            D.reserved00 = IOS.__int32
            D.duration = __time(D.version)
            D.reserved01 = IOS.__int32
            D.reserved02 = IOS.__int32
            D.layer = IOS.__int16
            D.alternate_group = IOS.__int16
            D.volume = IOS.__int16
            D.reserved03 = IOS.__int16
            D.matrix = IOS.__int32(9)
            D.width = IOS.__int32
            D.height = IOS.__int32

            Return D
        End Get
        Set(ByVal value As tkhd_record)
            IOS.__byte(SeekIndex) = value.version
            IOS.__byte(3) = value.flags
            __time(value.version) = value.creation_time
            __time(value.version) = value.modification_time
            IOS.__int32 = value.track_ID
            IOS.__int32 = value.reserved00
            __time(value.version) = value.duration
            IOS.__int32 = value.reserved01
            IOS.__int32 = value.reserved02
            IOS.__int16 = value.layer
            IOS.__int16 = value.alternate_group
            IOS.__int16 = value.volume
            IOS.__int16 = value.reserved03
            IOS.__int32(9) = value.matrix
            IOS.__int32 = value.width
            IOS.__int32 = value.height
        End Set
    End Property

    ''' <summary>
    ''' language is the packed 15-bit code as it is stored (see __ToLanguage).
    ''' </summary>
    Private Property __mdhd(ByVal SeekIndex As Long) As mdhd_record
        Get
            Dim D As mdhd_record

            D.version = IOS.__byte(SeekIndex)
            D.flags = IOS.__byte(3)
            D.creation_time = __time(D.version)
            D.modification_time = __time(D.version)
            D.timescale = IOS.__int32
            D.duration = __time(D.version)
            D.language = IOS.__int16
            D.pre_defined = IOS.__int16

            Return D
        End Get
        Set(ByVal value As mdhd_record)
            IOS.__byte(SeekIndex) = value.version
            IOS.__byte(3) = value.flags
            __time(value.version) = value.creation_time
            __time(value.version) = value.modification_time
            IOS.__int32 = value.timescale
            __time(value.version) = value.duration
            IOS.__int16 = value.language
            IOS.__int16 = value.pre_defined
        End Set
    End Property

    ''' <summary>
    ''' name holds every byte left in the box, one character a byte, terminator included. On write
    ''' it is cut or zero-padded to the box, so the box never changes its size.
    ''' </summary>
    Private Property __hdlr(ByVal SeekIndex As Long) As hdlr_record
        Get
            Dim D As hdlr_record
            Dim NameLength As Long = __payload_length(SeekIndex) - 24

            D.version = IOS.__byte(SeekIndex)
            D.flag = IOS.__byte(3)
            D.type = IOS.__str(False, 4)
            D.subtype = IOS.__str(False, 4)
            D.manufacturer = IOS.__str(False, 4)
            D.flags = IOS.__int32
            D.flagsmask = IOS.__int32
            If NameLength > 0 Then
                D.name = IOS.__str(False, CInt(NameLength))
            Else
                D.name = ""
            End If

            Return D
        End Get
        Set(ByVal value As hdlr_record)
            Dim NameLength As Long = __payload_length(SeekIndex) - 24

            IOS.__byte(SeekIndex) = value.version
            IOS.__byte(3) = value.flag
            IOS.__str(False, 4) = value.type
            IOS.__str(False, 4) = value.subtype
            IOS.__str(False, 4) = value.manufacturer
            IOS.__int32 = value.flags
            IOS.__int32 = value.flagsmask
            If NameLength > 0 Then IOS.__str(False, CInt(NameLength)) = value.name
        End Set
    End Property

    ''' <summary>
    ''' Each entry's type tells what its data holds: "visual" an stsd_visual_record, "audio" an
    ''' stsd_audio_record, "data" a Byte() with everything after the 16-byte entry header. The
    ''' padding of the first two keeps the bytes after the decoded fields (avcC, esds, btrt...), so
    ''' each entry is written back whole and at its own size. Entries that do not fit the box are
    ''' not read.
    ''' </summary>
    Private Property __stsd(ByVal SeekIndex As Long) As stsd_record
        Get
            Dim D As stsd_record
            Dim LimitLocate As Long = SeekIndex + __payload_length(SeekIndex)
            Dim EntryIndex As Long
            Dim Count As Integer = 0

            D.version = IOS.__byte(SeekIndex)
            D.flag = IOS.__byte(3)
            D.number_of_entries = IOS.__int32
            D.entries = Nothing

            EntryIndex = SeekIndex + 8
            Do While Count < D.number_of_entries AndAlso EntryIndex + STSD_ENTRY_HEADER <= LimitLocate
                Dim E As stsd_sub_record = Nothing
                Dim Rest As Long

                E.sample_description_size = IOS.__int32(EntryIndex)
                If E.sample_description_size < STSD_ENTRY_HEADER OrElse EntryIndex + E.sample_description_size > LimitLocate Then Exit Do

                E.data_format = IOS.__str(False, 4)
                E.reserved00 = IOS.__int32
                E.reserved01 = IOS.__int16
                E.data_reference_index = IOS.__int16

                If Array.IndexOf(STSD_VISUAL, E.data_format) > -1 AndAlso E.sample_description_size >= STSD_VISUAL_LENGTH Then
                    Dim V As stsd_visual_record = Nothing

                    V.pre_defined00 = IOS.__int32(4)
                    V.width = IOS.__int16
                    V.height = IOS.__int16
                    V.horizresolution = IOS.__int32
                    V.vertresolution = IOS.__int32
                    V.reserved00 = IOS.__int32
                    V.frame_count = IOS.__int16
                    V.compressorname = IOS.__str(True, 32)
                    V.depth = IOS.__int16
                    V.pre_defined01 = IOS.__int16
                    Rest = E.sample_description_size - STSD_VISUAL_LENGTH
                    If Rest > 0 Then V.padding = IOS.__byte(CInt(Rest))

                    E.data = V
                    E.type = "visual"
                ElseIf Array.IndexOf(STSD_AUDIO, E.data_format) > -1 AndAlso E.sample_description_size >= STSD_AUDIO_LENGTH Then
                    Dim A As stsd_audio_record = Nothing

                    A.reserved00 = IOS.__int32
                    A.reserved01 = IOS.__int32
                    A.channelcount = IOS.__int16
                    A.samplecount = IOS.__int16
                    A.pre_defined = IOS.__int16
                    A.reserved02 = IOS.__int16
                    A.samplerate = IOS.__int32
                    Rest = E.sample_description_size - STSD_AUDIO_LENGTH
                    If Rest > 0 Then A.padding = IOS.__byte(CInt(Rest))

                    E.data = A
                    E.type = "audio"
                Else
                    Rest = E.sample_description_size - STSD_ENTRY_HEADER
                    If Rest > 0 Then
                        E.data = IOS.__byte(CInt(Rest))
                    Else
                        E.data = Nothing
                    End If
                    E.type = "data"
                End If

                If D.entries Is Nothing Then
                    ReDim D.entries(0)
                Else
                    ReDim Preserve D.entries(D.entries.Length)
                End If
                D.entries(D.entries.Length - 1) = E

                EntryIndex += E.sample_description_size
                Count += 1
            Loop

            Return D
        End Get
        Set(ByVal value As stsd_record)
            Dim EntryIndex As Long

            IOS.__byte(SeekIndex) = value.version
            IOS.__byte(3) = value.flag
            IOS.__int32 = value.number_of_entries

            If value.entries Is Nothing Then Return

            EntryIndex = SeekIndex + 8
            For I As Integer = 0 To value.entries.Length - 1
                Dim E As stsd_sub_record = value.entries(I)
                Dim Rest As Long

                IOS.__int32(EntryIndex) = E.sample_description_size
                IOS.__str(False, 4) = E.data_format
                IOS.__int32 = E.reserved00
                IOS.__int16 = E.reserved01
                IOS.__int16 = E.data_reference_index

                Select Case E.type
                    Case "visual"
                        Dim V As stsd_visual_record = CType(E.data, stsd_visual_record)

                        Me.__stsd_avc1(E.sample_description_size) = V
                        Rest = E.sample_description_size - STSD_VISUAL_LENGTH
                        If Rest > 0 Then IOS.__byte(CInt(Rest)) = V.padding
                    Case "audio"
                        Dim A As stsd_audio_record = CType(E.data, stsd_audio_record)

                        IOS.__int32 = A.reserved00
                        IOS.__int32 = A.reserved01
                        IOS.__int16 = A.channelcount
                        IOS.__int16 = A.samplecount
                        IOS.__int16 = A.pre_defined
                        IOS.__int16 = A.reserved02
                        IOS.__int32 = A.samplerate
                        Rest = E.sample_description_size - STSD_AUDIO_LENGTH
                        If Rest > 0 Then IOS.__byte(CInt(Rest)) = A.padding
                    Case Else
                        Rest = E.sample_description_size - STSD_ENTRY_HEADER
                        If Rest > 0 Then IOS.__byte(CInt(Rest)) = CType(E.data, Byte())
                End Select

                EntryIndex += E.sample_description_size
            Next
        End Set
    End Property
#End Region

End Class
