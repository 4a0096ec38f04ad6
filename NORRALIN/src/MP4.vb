Partial Public Class MP4

    ''' <summary>
    ''' Each FILE_RECORD keeps the atom tree that __get_id_list_all builds for a file. ATOMS stays
    ''' Nothing until __load finds at least one atom.
    ''' </summary>
    Structure FILE_RECORD
        Dim Filename As String
        Dim ATOMS() As ID_RECORD
    End Structure

    ''' <summary>
    ''' Each field holds the ID_RECORD that __load picked for one track. It pairs the I-th match of
    ''' each FIND path, so every field refers to the same trak only when each trak holds each atom
    ''' once.
    ''' </summary>
    Structure TRACK_RECORD
        Dim ftyp As ID_RECORD
        Dim tkhd As ID_RECORD
        Dim mdhd As ID_RECORD
        Dim hdlr As ID_RECORD
        Dim stsd As ID_RECORD
        Dim stsz As ID_RECORD
    End Structure

    Structure dref_sub_record
        Dim Size As Short
        Dim ID As String
        Dim name As String
        Dim location As String
    End Structure

    ''' <summary>
    ''' The dref, stsc, stsd and stts records all follow one layout: a version byte, flag bytes, an
    ''' entry count and an entries array. stco and co64 follow it too, and differ only in offset
    ''' width (Integer against Long).
    ''' </summary>
    Structure dref_record
        Dim version As Byte
        Dim flag() As Byte
        Dim number_of_entries As Integer
        Dim entries() As dref_sub_record
    End Structure

    Structure stsc_sub_record
        Dim first_chunk As Integer
        Dim samples_per_chunk As Integer
        Dim sample_description_index As Integer
    End Structure

    Structure stsc_record
        Dim version As Byte
        Dim flag() As Byte
        Dim number_of_entries As Integer
        Dim entries() As stsc_sub_record

    End Structure

    Structure stsd_audio_record
        Dim reserved00 As Integer
        Dim reserved01 As Integer
        Dim channelcount As Short
        Dim samplecount As Short
        Dim pre_defined As Short
        Dim reserved02 As Short
        Dim samplerate As Integer
        Dim padding() As Byte
    End Structure

    Structure stsd_avcC_record
        Dim configurationVersion As Byte
        Dim AVCProfileIndication As Byte
        Dim profile_compatibility As Byte
        Dim lengthSizeMinusOne As Byte
        Dim numOfSequenceParameterSets As Byte
        Dim data() As Byte
    End Structure

    Structure stsd_btrt_record
        Dim bufferSizeDB As Integer
        Dim maxBitrate As Integer
        Dim avgBitrate As Integer
    End Structure

    Structure stsd_m4ds_record
        Dim descriptor() As Byte
    End Structure

    Structure stsd_visual_record
        Dim pre_defined00() As Integer
        Dim width As Short
        Dim height As Short
        Dim horizresolution As Integer
        Dim vertresolution As Integer
        Dim reserved00 As Integer
        Dim frame_count As Short
        Dim compressorname As String
        Dim depth As Short
        Dim pre_defined01 As Short
        Dim padding() As Byte
        Dim avcC As stsd_avcC_record
        Dim btrt As stsd_btrt_record
        Dim m4ds As stsd_m4ds_record
    End Structure

    ''' <summary>
    ''' data is typed Object, so one entry can carry any of the sample-entry structures, such as
    ''' stsd_audio_record or stsd_visual_record.
    ''' </summary>
    Structure stsd_sub_record
        Dim sample_description_size As Integer
        Dim data_format As String
        Dim reserved00 As Integer
        Dim reserved01 As Short
        Dim data_reference_index As Short
        Dim data As Object
        Dim type As String
    End Structure

    Structure stsd_record
        Dim version As Byte
        Dim flag() As Byte
        Dim number_of_entries As Integer
        Dim entries() As stsd_sub_record
    End Structure

    Structure stts_sub_record
        Dim sample_count As Integer
        Dim sample_delta As Integer
    End Structure

    Structure stts_record
        Dim version As Byte
        Dim flag() As Byte
        Dim number_of_entries As Integer
        Dim entries() As stts_sub_record
    End Structure

    Structure stco_record
        Dim version As Byte
        Dim flag() As Byte
        Dim entry_count As Integer
        Dim chunk_offset() As Integer
    End Structure

    Structure co64_record
        Dim version As Byte
        Dim flag() As Byte
        Dim entry_count As Integer
        Dim chunk_offset() As Long
    End Structure

    Structure nmhd_record
        Dim version As Byte
        Dim flag() As Byte
    End Structure

    Structure pdin_record
        Dim version As Byte
        Dim flags() As Byte
        Dim rate() As Integer
        Dim initial_delay() As Integer
    End Structure

    Structure smhd_record
        Dim version As Byte
        Dim flag() As Byte
        Dim balance As Short
        Dim reserved As Short
    End Structure

    Structure hmhd_record
        Dim version As Byte
        Dim flag() As Byte
        Dim maxPDUsize As Short
        Dim avgPDUsize As Short
        Dim maxbitrate As Integer
        Dim avgbitrate As Integer
        Dim reserved As Integer
    End Structure

    Structure vmhd_record
        Dim version As Byte
        Dim flag() As Byte
        Dim graphicmode As Short
        Dim opcolor() As Short
    End Structure

    Structure ftyp_record
        Dim major_brand As String
        Dim minor_version As Integer
        Dim compatible_brands() As String
    End Structure

    Structure hdlr_record
        Dim version As Byte
        Dim flag() As Byte
        Dim type As String
        Dim subtype As String
        Dim manufacturer As String
        Dim flags As Integer
        Dim flagsmask As Integer
        Dim name As String
    End Structure

    ''' <summary>
    ''' creation_time, modification_time and duration are Object because their width follows
    ''' version. TRACKLIST reads duration through CInt when version is 0 and through CLng otherwise.
    ''' The __ToInt32, __ToInt64 and __ToDate overloads that take Object pick their path by the
    ''' runtime type of the value.
    ''' </summary>
    Structure mdhd_record
        Dim version As Byte
        Dim flags() As Byte
        Dim creation_time As Object
        Dim modification_time As Object
        Dim timescale As Integer
        Dim duration As Object
        Dim language As Short
        Dim pre_defined As Short
    End Structure

    ''' <summary>
    ''' width and height are 16.16 fixed-point values, and TRACKLIST keeps only their integer part.
    ''' </summary>
    Structure tkhd_record
        Dim version As Byte
        Dim flags() As Byte
        Dim creation_time As Object
        Dim modification_time As Object
        Dim track_ID As Integer
        Dim reserved00 As Integer
        Dim duration As Object
        Dim reserved01 As Integer
        Dim reserved02 As Integer
        Dim layer As Short
        Dim alternate_group As Short
        Dim volume As Short
        Dim reserved03 As Short
        Dim matrix() As Integer
        Dim width As Integer
        Dim height As Integer
    End Structure

    Structure mvhd_record
        Dim version As Byte
        Dim flags() As Byte
        Dim creation_time As Object
        Dim modification_time As Object
        Dim timescale As Integer
        Dim duration As Object
        Dim rate As Integer
        Dim volume As Short
        Dim reserved00 As Short
        Dim reserved01 As Integer
        Dim reserved02 As Integer
        Dim matrix() As Integer
        Dim pre_defined() As Integer
        Dim next_track_ID As Integer
    End Structure
#Region "MEMBER"
    ''' <summary>
    ''' IOS is created in New with BYTE_ORDER.MOTOROLA. __load, __save and TRACK's setter each open
    ''' and close it around their own reads and writes. The __ftyp and __stsd_avc1 accessors open
    ''' nothing themselves.
    ''' </summary>
    Protected IOS As FILEIO

    Dim ID_L1() As String = {"ftyp", "pdin", "moov", "moof", "mfra", "mdat", "free", "skip", "meta"}
    ''' <summary>
    ''' __get_id_list_all descends into the payload of any atom whose ID is in this list. Every
    ''' other atom, stsd and meta included, stays a leaf whose LIST is not filled.
    ''' </summary>
    Dim ID_LS() As String = {"moov", "trak", "edts", "mdia", "minf", "dinf", "stbl", "mvex",
                             "moof", "traf", "mfra", "skip", "udta", "dinf", "ipro", "sinf"}

    Public FILE As FILE_RECORD
    ''' <summary>
    ''' TRACKS holds one entry per tkhd found by __load. It is Nothing when no file is loaded or no
    ''' tkhd exists, and IsVALID reports exactly that.
    ''' </summary>
    Public TRACKS() As TRACK_RECORD
#End Region
#Region "Methods"
    ''' <summary>
    ''' This reads a 16.16 fixed-point number. For example, 98304 / 65536 = 1.5, and 72 * 65536
    ''' comes back as 72.0.
    ''' </summary>
    Private Function __toFloat16(ByVal value As Integer) As Single
        Return value / (256 * 256)
    End Function

    ''' <summary>
    ''' This reads an 8.8 fixed-point number. For example, 256 gives 1.0 and 384 gives 1.5.
    ''' </summary>
    Private Function __toFloat08(ByVal value As Short) As Single

        Return value / 256
    End Function

    ''' <summary>
    ''' The input's Kind is ignored, because only raw Ticks are subtracted. Whole seconds are
    ''' truncated by \. For example, a time 90.7 s past the base gives 907,000,000 ticks, and \
    ''' 10,000,000 gives 90.
    ''' </summary>
    Private Function __ToInt32(ByVal value As DateTime) As Integer
        Dim Ticks As Long = value.Ticks
        Dim BaseDate As DateTime = New DateTime(1904, 1, 1, 0, 0, 0)

        ' Seconds since 1904, kept as the unsigned 32 bits that __ToDate reads back.
        Return BitConverter.ToInt32(BitConverter.GetBytes((Ticks - BaseDate.Ticks) \ TimeSpan.TicksPerSecond), 0)
    End Function

    ''' <summary>
    ''' An Integer passes through unchanged and a DateTime is converted. Any other type gives 0. A
    ''' Nothing value raises NullReferenceException at GetType.
    ''' </summary>
    Private Function __ToInt32(ByVal value As Object) As Integer
        If value.GetType Is GetType(Integer) Then Return CType(value, Integer)
        If value.GetType Is GetType(DateTime) Then Return __ToInt32(CType(value, DateTime))
        Return 0

    End Function
    ''' <summary>
    ''' Unlike the Int32 overload, this one keeps the full 64-bit second count.
    ''' </summary>
    Private Function __ToInt64(ByVal data As DateTime) As Long
        Dim Ticks As Long = data.Ticks
        Dim BaseDate As DateTime = New DateTime(1904, 1, 1, 0, 0, 0)

        Return BitConverter.ToInt64(BitConverter.GetBytes((Ticks - BaseDate.Ticks) \ TimeSpan.TicksPerSecond), 0)
    End Function

    ''' <summary>
    ''' Only Long and DateTime are accepted. An Integer value, such as a version-0 time, returns 0
    ''' here rather than being widened.
    ''' </summary>
    Private Function __ToInt64(ByVal value As Object) As Long
        If value.GetType Is GetType(Long) Then Return CType(value, Long)
        If value.GetType Is GetType(DateTime) Then Return __ToInt64(CType(value, DateTime))
        Return 0
    End Function

    ''' <summary>
    ''' The four bytes are padded to eight, and the new high bytes are zero. The count is therefore
    ''' read as unsigned on a little-endian host: for example, -1 becomes 4,294,967,295 seconds. The
    ''' result has DateTimeKind.Utc.
    ''' </summary>
    Private Function __ToDate(ByVal value As Integer) As DateTime
        Dim O() As Byte
        Dim BaseDate As DateTime = New DateTime(1904, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        O = BitConverter.GetBytes(value)
        ReDim Preserve O(7)
        Return BaseDate.AddSeconds(BitConverter.ToInt64(O, 0))
    End Function
    ''' <summary>
    ''' The Long is taken as a signed second count, with no unsigned reinterpretation.
    ''' </summary>
    Private Function __ToDate(ByVal value As Long) As DateTime
        Dim BaseDate As DateTime = New DateTime(1904, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Return BaseDate.AddSeconds(value)
    End Function
    ''' <summary>
    ''' For any type other than Integer or Long, the base date is returned with Kind Unspecified,
    ''' unlike the Utc results of the typed overloads.
    ''' </summary>
    Private Function __ToDate(ByVal value As Object) As DateTime
        If value.GetType Is GetType(Integer) Then Return __ToDate(CType(value, Integer))
        If value.GetType Is GetType(Long) Then Return __ToDate(CType(value, Long))

        Return New DateTime(1904, 1, 1)

    End Function


    ''' <summary>
    ''' Each byte becomes the character with that code through Chr, and the string is built by
    ''' concatenation. An empty array gives an empty string.
    ''' </summary>
    Private Function __ToString(ByVal value() As Byte) As String
        Dim result As String = ""
        For I As Integer = 0 To value.Length - 1
            result &= Chr(value(I))
        Next
        Return result
    End Function

    ''' <summary>
    ''' BitConverter gives bytes in host order. Reversing them on a little-endian host puts the high
    ''' byte first, as the file stores it.
    ''' </summary>
    Private Function __ToString(ByVal value As Short) As String
        Dim O() As Byte = BitConverter.GetBytes(value)
        Array.Reverse(O, 0, O.Length)
        Return __ToString(O)
    End Function

    Private Function __ToString(ByVal value As Integer) As String
        Dim O() As Byte = BitConverter.GetBytes(value)
        Array.Reverse(O, 0, O.Length)
        Return __ToString(O)
    End Function

    ''' <summary>
    ''' The eight bytes are reversed in the same way, giving an eight-character string.
    ''' </summary>
    Private Function __ToString(ByVal value As Long) As String
        Dim O() As Byte = BitConverter.GetBytes(value)
        Array.Reverse(O, 0, O.Length)
        Return __ToString(O)
    End Function


    ''' <summary>
    ''' A numeric value is turned into characters byte by byte, high byte first. For example,
    ''' &amp;H66747970 gives "ftyp". Any other type, including String, goes through ToString.
    ''' </summary>
    Private Function __ToString(ByVal value As Object) As String
        If value.GetType Is GetType(Short) Then Return __ToString(CType(value, Short))
        If value.GetType Is GetType(Integer) Then Return __ToString(CType(value, Integer))
        If value.GetType Is GetType(Long) Then Return __ToString(CType(value, Long))
        Return value.ToString
    End Function

    ''' <summary>
    ''' Three 5-bit letters are unpacked, each offset by 96 so that 1 maps to 'a'. LN rebuilds the
    ''' unsigned 16-bit value, so a negative Short still decodes. For example, 5575 gives
    ''' 5575\1024=5 'e', (5575\32) Mod 32=14 'n', and 5575 Mod 32=7 'g', which is "eng".
    ''' </summary>
    Private Function __ToLanguage(ByVal value As Short) As String
        Dim LN As Integer
        Dim O() As Byte = BitConverter.GetBytes(value)
        LN = O(1) * 256 + O(0)
        Return Chr(LN \ 1024 + 96) & Chr((LN \ 32) Mod 32 + 96) & Chr(LN Mod 32 + 96)
    End Function

    ''' <summary>
    ''' This reverses __ToLanguage and needs at least three characters, or Substring throws. For
    ''' example, "eng" gives 5*1024+14*32+7 = 5575, stored as bytes 199 and 21. ToInt16 turns totals
    ''' of 32768 or more into negative Shorts.
    ''' </summary>
    Private Function __FromLanguage(ByVal value As String) As Short
        Dim LN As Integer
        Dim O() As Byte

        LN = (Asc(value.Substring(0, 1)) - 96) * 1024 + (Asc(value.Substring(1, 1)) - 96) * 32 + (Asc(value.Substring(2, 1)) - 96)
        ReDim O(1)
        O(0) = LN Mod 256
        O(1) = LN \ 256

        Return BitConverter.ToInt16(O, 0)
    End Function

    ''' <summary>
    ''' LengthOfRecord counts payload bytes. The first 8 bytes are the brand and the minor version,
    ''' and each further 4 bytes hold one compatible brand. For example, 20 gives (20-8)\4 = 3
    ''' brands, and 22 also gives 3 because the leftover bytes are dropped. The default of -1 leaves
    ''' compatible_brands Nothing. Only the first read passes SeekIndex; the later reads pass no
    ''' position.
    ''' </summary>
    Private Property __ftyp(ByVal SeekIndex As Long, Optional ByVal LengthOfRecord As Long = -1) As ftyp_record

        Get
            Dim D As ftyp_record

            D.major_brand = IOS.__str(SeekIndex, False, 4)
            D.minor_version = IOS.__int32
            If LengthOfRecord > 8 Then
                ReDim D.compatible_brands((LengthOfRecord - 8) \ 4 - 1)
                For I As Integer = 0 To D.compatible_brands.Length - 1
                    D.compatible_brands(I) = IOS.__str(False, 4)
                Next
            End If

            Return D

        End Get
        Set(ByVal value As ftyp_record)
            ' Fields are written in the order the getter reads them, and no size is written. The
            ' number of brands must therefore equal what the atom already holds.
            IOS.__str(SeekIndex, False, 4) = value.major_brand
            IOS.__int32 = value.minor_version
            If value.compatible_brands IsNot Nothing Then
                For I As Integer = 0 To value.compatible_brands.Length - 1
                    IOS.__str(False, 4) = value.compatible_brands(I)
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the visual fields from pre_defined00 through pre_defined01 are written. padding, avcC,
    ''' btrt and m4ds are left untouched. No position is passed, so the caller must place IOS before
    ''' setting this property.
    ''' </summary>
    Private WriteOnly Property __stsd_avc1(ByVal size As Integer) As stsd_visual_record
        Set(ByVal value As stsd_visual_record)


            IOS.__int32(4) = value.pre_defined00
            IOS.__int16 = value.width
            IOS.__int16 = value.height
            IOS.__int32 = value.horizresolution
            IOS.__int32 = value.vertresolution
            IOS.__int32 = value.reserved00
            IOS.__int16 = value.frame_count
            IOS.__str(True, 32) = value.compressorname
            IOS.__int16 = value.depth
            IOS.__int16 = value.pre_defined01

        End Set

    End Property

    ''' <summary>
    ''' This walks sibling atoms from SeekIndex up to SeekIndex+Length, moving forward by each
    ''' atom's Size. For example, a 100-byte range holding atoms of sizes 24 and 76 yields two
    ''' records, and the walk ends at 100. The result is Nothing when the range is empty or its
    ''' first atom is invalid.
    ''' </summary>
    Private Function __get_id_list(ByVal SeekIndex As Long, ByVal Length As Long, ByVal ParentName As String) As ID_RECORD()
        Dim LimitLocate As Long
        Dim Result() As ID_RECORD = Nothing

        LimitLocate = SeekIndex + Length
        Do While SeekIndex < LimitLocate
            Dim ID As ID_RECORD = __get_id(SeekIndex, Length, ParentName)

            ' A Size of zero or less would never move SeekIndex forward. Stopping here keeps the
            ' loop finite and keeps the atoms already collected.
            If ID.Size <= 0 Then Exit Do

            If Result Is Nothing Then
                ReDim Result(0)
                Result(0) = ID
            Else
                ' The array grows by one slot per atom, and the new atom goes into the last slot.
                ReDim Preserve Result(Result.Length)
                Result(Result.Length - 1) = ID
            End If

            SeekIndex += ID.Size
        Loop

        Return Result

    End Function

    ''' <summary>
    ''' The recursion skips the 8-byte header of each container atom (4-byte size plus 4-byte type)
    ''' and parses the remaining Size-8 bytes as children. The container's Path is passed down as
    ''' the parent name for the children.
    ''' </summary>
    Private Function __get_id_list_all(ByVal SeekIndex As Long, ByVal Length As Long, Optional ByVal ParentName As String = "") As ID_RECORD()

        Dim Result() As ID_RECORD = __get_id_list(SeekIndex, Length, ParentName)

        If Result Is Nothing Then Return Nothing

        For I As Integer = 0 To Result.Length - 1
            If Array.IndexOf(ID_LS, Result(I).ID) > -1 Then
                Result(I).LIST = __get_id_list_all(Result(I).Index + 8, Result(I).Size - 8, Result(I).Path)
            End If
        Next

        Return Result

    End Function

    ''' <summary>
    ''' The whole file is parsed into FILE.ATOMS, and then every track-level atom is collected in
    ''' file order. The I-th tkhd is paired with the I-th mdhd, hdlr and stsd, so those lists must
    ''' be at least as long as the tkhd list. Only stsz is checked for length. Finally closes the
    ''' file, but an exception still reaches the caller. If the open fails, FILE and TRACKS are left
    ''' as they were.
    ''' </summary>
    Private Sub __load(ByVal filename As String)
        Dim tkhd() As ID_RECORD
        Dim mdhd() As ID_RECORD
        Dim hdlr() As ID_RECORD
        Dim stsd() As ID_RECORD
        Dim stsz() As ID_RECORD

        If IOS.__fileopen(filename) Then
            Try
                FILE.ATOMS = __get_id_list_all(0, IOS.__filelength, "")

                If FILE.ATOMS IsNot Nothing Then
                    tkhd = FIND("moov/trak/tkhd")
                    mdhd = FIND("moov/trak/mdia/mdhd")
                    hdlr = FIND("moov/trak/mdia/hdlr")
                    stsd = FIND("moov/trak/mdia/minf/stbl/stsd")
                    stsz = FIND("moov/trak/mdia/minf/stbl/stsz")

                    If tkhd IsNot Nothing Then
                        ReDim TRACKS(tkhd.Length - 1)
                        For I As Integer = 0 To tkhd.Length - 1
                            TRACKS(I).tkhd = tkhd(I)
                            TRACKS(I).mdhd = mdhd(I)
                            TRACKS(I).hdlr = hdlr(I)
                            TRACKS(I).stsd = stsd(I)
                            If stsz IsNot Nothing AndAlso I < stsz.Length Then TRACKS(I).stsz = stsz(I)

                        Next
                    End If
                End If
            Finally
                IOS.__fileclose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each record is written 8 bytes past its atom start, into the payload, at the Index stored in
    ''' value. It passes an empty name to __fileopen, as TRACK's setter does. Unlike that setter, it
    ''' does not update TRACKS.
    ''' </summary>
    Private Sub __save(ByVal value As TRACK_RECORD)
        If IOS.__fileopen("") Then
            Try
                Me.__tkhd(value.tkhd.Index + 8) = CType(value.tkhd.DATA, tkhd_record)
                Me.__mdhd(value.mdhd.Index + 8) = CType(value.mdhd.DATA, mdhd_record)
                Me.__hdlr(value.hdlr.Index + 8) = CType(value.hdlr.DATA, hdlr_record)
                Me.__stsd(value.stsd.Index + 8) = CType(value.stsd.DATA, stsd_record)

            Catch ex As Exception
                ' Any write failure is replaced by error -101 naming the file, and the original
                ' exception is not kept. Finally still closes the file.
                Err.Raise(-101, "MP4", "Can not save file '" & IOS.__filename & "'")
            Finally
                IOS.__fileclose()

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Matching is depth-first. At the last path segment every atom with that ID at this level is
    ''' collected; earlier segments recurse into each match and append what is found. For example,
    ''' "moov/trak/tkhd" yields one tkhd per trak, in file order. SUB_LIST must not be Nothing, so
    ''' the path must continue only through atoms whose LIST was filled.
    ''' </summary>
    Private Function __find(ByVal SUB_LIST As ID_RECORD(), ByVal ID() As String, ByVal ID_Index As Integer) As Object()
        Dim Result() As Object = Nothing

        For I As Integer = 0 To SUB_LIST.Length - 1
            If SUB_LIST(I).ID = ID(ID_Index) Then
                If ID.Length - 1 = ID_Index Then
                    If Result Is Nothing Then
                        ReDim Result(0)
                    Else
                        ReDim Preserve Result(Result.Length)
                    End If
                    Result(Result.Length - 1) = SUB_LIST(I)
                Else
                    Dim S() As Object = __find(SUB_LIST(I).LIST, ID, ID_Index + 1)

                    If S IsNot Nothing Then
                        If Result Is Nothing Then
                            Result = S
                        Else
                            For II As Integer = 0 To S.Length - 1
                                ReDim Preserve Result(Result.Length)
                                Result(Result.Length - 1) = S(II)
                            Next
                        End If
                    End If
                End If
            End If
        Next


        Return Result
    End Function

    Public Sub New(Optional ByVal Filename As String = "")
        IOS = New FILEIO(BYTE_ORDER.MOTOROLA)
        If Filename <> "" Then
            __load(Filename)
        End If
    End Sub
    Public Function IsVALID() As Boolean
        Return TRACKS IsNot Nothing
    End Function
    ''' <summary>
    ''' The path is split on '/'. For example, "moov/trak/mdia/hdlr" becomes moov, trak, mdia, hdlr.
    ''' A one-segment path returns only the first top-level atom with that ID. Longer paths search
    ''' below the first such atom, and Nothing means either no tree or no match.
    ''' </summary>
    Public Function FIND(ByVal path As String) As ID_RECORD()
        If FILE.ATOMS IsNot Nothing Then
            Dim Result() As ID_RECORD = Nothing
            Dim A() As Object = Nothing
            Dim ID() As String
            Dim U As Integer
            Dim I As Integer
            ID = path.Split("/"c)
            For I = 0 To FILE.ATOMS.Length - 1
                If FILE.ATOMS(I).ID = ID(0) Then
                    If ID.Length = 1 Then
                        ReDim Result(0)
                        Result(0) = FILE.ATOMS(I)
                        Return Result
                    Else
                        'ID.Length > 1
                        A = __find(FILE.ATOMS(I).LIST, ID, 1)
                        ' Only the first top-level atom with a matching ID is searched. A later
                        ' top-level atom with the same ID is never visited.
                        Exit For
                    End If
                End If
            Next

            ' __find returns Object(), so each element is copied into a typed ID_RECORD array.
            If A IsNot Nothing Then
                ReDim Result(A.Length - 1)
                For U = 0 To A.Length - 1
                    Result(U) = A(U)
                Next
            End If

            Return Result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Tracks are matched by the track_ID in their tkhd data, not by array position. When no track
    ''' matches, Return Nothing gives a TRACK_RECORD with every field at its default.
    ''' </summary>
    Public Property TRACK(ByVal TrackID As Integer) As TRACK_RECORD
        Get
            Dim TKHD As tkhd_record
            If TRACKS IsNot Nothing Then
                For I As Integer = 0 To TRACKS.Length - 1
                    TKHD = CType(TRACKS(I).tkhd.DATA, tkhd_record)
                    If TKHD.track_ID = TrackID Then Return TRACKS(I)
                Next
            End If
            Return Nothing
        End Get
        Set(ByVal value As TRACK_RECORD)
            ' Only the first track whose ID matches is written. The write positions come from the
            ' Index fields of value, not from the stored track. When no track matches or the open
            ' fails, nothing changes and no error is raised.
            Dim TKHD As tkhd_record
            If TRACKS IsNot Nothing Then
                For I As Integer = 0 To TRACKS.Length - 1
                    TKHD = CType(TRACKS(I).tkhd.DATA, tkhd_record)

                    If TKHD.track_ID = TrackID Then
                        If IOS.__fileopen("") Then
                            Try
                                Me.__tkhd(value.tkhd.Index + 8) = CType(value.tkhd.DATA, tkhd_record)
                                Me.__mdhd(value.mdhd.Index + 8) = CType(value.mdhd.DATA, mdhd_record)
                                Me.__hdlr(value.hdlr.Index + 8) = CType(value.hdlr.DATA, hdlr_record)
                                Me.__stsd(value.stsd.Index + 8) = CType(value.stsd.DATA, stsd_record)
                                ' The record in memory changes only once the file holds it.
                                TRACKS(I) = value

                            Catch ex As Exception
                                Err.Raise(-101, "MP4", "Can not save file '" & IOS.__filename & "'")
                            Finally
                                IOS.__fileclose()

                            End Try
                        End If
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property


    ''' <summary>
    ''' TRACKLIST needs TRACKS to be loaded, because TRACKS.Length is read directly. Each vide track
    ''' overwrites VIDEO, so the last one wins. Each soun track adds one entry to AUDIO, and each
    ''' text or sbtl track adds one to TITLE, in track order.
    ''' </summary>
    Public Function TRACKLIST() As TRACK_LIST_RECORD

        Dim Result As TRACK_LIST_RECORD
        For I As Integer = 0 To TRACKS.Length - 1
            Dim TKHD As tkhd_record = CType(TRACKS(I).tkhd.DATA, tkhd_record)
            Dim MDHD As mdhd_record = CType(TRACKS(I).mdhd.DATA, mdhd_record)
            Dim HDLR As hdlr_record = CType(TRACKS(I).hdlr.DATA, hdlr_record)
            Dim STSD As stsd_record = CType(TRACKS(I).stsd.DATA, stsd_record)
            Dim Length As Long = 0


            ' Length is in milliseconds, computed as duration*1000\timescale. For example,
            ' duration 90000 at timescale 30000 gives 3000 ms. The 1000L keeps the product in
            ' Long, so 3,000,000*1000 cannot overflow Int32. A timescale of 0 raises
            ' DivideByZeroException.
            If MDHD.version = 0 Then
                Length = ((CInt(MDHD.duration) * 1000L) \ MDHD.timescale)
            Else
                Length = ((CLng(MDHD.duration) * 1000L) \ MDHD.timescale)
            End If

            Select Case HDLR.subtype
                Case "vide"
                    Result.VIDEO.Filename = IOS.__filename
                    Result.VIDEO.TrackID = TKHD.track_ID
                    Result.VIDEO.Flags = TKHD.flags
                    ' Integer division drops the 16-bit fraction, so 1920*65536 gives 1920.
                    Result.VIDEO.Width = TKHD.width \ 65536
                    Result.VIDEO.Height = TKHD.height \ 65536
                    ' Samples (frames) per second of media time.
                    If MDHD.duration <> 0 Then Result.VIDEO.FPS = CSng(TRACKS(I).stsz.DATA) * MDHD.timescale / MDHD.duration
                    ' For example, 300 samples at timescale 30000 over duration 300300 give about
                    ' 29.97. When no stsz was paired, CSng of Nothing gives 0, and FPS stays 0.
                    Result.VIDEO.Language = __ToLanguage(MDHD.language)
                    Result.VIDEO.Length = Length
                    ' Only the first sample description is read, so stsd must hold at least one
                    ' entry.
                    Result.VIDEO.Format = STSD.entries(0).data_format

                    Result.VIDEO.TemporaryFilename = IOS.__filename
                Case "soun"
                    If Result.AUDIO Is Nothing Then
                        ReDim Result.AUDIO(0)
                    Else
                        ReDim Preserve Result.AUDIO(Result.AUDIO.Length)
                    End If
                    Result.AUDIO(Result.AUDIO.Length - 1).Filename = IOS.__filename
                    Result.AUDIO(Result.AUDIO.Length - 1).TrackID = TKHD.track_ID
                    Result.AUDIO(Result.AUDIO.Length - 1).Flags = TKHD.flags
                    ' BitRate and Channels are always 0 here. SamplingRate is taken from the media
                    ' timescale.
                    Result.AUDIO(Result.AUDIO.Length - 1).BitRate = 0
                    Result.AUDIO(Result.AUDIO.Length - 1).Channels = 0
                    Result.AUDIO(Result.AUDIO.Length - 1).SamplingRate = MDHD.timescale
                    Result.AUDIO(Result.AUDIO.Length - 1).Length = Length
                    Result.AUDIO(Result.AUDIO.Length - 1).Format = STSD.entries(0).data_format
                    Result.AUDIO(Result.AUDIO.Length - 1).TemporaryFilename = IOS.__filename
                ' text and sbtl handlers both go into TITLE, and each gets its language decoded
                ' from mdhd.
                Case "text", "sbtl"

                    If Result.TITLE Is Nothing Then
                        ReDim Result.TITLE(0)
                    Else
                        ReDim Preserve Result.TITLE(Result.TITLE.Length)
                    End If
                    Result.TITLE(Result.TITLE.Length - 1).Filename = IOS.__filename
                    Result.TITLE(Result.TITLE.Length - 1).TrackID = TKHD.track_ID
                    Result.TITLE(Result.TITLE.Length - 1).Flags = TKHD.flags


                    Result.TITLE(Result.TITLE.Length - 1).Length = Length
                    Result.TITLE(Result.TITLE.Length - 1).Language = __ToLanguage(MDHD.language)
                    Result.TITLE(Result.TITLE.Length - 1).Format = STSD.entries(0).data_format
                    Result.TITLE(Result.TITLE.Length - 1).TemporaryFilename = IOS.__filename
            End Select
        Next
        Return Result
    End Function
#End Region
End Class
