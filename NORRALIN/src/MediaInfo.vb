' Collects the track details of a media file by calling the native MediaInfo library through
' Declare statements and parsing its text report. The constructor creates one native object that
' is reused for every later call. __OPEN attaches a file, and __INFORMATION sets an option and
' fetches the report. __RECORDS splits the full report into lines and passes them to __get_video,
' __get_audio and __get_text, which look up each field with __find. varHandle, varOpened and
' varFilename carry the state between these calls, so a file must be opened before a report about
' it can be read.
Imports System.Runtime.InteropServices

#Region "MediaInfo"
Public Class MediaInfo

#Region "Subs and functions"

    ''' <summary>
    ''' Native object returned by MediaInfo_New. IntPtr.Zero means none was created, and
    ''' __INFORMATION then returns an empty string.
    ''' </summary>
    Private varHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Holds the numeric result of MediaInfo_Open; only the value 1 counts as opened.
    ''' </summary>
    Private varOpened As Integer = 0
    Private varFilename As String = ""

    ''' <summary>
    ''' Unicode makes string parameters cross as UTF-16, and returned text pointers are read back
    ''' with Marshal.PtrToStringUni.
    ''' </summary>
    Private Declare Unicode Function MediaInfo_New Lib "tools\MediaInfo.DLL" Alias "MediaInfo_New" () As IntPtr
    Private Declare Unicode Sub MediaInfo_Delete Lib "tools\MediaInfo.DLL" Alias "MediaInfo_Delete" (ByVal Handle As IntPtr)
    Private Declare Unicode Function MediaInfo_Open Lib "tools\MediaInfo.DLL" Alias "MediaInfo_Open" (ByVal Handle As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef FileName As String) As UIntPtr
    Private Declare Unicode Sub MediaInfo_Close Lib "tools\MediaInfo.DLL" Alias "MediaInfo_Close" (ByVal Handle As IntPtr)
    Private Declare Unicode Function MediaInfo_Inform Lib "tools\MediaInfo.DLL" Alias "MediaInfo_Inform" (ByVal Handle As IntPtr, ByVal Reserved As UIntPtr) As IntPtr
    Private Declare Unicode Function MediaInfo_Option Lib "tools\MediaInfo.DLL" Alias "MediaInfo_Option" (ByVal Handle As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Option_ As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Value As String) As IntPtr

    ''' <summary>
    ''' Looks for a header line equal to group, ignoring case. With no key, it returns the group
    ''' name as a found flag, or "" when the header is absent. With a key, it scans the following
    ''' lines while they contain a colon, so the next header ends the group, and returns the value
    ''' from the first line that starts with key. If the group is missing, groupindex ends at
    ''' value.Length, the second loop never runs and "" is returned.
    ''' </summary>
    Private Function __find(ByVal value() As String, ByVal group As String, Optional ByVal key As String = "") As String
        Dim groupindex As Integer

        For groupindex = 0 To value.Length - 1
            If (value(groupindex).ToLower = group.ToLower) Then
                If key <> "" Then
                    Exit For
                Else
                    Return group
                End If
            End If
        Next

        Dim keyindex As Integer

        For keyindex = groupindex + 1 To value.Length - 1
            key = key.ToLower
            If InStr(value(keyindex), ":") < 1 Then Exit For
            ' Keys match by prefix, so some keys carry trailing spaces: "Bit rate  " with two
            ' spaces does not match a line starting "Bit rate mode".
            If (value(keyindex).ToLower.StartsWith(key)) Then
                ' Splitting at every colon keeps only the text between the first and second
                ' colons, so "Duration : 1:30" yields "1". A line with nothing after its colon
                ' yields only its key part, and that is what gets returned.
                Dim tmp() As String = value(keyindex).Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                If tmp.Length = 1 Then
                    Return tmp(0).Trim
                Else
                    Return tmp(1).Trim
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Fills a video record from the "Video" group. If the report has no such group, text fields
    ''' stay empty and numbers become 0.
    ''' </summary>
    Private Function __get_video(ByVal value() As String) As VIDEO_RECORD
        Dim result As VIDEO_RECORD
        result = New VIDEO_RECORD()
        result.Filename = varFilename
        result.Format = __find(value, "Video", "Codec ID")
        result.Profile = __find(value, "Video", "Format profile")
        ' Only the Codec ID "20" is relabelled; any other value is kept as reported.
        Select Case result.Format.ToUpper
            Case "20" : result.Format = "ASP"
        End Select
        result.TrackID = "0" & __find(value, "Video", "ID")
        ' Prefixing "0" makes an empty field read as 0. Val skips blanks and stops at the first
        ' non-numeric text, so "23.976 fps" gives 23.976 and "1 920 pixels" gives 1920.
        result.FPS = Val("0" & __find(value, "Video", "Frame rate  "))
        result.Height = Val("0" & __find(value, "Video", "Height"))
        result.Width = Val("0" & __find(value, "Video", "Width"))
        result.Length = Val("0" & __find(value, "Video", "Duration"))
        result.Bitrate = Val("0" & __find(value, "Video", "Bit rate  "))
        result.MaxBitrate = Val("0" & __find(value, "Video", "Maximum bit rate"))

        ' A missing maximum (0), or one equal to the average bit rate, is labelled CBR; anything
        ' else is labelled VBR.
        If result.MaxBitrate = 0 Or result.MaxBitrate = result.Bitrate Then
            result.BitRateMode = "CBR"
        Else
            result.BitRateMode = "VBR"
        End If

        result.Colorimetry = __find(value, "Video", "Colorimetry")
        result.BitPerColor = Val("0" & __find(value, "Video", "Resolution"))
        ' Each flag is True only when the field reads exactly "Yes".
        result.__CABAC = (__find(value, "Video", "Format settings, CABAC") = "Yes")
        result.__ReFrames = "0" & __find(value, "Video", "Format settings, RefFrames")
        result.__PacketBitStream = (__find(value, "Video", "Format settings, Packet bitstream") = "Yes")
        result.__BVOP = (__find(value, "Video", "Format settings, BVOP") = "Yes")
        result.__QPel = (__find(value, "Video", "Format settings, QPel") = "Yes")
        result.__GMC = Val("0" & __find(value, "Video", "Format settings, GMC"))
        Return result
    End Function

    ''' <summary>
    ''' Index 0 reads the unnumbered "Audio" group, and Index n reads "Audio #n".
    ''' </summary>
    Private Function __get_audio(ByVal value() As String, ByVal Index As Integer) As AUDIO_RECORD
        Dim nameofgroup As String
        Dim result As AUDIO_RECORD
        result = New AUDIO_RECORD()
        nameofgroup = "Audio"
        If Index > 0 Then nameofgroup &= " #" & Index

        result.Filename = varFilename
        result.Checked = False

        result.TrackID = "0" & __find(value, nameofgroup, "ID")
        result.Length = Val("0" & __find(value, nameofgroup, "Duration"))

        ' Codec IDs are compared exactly and with case. Unlisted IDs become "unk", and only the
        ' AAC branch keeps the format profile.
        Select Case __find(value, nameofgroup, "Codec ID")
            Case "67", "40", "FF" : _
                result.Format = "AAC" : _
                result.Profile = __find(value, nameofgroup, "Format profile")
            Case "55" : result.Format = "MP3"
            Case "A_AC3" : result.Format = "AC3"
            Case "A_DTS" : result.Format = "DTS"
            Case Else : result.Format = "unk"
        End Select

        result.Channels = "0" & __find(value, nameofgroup, "Channel(s)")
        result.BitRateMode = __find(value, nameofgroup, "Bit rate mode")
        result.BitRate = "0" & __find(value, nameofgroup, "Bit rate  ")
        result.MaxBitRate = "0" & __find(value, nameofgroup, "Maximum bit rate")
        result.SamplingRate = "0" & __find(value, nameofgroup, "Sampling rate")
        Return result
    End Function

    ''' <summary>
    ''' Reads the "Text" group, or "Text #n" for Index n, into a title record with Arial 12 as the
    ''' default font.
    ''' </summary>
    Private Function __get_text(ByVal value() As String, ByVal Index As Integer) As TITLE_RECORD
        Dim nameofgroup As String
        Dim result As TITLE_RECORD
        result = New TITLE_RECORD()

        nameofgroup = "Text"
        If Index > 0 Then nameofgroup &= " #" & Index

        result.Filename = varFilename
        result.Checked = False
        result.FontName = "Arial"
        result.FontSize = 12

        result.TrackID = "0" & __find(value, nameofgroup, "ID")
        result.Length = Val("0" & __find(value, nameofgroup, "Duration"))
        result.Format = __find(value, nameofgroup, "Codec ID")
        result.Profile = __find(value, nameofgroup, "Codec/Info")

        result.Language = __find(value, nameofgroup, "Language")
        ' A track with no language field gets "und".
        If result.Language = "" Then result.Language = "und"

        Return result
    End Function

#Region "Public API"
    Public Enum __TypeOfStream As UInteger
        General
        Visual
        Audio
        Text
        Chapters
        Image
        Menu
        Max
    End Enum

    Public Enum __TypeOfInformation As UInteger
        Name
        Text
        Measure
        Options
        NameText
        MeasureText
        Infomation
        HowTo
        Max
    End Enum

    Public Enum __OptionForInformation As UInteger
        ShowInInformation
        Reserved
        ShowInSupported
        TypeOfValue
        Max
    End Enum

    ''' <summary>
    ''' __INFORMATION sends the member names as option names through Type.ToString, so renaming a
    ''' member changes the command sent to the library. Null means no option is set.
    ''' </summary>
    Public Enum __Command As Integer
        Null
        Info_Version         'Version of this DLL
        Info_Parameter       'Displayed infos about library
        Info_Parameter_CSV   'Information about library in CSV text
        Info_Capacity        'Capacities of library
        Info_Codecs          'Known codecs by library
        Inform               'Information (text)
        Inform_Get           'Information (text)
        Complete             'Information (text)
        Complete_Get         'Information (text)
        Language
        Language_Get         'The actual language file in memory
        Language_Update      'Update (parse) the actual language file in memory
        Internet
    End Enum
#End Region
#End Region

#Region "Constructors/Destructors"
    ''' <summary>
    ''' Creates the native object, then opens Filename if one is given. A failed load or open throws
    ''' only when ErrorIfFileIsNotOpened is True; otherwise the object stays usable with no file
    ''' open.
    ''' </summary>
    Public Sub New(Optional ByVal Filename As String = "", Optional ByVal ErrorIfFileIsNotOpened As Boolean = True)
        varHandle = MediaInfo_New()

        Filename = Filename.Trim

        If varHandle = IntPtr.Zero Then
            If ErrorIfFileIsNotOpened = True Then
                Throw New Exception("Error : can not load 'MediaInfo.dll'")
            End If
        Else
            If (Filename <> "") Then
                If Not __OPEN(Filename) Then
                    If ErrorIfFileIsNotOpened = True Then
                        Throw New Exception("Error : can not open '" & Filename & "'")
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Read Only Functions"
    ''' <summary>
    ''' Closes any previous file before trying the new one, so a failed open leaves no file open. A
    ''' blank name returns False and keeps the current file.
    ''' </summary>
    Public Function __OPEN(ByVal FileName As String) As Boolean
        FileName = FileName.Trim
        If FileName <> "" Then
            __CLOSE()
            ' The ByRef argument gets a copy, so the name is kept as it was given.
            varOpened = MediaInfo_Open(varHandle, (FileName))
            If __ISOPENED() = True Then
                varFilename = FileName
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    Public Function __ISOPENED() As Boolean
        Return (varOpened = 1)
    End Function

    ''' <summary>
    ''' Resets the stored name and the opened flag even when no file was open, so it can be called
    ''' at any time.
    ''' </summary>
    Public Sub __CLOSE()
        If __ISOPENED() Then MediaInfo_Close(varHandle)
        varFilename = ""
        varOpened = 0
    End Sub

    Public Function __FILENAME() As String
        Return varFilename
    End Function

    ''' <summary>
    ''' Given a Filename, it opens that file, parses it and closes it again; because opening closes
    ''' the current file, any earlier file is closed too. Without a Filename, it parses the file
    ''' that is already open.
    ''' </summary>
    Public Function __RECORDS(Optional ByVal Filename As String = "") As TRACK_LIST_RECORD
        If Filename <> "" Then __OPEN(Filename)
        Dim result As TRACK_LIST_RECORD
        result = New TRACK_LIST_RECORD

        ' Asks for the Complete report. It turns CRLF into CR before splitting, so both line
        ' endings work, and blank lines are dropped.
        Dim filedata() As String = (__INFORMATION(__Command.Complete, "1").Trim.Replace(vbCrLf, vbCr)).Split(New String() {vbCr}, StringSplitOptions.RemoveEmptyEntries)
        If Not (filedata Is Nothing) Then
            result.VIDEO = __get_video(filedata)
            'AUDIO
            If __find(filedata, "Audio") <> "" Then
                ReDim result.AUDIO(0)
                result.AUDIO(0) = __get_audio(filedata, 0)
            Else
                ' Stops at the first missing number and grows the array by one element per track,
                ' with 10000 tracks as the upper bound.
                For counter As Integer = 0 To 9999
                    If __find(filedata, "Audio #" & (counter + 1)) = "" Then Exit For
                    If (result.AUDIO Is Nothing) Then
                        ReDim result.AUDIO(0)
                    Else
                        ReDim Preserve result.AUDIO(result.AUDIO.Length)
                    End If
                    result.AUDIO(result.AUDIO.Length - 1) = __get_audio(filedata, counter + 1)
                Next
            End If
            'TITLE
            If __find(filedata, "Text") <> "" Then
                ReDim result.TITLE(0)
                result.TITLE(0) = __get_text(filedata, 0)
            Else
                For counter As Integer = 0 To 9999
                    If __find(filedata, "Text #" & (counter + 1)) = "" Then Exit For
                    If (result.TITLE Is Nothing) Then
                        ReDim result.TITLE(0)
                    Else
                        ReDim Preserve result.TITLE(result.TITLE.Length)
                    End If
                    result.TITLE(result.TITLE.Length - 1) = __get_text(filedata, counter + 1)
                Next
            End If
        End If

        If Filename <> "" Then
            __CLOSE()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sets the option named by Type to Value, then returns the report text from the native object.
    ''' With no native object it returns an empty string.
    ''' </summary>
    Public Function __INFORMATION(Optional ByVal Type As __Command = __Command.Null, Optional ByVal Value As String = "") As String
        If Not varHandle = IntPtr.Zero Then
            If Type <> __Command.Null Then
                __OPTION(Type.ToString, Value)
            End If
            Return Marshal.PtrToStringUni(MediaInfo_Inform(varHandle, 0))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Passes an option name and value to the library and returns its reply as text. The name
    ''' "Null" is not sent and yields Nothing.
    ''' </summary>
    Public Function __OPTION(ByVal Type As String, Optional ByVal Value As String = "") As String
        If Type <> "Null" Then
            Return Marshal.PtrToStringUni(MediaInfo_Option(varHandle, Type, Value))
        End If
        Return Nothing
    End Function

#End Region

End Class
#End Region
