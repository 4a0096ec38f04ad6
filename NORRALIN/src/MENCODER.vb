' Runs an external command-line encoder on a background thread and builds its argument line from
' typed option properties. Each video or audio option setter rebuilds cached option strings
' through __opt_video or __opt_audio, and the container setter rebuilds both. A __transcoding call
' copies the source size from a TRACK_LIST_RECORD, rebuilds the options and joins input, output,
' video, audio and container options into the argument line. It then starts Server on a new
' thread, which forwards each standard output line to an optional callback. Callers learn of
' completion by polling __done or by calling __wait, which pumps the optional event callback while
' it waits.
Imports System.IO
Imports System.Threading

Public Class MENCODER
    Public Enum VIDEO_CODEC
        X264
        XVID
    End Enum
    Public Enum AUDIO_CODEC
        MP3
        AAC
        AC3
        FLAC
        MP2
        SONIC
        SONICLS
        VORBIS
        WMAV1
        WMAV2
    End Enum
    Public Enum MEDIA_CONTAINER
        mpg
        asf
        avi
        wav
        swf
        flv
        rm
        au
        nut
        mov
        mp4
        ipod
        dv
        matroska
    End Enum
    Public Enum AUDIO_ENCODE
        CBR
        ABR
    End Enum
    Public Enum AUDIO_MODE
        AUTO
        STEREO
        JOINT_STEREO
        DUAL_CHANNEL
        MONO
    End Enum
    ''' <summary>
    ''' Receives each output line of the encoder together with a source ID, which ServerMessage sets
    ''' to "mencoder" unless told otherwise.
    ''' </summary>
    Public Delegate Sub __STDOUT(ByVal Text As String, ByVal ID As String)
    ''' <summary>
    ''' Called once after each forwarded output line on the worker thread, and on each poll of
    ''' __wait on the caller's thread.
    ''' </summary>
    Public Delegate Sub __DOEVENTS()
    ''' <summary>
    ''' Width and Height describe the source frame, and NewWidth and NewHeight the wanted output
    ''' frame; a zero target is filled from the source by __opt_video.
    ''' </summary>
    Public Structure VIDEO_SIZE
        Public Width As Integer
        Public Height As Integer
        Public NewWidth As Integer
        Public NewHeight As Integer
    End Structure
    ''' <summary>
    ''' Either callback may stay Nothing, and each call site checks for that before invoking it.
    ''' </summary>
    Dim STDOUT As __STDOUT = Nothing
    Dim DOEVENTS As __DOEVENTS = Nothing
    ''' <summary>
    ''' varStop is set by the caller through the __done setter and read by the worker loop; varDone
    ''' is set by the worker and read by __wait and the __done getter.
    ''' </summary>
    Dim varStop As Boolean = False
    Dim varDone As Boolean = False
    Private varExecutable As String = "mencoder.exe"
    Private varArguments As String = ""
    Private MENCODER_THREAD As Thread

    Private Sub ServerMessage(ByVal Message As String, Optional ByVal ID As String = "mencoder")
        If STDOUT IsNot Nothing Then _
            STDOUT(Message, ID)
    End Sub
    Private Sub Server()
        ' Checks the trimmed path because the constructor stores Path without trimming it. On this
        ' early return varDone keeps the False that Server_Start gave it.
        If __executable.Trim = String.Empty Then Exit Sub
        ServerMessage("PROCESS START : " & Now.ToLongTimeString)
        ServerMessage("Executable : " & __executable)
        ServerMessage("Arguments  : " & varArguments)

        ' Only standard output is redirected. Standard error is not captured, so its text never
        ' reaches the STDOUT callback. UseShellExecute must be False for the redirection to work.
        Dim varStartInfo As New ProcessStartInfo(__executable, varArguments)
        With varStartInfo
            .CreateNoWindow = True
            .UseShellExecute = False
            .RedirectStandardInput = False
            .RedirectStandardOutput = True
            .RedirectStandardError = False
        End With
        Dim varProcess As New Process
        varProcess.StartInfo = varStartInfo
        Try
            varProcess.Start()
        Catch ex As Exception
            ' An encoder that can not be started ends the run at once.
            ServerMessage("ERROR : " & ex.Message)
            varDone = True
            Exit Sub
        End Try

        ' The stop flag is only checked between lines. ReadLine blocks, so a stop request takes
        ' effect after the encoder's next output line. Every line is read until the output ends.
        While ((varProcess.StandardOutput.EndOfStream = False) And (varStop = False))
            ' ReadLine returns the line without its terminator, so each callback call gets exactly
            ' one line.
            ServerMessage(varProcess.StandardOutput.ReadLine)
            If DOEVENTS IsNot Nothing Then DOEVENTS()
        End While
        ' A stop request ends the encoder too.
        If varStop AndAlso Not varProcess.HasExited Then varProcess.Kill()
        ' Close frees the Process object's resources. After it, varDone is set, and that is the
        ' signal __wait and __done report.
        varProcess.Close()
        ServerMessage("PROCESS DONE : " & Now.ToLongTimeString)
        varDone = True
    End Sub
    ''' <summary>
    ''' Both flags are reset before the thread starts, so a __wait that follows does not see the
    ''' done flag of an earlier run. Each call creates a new thread and replaces the stored
    ''' reference.
    ''' </summary>
    Private Sub Server_Start()
        varDone = False
        varStop = False
        MENCODER_THREAD = New Thread(AddressOf Server)
        MENCODER_THREAD.Start()
    End Sub


    Public Property __executable() As String
        Get
            Return varExecutable
        End Get
        Set(ByVal value As String)
            ' Trims the path before storing it, unlike the constructor, which stores Path as
            ' given.
            varExecutable = value.Trim
        End Set
    End Property
    Public Property __arguments() As String
        Get
            Return varArguments
        End Get
        Set(ByVal value As String)
            ' Replaces the whole argument line; the __transcoding functions use it to reset the
            ' line before appending options.
            varArguments = value.Trim
        End Set
    End Property
    Public WriteOnly Property __arguments_add() As String
        Set(ByVal value As String)
            value = value.Trim
            ' Concatenating with "" turns a Nothing value into an empty string before Trim. A
            ' space is inserted only when text is already there, so "a" followed by adding " b "
            ' gives "a b".
            If ("" & varArguments).Trim <> String.Empty Then varArguments &= " "
            varArguments &= value
        End Set
    End Property

    Public Property __done() As Boolean
        Get
            Return varDone
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment, True or False, only requests a stop; it never changes what the
            ' getter returns.
            varStop = True
        End Set
    End Property
    ''' <summary>
    ''' DateAndTime.Timer counts seconds since midnight, so MaximumWaitTime is in seconds. The loop
    ''' polls without sleeping. It returns True if the run finished within the limit, and False if
    ''' the limit ran out first.
    ''' </summary>
    Public Function __wait(Optional ByVal MaximumWaitTime As Double = Double.MaxValue) As Boolean
        Dim varTimerIn As Double
        varTimerIn = DateAndTime.Timer
        Do While ((DateAndTime.Timer - varTimerIn) < MaximumWaitTime)
            If DOEVENTS IsNot Nothing Then DOEVENTS()
            If __done Then Exit Do
        Loop
        Return __done
    End Function
    ''' <summary>
    ''' Each single-delegate overload replaces only its own callback and leaves the other as it was.
    ''' </summary>
    Public Sub __callback(ByVal Message As __STDOUT)
        STDOUT = Message
    End Sub
    Public Sub __callback(ByVal FormEventProcess As __DOEVENTS)
        DOEVENTS = FormEventProcess
    End Sub
    Public Sub __callback(ByVal Message As __STDOUT, ByVal FormEventProcess As __DOEVENTS)
        STDOUT = Message
        DOEVENTS = FormEventProcess
    End Sub


    ''' <summary>
    ''' Defaults for the video options. __opt_video reads them and writes the three cached strings
    ''' below.
    ''' </summary>
    Dim varVideoCodec As VIDEO_CODEC = VIDEO_CODEC.X264
    Private varVideoBitRate As Integer = 700
    Private varVideoFPS As Double = 24.975
    Private varVideoSize As VIDEO_SIZE
    Private varVideoThread As Integer = 1
#Region "x264"
    Private varVideoLevel As Double = 3
    Private varVideoBVOP As Boolean = False
    Private varVideoCABAC As Boolean = False
    Private varVideoTRELLIS As Boolean = False
    Private varVideoSPEEDY As Boolean = False
    Private varVideoGlobalHeader As Boolean = True
    Private varVideoTwoPass As Boolean = False
    Private varVideoLog As String = "$$TEMP$$.log"
    ''' <summary>
    ''' Cached video option strings for a single pass, the first of two passes and the second of two
    ''' passes. Only the two-pass strings carry -passlogfile.
    ''' </summary>
    Private varVideoOption_1_of_1 As String = ""
    Private varVideoOption_1_of_2 As String = ""
    Private varVideoOption_2_of_2 As String = ""
#End Region
    ''' <summary>
    ''' Builds all three video option strings from the current settings. Codec options come first,
    ''' then the frame-rate and pass-log options, then optional crop and scale filters. The XVID
    ''' branch also depends on the container, which is why the container setter calls this method
    ''' too.
    ''' </summary>
    Private Sub __opt_video()
        Dim varNewVal As String = ""
        Dim SrcR As Double
        Dim DSTR As Double
        Select Case varVideoCodec
            Case VIDEO_CODEC.X264
                varNewVal = "-ovc x264 -x264encopts "
                varNewVal &= "bitrate=" & varVideoBitRate.ToString
                ' The level is given in tenths: a level of 3 becomes level_idc=30, and 3.1 becomes
                ' 31.
                varNewVal &= ":level_idc=" & CInt(varVideoLevel * 10).ToString
                varNewVal &= ":threads=" & varVideoThread.ToString
                varNewVal &= IIf(varVideoGlobalHeader = True, ":global_header", "")
                varNewVal &= IIf(varVideoCABAC = True, ":cabac", ":nocabac")
                varNewVal &= IIf(varVideoTRELLIS = True, ":trellis=1", ":trellis=0")
                varNewVal &= IIf(varVideoSPEEDY = True, ":me=dia:subq=1", "")
                varVideoOption_1_of_1 = varNewVal
                ' Only the first x264 pass adds turbo=1. Pass 2 and the single pass use the plain
                ' string.
                varVideoOption_1_of_2 = varNewVal & ":pass=1:turbo=1"
                varVideoOption_2_of_2 = varNewVal & ":pass=2"
            Case VIDEO_CODEC.XVID
                ' With an mp4 container, XVID is encoded through lavc as mpeg4. That branch always
                ' writes threads=1, ignores varVideoThread and BVOP, and uses vglobal=1 for the
                ' header flag.
                If varMediaContainer <> MEDIA_CONTAINER.mp4 Then
                    varNewVal = "-ovc xvidenc -xvidencopts "
                    varNewVal &= "bitrate=" & varVideoBitRate.ToString
                    varNewVal &= ":threads=" & varVideoThread.ToString
                    varNewVal &= IIf(varVideoBVOP = True, "", ":max_bframes=0")
                    varVideoOption_1_of_1 = varNewVal
                    varVideoOption_1_of_2 = varNewVal & ":pass=1"
                    varVideoOption_2_of_2 = varNewVal & ":pass=2"
                Else
                    varNewVal = "-ovc lavc -lavcopts vcodec=mpeg4"
                    varNewVal &= ":vbitrate=" & varVideoBitRate.ToString
                    varNewVal &= ":threads=1"
                    varNewVal &= IIf(varVideoGlobalHeader = True, ":vglobal=1", "")
                    varNewVal &= IIf(varVideoCABAC = True, ":vglobal=1", "")
                    varVideoOption_1_of_1 = varNewVal
                    varVideoOption_1_of_2 = varNewVal & ":vpass=1:turbo"
                    varVideoOption_2_of_2 = varNewVal & ":vpass=2"
                End If
        End Select
        varNewVal = ""
        ' A frame rate of zero or less leaves out -ofps, so the encoder's own rate is kept.
        If varVideoFPS > 0 Then varNewVal = " -ofps " & varVideoFPS.ToString
        varVideoOption_1_of_1 &= varNewVal
        varVideoOption_1_of_2 &= varNewVal & " -passlogfile """ & varVideoLog & """"
        varVideoOption_2_of_2 &= varNewVal & " -passlogfile """ & varVideoLog & """"
        ' Zero targets are filled from the source size and written back into varVideoSize, so the
        ' width and height getters then return the source size.
        If varVideoSize.NewWidth = 0 Then varVideoSize.NewWidth = varVideoSize.Width
        If varVideoSize.NewHeight = 0 Then varVideoSize.NewHeight = varVideoSize.Height
        ' If any dimension is still zero, no crop or scale filter is added. This happens, for
        ' example, when the source size is unknown.
        If ((varVideoSize.NewHeight = 0) Or (varVideoSize.NewWidth = 0) Or _
            (varVideoSize.Height = 0) Or (varVideoSize.Width = 0)) Then Exit Sub

        ' No filters are added when the target size equals the source size.
        If ((varVideoSize.Width = varVideoSize.NewWidth) And _
            (varVideoSize.Height = varVideoSize.NewHeight)) Then Exit Sub

        ' Crops the source to the target aspect ratio before scaling. For example, 1920x1080 to
        ' 640x480 gives SrcR 1.78 > DSTR 1.33, so the width becomes 1.33*1080 = 1440 and the
        ' filters are crop=1440:1080:-1:-1 and scale=640:480.
        SrcR = varVideoSize.Width / varVideoSize.Height
        DSTR = varVideoSize.NewWidth / varVideoSize.NewHeight
        varNewVal = ""
        Dim NewSrcW As Double = varVideoSize.Width
        Dim NewSrcH As Double = varVideoSize.Height
        If SrcR > DSTR Then
            NewSrcW = DSTR * varVideoSize.Height
            varNewVal = " -vf-add crop=" & Int(NewSrcW).ToString & ":" & Int(NewSrcH).ToString & ":-1:-1"
        Else
            ' For a source narrower than the target ratio, the height is cut instead. For
            ' 1440x1080 to 1280x720, DSTR is 1.78 and the height becomes 1440/1.78 = 810, which
            ' gives crop=1440:810.
            NewSrcH = varVideoSize.Width / DSTR
            varNewVal = " -vf-add crop=" & Int(NewSrcW).ToString & ":" & Int(NewSrcH).ToString & ":-1:-1"
        End If
        ' The scale filter comes after the crop filter, so it works on the cropped frame. The same
        ' filter text goes into all three strings.
        varNewVal &= " -vf-add scale=" & varVideoSize.NewWidth & ":" & varVideoSize.NewHeight
        varVideoOption_1_of_1 &= varNewVal
        varVideoOption_1_of_2 &= varNewVal
        varVideoOption_2_of_2 &= varNewVal
    End Sub

    ''' <summary>
    ''' Every video setter below stores its value and rebuilds the option strings at once. The
    ''' __transcoding functions rebuild them again before each run.
    ''' </summary>
    Public Property __opt_video_codec() As VIDEO_CODEC
        Get
            Return varVideoCodec
        End Get
        Set(ByVal value As VIDEO_CODEC)
            varVideoCodec = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_bitrate() As Integer
        Get
            Return varVideoBitRate
        End Get
        Set(ByVal value As Integer)
            varVideoBitRate = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_fps() As Double
        Get
            Return varVideoFPS
        End Get
        Set(ByVal value As Double)
            varVideoFPS = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_size() As VIDEO_SIZE
        Get
            Return varVideoSize
        End Get
        Set(ByVal value As VIDEO_SIZE)
            ' Replaces the source and target sizes together. A later __transcoding call still
            ' overwrites Width and Height from its record.
            varVideoSize = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_width() As Integer
        Get
            Return varVideoSize.NewWidth
        End Get
        Set(ByVal value As Integer)
            varVideoSize.NewWidth = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_height() As Integer
        Get
            Return varVideoSize.NewHeight
        End Get
        Set(ByVal value As Integer)
            varVideoSize.NewHeight = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_thread() As Integer
        Get
            Return varVideoThread
        End Get
        Set(ByVal value As Integer)
            varVideoThread = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_level() As Double
        Get
            Return varVideoLevel
        End Get
        Set(ByVal value As Double)
            varVideoLevel = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_BVOP() As Boolean
        Get
            Return varVideoBVOP
        End Get
        Set(ByVal value As Boolean)
            varVideoBVOP = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_CABAC() As Boolean
        Get
            Return varVideoCABAC
        End Get
        Set(ByVal value As Boolean)
            varVideoCABAC = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_TRELLIS() As Boolean
        Get
            Return varVideoTRELLIS
        End Get
        Set(ByVal value As Boolean)
            varVideoTRELLIS = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_SPEEDY() As Boolean
        Get
            Return varVideoSPEEDY
        End Get
        Set(ByVal value As Boolean)
            varVideoSPEEDY = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_globalheader() As Boolean
        Get
            Return varVideoGlobalHeader
        End Get
        Set(ByVal value As Boolean)
            varVideoGlobalHeader = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_logfile() As String
        Get
            Return varVideoLog
        End Get
        Set(ByVal value As String)
            varVideoLog = value
            __opt_video()
        End Set
    End Property
    Public Property __opt_video_twopass() As Boolean
        Get
            Return varVideoTwoPass
        End Get
        Set(ByVal value As Boolean)
            ' Does not rebuild the options, because only __transcoding reads this flag, to choose
            ' between one pass and two.
            varVideoTwoPass = value
        End Set
    End Property


#Region "Audio Code Specific"
    ''' <summary>
    ''' Defaults for the audio options. __opt_audio turns them into varAudioOption.
    ''' </summary>
    Dim varAudioCodec As AUDIO_CODEC = AUDIO_CODEC.AAC
    Dim varAudioBitRate As Integer = 96
    Dim varAudioEncode As AUDIO_ENCODE = AUDIO_ENCODE.ABR
    Dim varAudioMode As AUDIO_MODE = AUDIO_MODE.AUTO
    Dim varAudioQuality As Integer = 5
    Dim varAudioSampleRate As Integer = 48000
    Dim varAudioNormalize As Boolean = True
    Dim varAudioOption As String = ""
#End Region
    ''' <summary>
    ''' Builds one audio option string. AAC and the lavc codecs force two channels, and MP3 instead
    ''' gets a mode from varAudioMode. Normalization and the sample rate are appended for every
    ''' codec. The leading space is harmless because __arguments_add trims the value it is given.
    ''' </summary>
    Private Sub __opt_audio()
        Dim varNewVal As String = ""
        Select Case varAudioCodec
            Case AUDIO_CODEC.AAC
                'mencoder foo.avi -o bar.avi -oac faac -faacopts br=80:object=2:mpeg=4:raw -ovc copy
                varNewVal = " -oac faac -faacopts "
                varNewVal &= "br=" & varAudioBitRate.ToString
                varAudioOption = varNewVal & ":object=2:mpeg=4:raw -channels 2"
            Case AUDIO_CODEC.MP3
                'mencoder foo.avi -o bar.avi -oac mp3lame -lameopts cbr:br=80:vol=3:mode=0
                varNewVal = " -oac mp3lame -lameopts "
                ' The encode mode name is lowercased, so CBR becomes "cbr" and ABR becomes "abr".
                varNewVal &= varAudioEncode.ToString.ToLower
                varNewVal &= ":br=" & varAudioBitRate.ToString
                ' AUTO matches no case, so no mode option is written and the encoder picks the
                ' mode.
                Select Case varAudioMode
                    Case AUDIO_MODE.STEREO
                        varNewVal &= ":mode=0"
                    Case AUDIO_MODE.JOINT_STEREO
                        varNewVal &= ":mode=1"
                    Case AUDIO_MODE.DUAL_CHANNEL
                        varNewVal &= ":mode=2"
                    Case AUDIO_MODE.MONO
                        varNewVal &= ":mode=3"
                End Select
                varNewVal &= ":aq=" & varAudioQuality.ToString
                varNewVal &= ":padding=3"
                varAudioOption = varNewVal
            Case Else
                ' Any other codec passes its enum name lowercased, so AC3 gives acodec=ac3 and
                ' WMAV2 gives acodec=wmav2.
                varNewVal = " -oac lavc -lavcopts acodec=" & varAudioCodec.ToString.ToLower
                varNewVal &= ":abitrate=" & varAudioBitRate.ToString
                varAudioOption = varNewVal & " -channels 2"
        End Select
        If varAudioNormalize Then varAudioOption &= " -af volnorm"
        varAudioOption &= " -srate " & varAudioSampleRate.ToString

    End Sub
    Public Property __opt_audio_codec() As AUDIO_CODEC
        Get
            Return varAudioCodec
        End Get
        Set(ByVal value As AUDIO_CODEC)
            varAudioCodec = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_bitrate() As Integer
        Get
            Return varAudioBitRate
        End Get
        Set(ByVal value As Integer)
            varAudioBitRate = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_encode() As AUDIO_ENCODE
        Get
            Return varAudioEncode
        End Get
        Set(ByVal value As AUDIO_ENCODE)
            varAudioEncode = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_mode() As AUDIO_MODE
        Get
            Return varAudioMode
        End Get
        Set(ByVal value As AUDIO_MODE)
            varAudioMode = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_quality() As Integer
        Get
            Return varAudioQuality
        End Get
        Set(ByVal value As Integer)
            varAudioQuality = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_samplerate() As Integer
        Get
            Return varAudioSampleRate
        End Get
        Set(ByVal value As Integer)
            varAudioSampleRate = value
            __opt_audio()
        End Set
    End Property
    Public Property __opt_audio_normalize() As Boolean
        Get
            Return varAudioNormalize
        End Get
        Set(ByVal value As Boolean)
            varAudioNormalize = value
            __opt_audio()
        End Set
    End Property


    ''' <summary>
    ''' The default option string matches the default mp4 container. The setter keeps the two in
    ''' step from then on.
    ''' </summary>
    Private varMediaOption As String = "-of lavf -lavfopts format=mp4"
    Private varMediaContainer As MEDIA_CONTAINER = MEDIA_CONTAINER.mp4
    Public Property __opt_container() As MEDIA_CONTAINER
        Get
            Return varMediaContainer
        End Get
        Set(ByVal value As MEDIA_CONTAINER)
            ' AVI writes only -noodml and no -of option. Every other container passes its
            ' lowercased enum name to lavf, so matroska gives format=matroska.
            If value = MEDIA_CONTAINER.avi Then
                varMediaOption = "-noodml"
            Else
                varMediaOption = "-of lavf -lavfopts format=" & value.ToString.ToLower
            End If
            varMediaContainer = value
            ' The video options are rebuilt because the XVID branch of __opt_video depends on the
            ' container.
            __opt_video()
            __opt_audio()
        End Set
    End Property
    Private varInputFilename As String = ""
    Private varOutputFilename As String = ""
    ''' <summary>
    ''' The file names are stored as given and wrapped in double quotes when the argument line is
    ''' built.
    ''' </summary>
    Public Property __opt_output_filename() As String
        Get
            Return varOutputFilename
        End Get
        Set(ByVal value As String)
            varOutputFilename = value
        End Set
    End Property
    Public Property __opt_input_filename() As String
        Get
            Return varInputFilename
        End Get
        Set(ByVal value As String)
            varInputFilename = value
        End Set
    End Property
    ''' <summary>
    ''' Runs the first of two passes. The argument order is input, -o output, video options, audio
    ''' options and then container options. With Wait False it returns True as soon as the thread
    ''' starts, not when the encoder ends.
    ''' </summary>
    Public Function __transcoding_1_of_2(ByVal RECORD As TRACK_LIST_RECORD, Optional ByVal Wait As Boolean = False) As Boolean
        varVideoSize.Width = RECORD.VIDEO.Width
        varVideoSize.Height = RECORD.VIDEO.Height
        __opt_video()
        __opt_audio()
        __arguments = """" & varInputFilename & """ -o """ & varOutputFilename & """"
        __arguments_add = varVideoOption_1_of_2
        __arguments_add = varAudioOption
        __arguments_add = varMediaOption
        Server_Start()
        If Wait = False Then Return True
        Return __wait()
    End Function
    ''' <summary>
    ''' Same as pass 1 but uses the pass-2 video string, which reads the pass log written by pass 1.
    ''' </summary>
    Public Function __transcoding_2_of_2(ByVal RECORD As TRACK_LIST_RECORD, Optional ByVal Wait As Boolean = False) As Boolean
        varVideoSize.Width = RECORD.VIDEO.Width
        varVideoSize.Height = RECORD.VIDEO.Height
        __opt_video()
        __opt_audio()
        __arguments = """" & varInputFilename & """ -o """ & varOutputFilename & """"
        __arguments_add = varVideoOption_2_of_2
        __arguments_add = varAudioOption
        __arguments_add = varMediaOption
        Server_Start()
        If Wait = False Then Return True
        Return __wait()
    End Function
    ''' <summary>
    ''' Runs a single pass. Delay is the wait limit in seconds, so with Wait True the result is
    ''' False if the encoder has not finished within Delay.
    ''' </summary>
    Function __transcoding_1_of_1(ByVal RECORD As TRACK_LIST_RECORD, Optional ByVal Wait As Boolean = False, Optional ByVal Delay As Double = Double.MaxValue) As Boolean
        varVideoSize.Width = RECORD.VIDEO.Width
        varVideoSize.Height = RECORD.VIDEO.Height
        __opt_video()
        __opt_audio()

        __arguments = """" & varInputFilename & """ -o """ & varOutputFilename & """"
        __arguments_add = varVideoOption_1_of_1
        __arguments_add = varAudioOption
        __arguments_add = varMediaOption
        Server_Start()
        If Wait = False Then Return True
        Return __wait(Delay)
    End Function
    ''' <summary>
    ''' Pass 2 starts only after pass 1 has reported done, so pass 1 is always waited for; Wait
    ''' applies to pass 2. If pass 1 returns False, the result stays at the default False.
    ''' </summary>
    Public Function __transcoding(ByVal RECORD As TRACK_LIST_RECORD, Optional ByVal Wait As Boolean = False) As Boolean
        ' In two-pass mode, pass 1 is waited for without a time limit before pass 2 starts. Both
        ' passes use the same input and output names.
        If varVideoTwoPass Then
            If __transcoding_1_of_2(RECORD, True) Then
                __transcoding = __transcoding_2_of_2(RECORD, Wait)
            End If
        Else
            __transcoding = __transcoding_1_of_1(RECORD, Wait)
        End If
    End Function

    ''' <summary>
    ''' Stores Path untrimmed, bypassing the trimming in the __executable setter.
    ''' </summary>
    Public Sub New(Optional ByVal Path As String = "mencoder.exe")
        varExecutable = Path
    End Sub
End Class
