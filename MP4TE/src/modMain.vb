''' <summary>
''' Holds the program's advanced encoding settings in one shared Config structure. OPTION_Default
''' fills it with fixed values. OPTION_Save writes the eight fields one per line to a text file, and
''' OPTION_Load reads them back in that same order. When the file is missing, OPTION_Load falls back
''' to the defaults instead.
''' </summary>
Module modMain

#Region "Advanced Option"

    ''' <summary>
    ''' Members have no explicit values, so they count from 0 in declaration order, with _Automatic
    ''' as 0 and _720x480 as 1; OPTION_Load turns stored numbers back into members, so reordering or
    ''' inserting members changes what a saved file means.
    ''' </summary>
    Public Enum VideoScreenSize
        _Automatic
        _720x480
        _640x480
        _480x320
        _320x240
        _720x405
        _702x396
        _640x360
    End Enum

    ''' <summary>
    ''' The default _750kpbs is value 3 by position.
    ''' </summary>
    Public Enum VideoBitRate
        _Automatic
        _1500kbps
        _1000kbps
        _750kpbs
        _600kbps
        _500kbps
        _350kbps
        _250kbps
    End Enum

    Public Enum AudioBitRate
        _Automatic
        _160kbps
        _128kpbs
        _96kpbs
        _64kpbs
    End Enum

    Public Enum VideoTransCodeMethod
        _H264_FAST 'FASTER AT SPEED BUT BIG AT SIZE.
        _H264 'FASTER AT ENCODE AND SMALL IN SIZE.
        _XVID 'CAN BE QUICKER BUT POOR ON QUALITY.
    End Enum

    ''' <summary>
    ''' Being a Structure, assigning Config to another variable copies every field instead of
    ''' sharing them.
    ''' </summary>
    Public Structure Advanced_option
        Dim ForceToTransCoding As Boolean
        Dim ForceToUseOriginalIfCompatible As Boolean
        Dim MultiThreadsForH264 As Boolean
        Dim VideoTransCodeMethod As VideoTransCodeMethod
        Dim VideoScreenSize As VideoScreenSize
        Dim VideoBitRate As VideoBitRate
        Dim AudioBitRate As AudioBitRate
        Dim AudioNormalization As Boolean
    End Structure

    ''' <summary>
    ''' Until OPTION_Default or OPTION_Load runs, every flag is False and every enum holds its
    ''' value-0 member, so VideoBitRate starts as _Automatic, not _750kpbs.
    ''' </summary>
    Public Config As Advanced_option

    Public Sub OPTION_Default()
        Config.ForceToTransCoding = False
        Config.ForceToUseOriginalIfCompatible = True
        Config.MultiThreadsForH264 = True
        Config.VideoTransCodeMethod = VideoTransCodeMethod._H264_FAST
        Config.VideoScreenSize = VideoScreenSize._Automatic
        Config.VideoBitRate = VideoBitRate._750kpbs
        Config.AudioBitRate = AudioBitRate._Automatic
        Config.AudioNormalization = False
    End Sub

    ''' <summary>
    ''' If the file ends early or holds bad text, the exception escapes after the file is closed,
    ''' leaving fields already read updated and the rest unchanged.
    ''' </summary>
    Public Sub OPTION_Load(Filename As String)
        If System.IO.File.Exists(Filename) Then
            ' FreeFile returns a file number not already in use, avoiding clashes with other open
            ' numbered files.
            Dim a As Integer = FreeFile()
            FileOpen(a, Filename, OpenMode.Input)
            Try
                Input(a, Config.ForceToTransCoding)
                Input(a, Config.ForceToUseOriginalIfCompatible)
                Input(a, Config.MultiThreadsForH264)
                ' CType does not check range, so an unknown number loads as an unnamed enum value;
                ' CInt throws on non-numeric text, and the file is closed all the same.
                Config.VideoTransCodeMethod = CType(CInt(LineInput(a).Trim), VideoTransCodeMethod)
                Config.VideoScreenSize = CType(CInt(LineInput(a).Trim), VideoScreenSize)
                Config.VideoBitRate = CType(CInt(LineInput(a).Trim), VideoBitRate)
                Config.AudioBitRate = CType(CInt(LineInput(a).Trim), AudioBitRate)
                Input(a, Config.AudioNormalization)
            Finally
                FileClose(a)
            End Try
        Else
            OPTION_Default()
        End If
    End Sub

    Public Sub OPTION_Save(Filename As String)
        Dim a As Integer = FreeFile()
        ' Output mode replaces any existing file; the PrintLine order below must match the read
        ' order in OPTION_Load.
        FileOpen(a, Filename, OpenMode.Output)
        PrintLine(a, Config.ForceToTransCoding)
        PrintLine(a, Config.ForceToUseOriginalIfCompatible)
        PrintLine(a, Config.MultiThreadsForH264)
        PrintLine(a, Config.VideoTransCodeMethod)
        PrintLine(a, Config.VideoScreenSize)
        PrintLine(a, Config.VideoBitRate)
        PrintLine(a, Config.AudioBitRate)
        PrintLine(a, Config.AudioNormalization)
        FileClose(a)
    End Sub

#End Region

End Module
