''' <summary>
''' Runs an external ffmpeg process on a background thread and passes each line it writes to
''' standard error to an optional callback. A command method builds the argument string,
''' Server_Start resets varDone and varStop and starts the thread, and Server owns the process from
''' start to close. The caller polls __Done or calls __Wait, and setting __Done asks the worker to
''' stop. varStop and varDone are shared between the caller's thread and the worker; callbacks
''' should be registered with __CallBack before a command starts.
''' </summary>
Public Class FFMPEG
    ''' <summary>
    ''' Invoked on the worker thread, so a UI handler must marshal itself.
    ''' </summary>
    Public Delegate Sub __STDOUT(ByVal Text As String, ByVal ID As String)
    ''' <summary>
    ''' Stays Nothing until __CallBack sets it; ServerMessage then drops every message.
    ''' </summary>
    Dim STDOUT As __STDOUT = Nothing
    Public Delegate Sub __DOEVENTS()
    ''' <summary>
    ''' Called after each stderr line on the worker thread and on every pass of __Wait on the
    ''' caller's thread.
    ''' </summary>
    Dim DOEVENTS As __DOEVENTS = Nothing

    ''' <summary>
    ''' Written by the __Done setter, read by the worker loop and cleared by Server_Start.
    ''' </summary>
    Private varStop As Boolean = False
    ''' <summary>
    ''' Set only by the worker, after a failed start or once the process is closed.
    ''' </summary>
    Private varDone As Boolean = False
    Private varExecutable As String = "ffmpeg.exe"
    Private varArguments As String = ""
    Private FFMPEG_THREAD As Threading.Thread

    ''' <summary>
    ''' Unlike the __Executable setter, the path is stored without trimming.
    ''' </summary>
    Public Sub New(Optional ByVal Path As String = "ffmpeg.exe")
        varExecutable = Path
    End Sub

    Private Sub ServerMessage(ByVal Message As String, Optional ByVal ID As String = "ffmpeg")
        If STDOUT IsNot Nothing Then STDOUT.Invoke(Message, ID)
    End Sub

    ''' <summary>
    ''' Strips double quotes so a path cannot end its quoted argument early: ab"c.avi becomes
    ''' abc.avi; Nothing is passed through.
    ''' </summary>
    Private Function SafePath(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("""", "")
    End Function

    ''' <summary>
    ''' Arguments are the ones given when this run was started, so a later call can not change them.
    ''' </summary>
    Private Sub Server(ByVal Arguments As Object)
        ' A blank executable ends the run before anything is reported, and varDone keeps the False
        ' set by Server_Start.
        If __Executable.Trim = String.Empty Then Exit Sub
        ServerMessage("PROCESS START : " & Now.ToLongTimeString)
        ServerMessage("Executable : " & __Executable)
        ServerMessage("Arguments  : " & Arguments)
        Dim varStartInfo As New ProcessStartInfo(__Executable, Arguments)
        varStartInfo.CreateNoWindow = True
        ' UseShellExecute must be False for stream redirection to work.
        varStartInfo.UseShellExecute = False
        varStartInfo.RedirectStandardInput = False
        varStartInfo.RedirectStandardOutput = False
        ' Only stderr is captured, where ffmpeg writes its log and progress.
        varStartInfo.RedirectStandardError = True
        Dim varProcess As Process = New Process()
        varProcess.StartInfo = varStartInfo
        Try
            varProcess.Start()
        Catch ex As Exception
            ' A tool that can not be started ends the run at once.
            ServerMessage("ERROR : " & ex.Message)
            varDone = True
            Exit Sub
        End Try

        Dim varReader As IO.StreamReader = varProcess.StandardError

        ' ReadLine blocks until a line arrives, so a stop request takes effect only after the next
        ' line; it then ends the process. Every line is read until stderr ends.
        Do Until varReader.EndOfStream Or varStop = True
            ServerMessage(varReader.ReadLine)
            If DOEVENTS IsNot Nothing Then DOEVENTS.Invoke()
        Loop
        ' Kill runs only on a stop request while ffmpeg is still running; a natural end of stderr
        ' needs no kill.
        If varStop AndAlso Not varProcess.HasExited Then varProcess.Kill()
        varProcess.Close()
        ServerMessage("PROCESS DONE : " & Now.ToLongTimeString)
        ' Set last, so a waiting caller sees it only after the final message.
        varDone = True
    End Sub

    Private Sub Server_Start()
        varDone = False
        varStop = False
        ' A new thread is created for every run, and the field keeps only the latest one.
        FFMPEG_THREAD = New Threading.Thread(AddressOf Server)
        FFMPEG_THREAD.Start(varArguments)
    End Sub

    Public Property __Executable() As String
        Get
            Return varExecutable
        End Get
        Set(ByVal value As String)
            varExecutable = value.Trim
        End Set
    End Property

    Public Property __Arguments() As String
        Get
            Return varArguments
        End Get
        Set(ByVal value As String)
            varArguments = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' The getter reports whether the run finished; the setter ignores its value and requests a
    ''' stop, so even __Done = False stops the process.
    ''' </summary>
    Public Property __Done() As Boolean
        Get
            Return varDone
        End Get
        Set(ByVal value As Boolean)
            varStop = True
        End Set
    End Property

    ''' <summary>
    ''' Busy-waits on Timer, the seconds since midnight, and returns False if MaximumWaitTime passes
    ''' first, as __Wait(5) does on a run still going after five seconds; the default waits without
    ''' limit.
    ''' </summary>
    Public Function __Wait(Optional ByVal MaximumWaitTime As Double = Double.MaxValue) As Boolean
        Dim varStartTime As Double = Timer
        Do While Timer - varStartTime < MaximumWaitTime
            If DOEVENTS IsNot Nothing Then DOEVENTS.Invoke()
            If __Done = True Then Exit Do
        Loop
        Return __Done
    End Function

    ''' <summary>
    ''' Each __CallBack overload replaces only the callbacks it takes and leaves the other
    ''' unchanged.
    ''' </summary>
    Public Sub __CallBack(ByVal Message As __STDOUT)
        STDOUT = Message
    End Sub

    Public Sub __CallBack(ByVal FormEventProcess As __DOEVENTS)
        DOEVENTS = FormEventProcess
    End Sub

    Public Sub __CallBack(ByVal Message As __STDOUT, ByVal FormEventProcess As __DOEVENTS)
        STDOUT = Message
        DOEVENTS = FormEventProcess
    End Sub


#Region "Commands"
    Public Sub __DEMUX_VIDEO_IN_AVI(ByVal RECORD As VIDEO_RECORD, Optional ByVal Wait As Boolean = False)
        ' -y overwrites the output, -vcodec copy keeps the video stream unchanged, -an drops audio
        ' and -f rawvideo writes the bare stream to TemporaryFilename.
        __Arguments = " -y -i """ & SafePath(RECORD.Filename) & """ -vcodec copy -f rawvideo -an """ & SafePath(RECORD.TemporaryFilename) & """"
        Server_Start()
        If Wait = True Then Me.__Wait()
    End Sub

    Public Sub __DEMUX_AUDIO_IN_AVI(ByVal RECORD As AUDIO_RECORD, ByVal BitRate As Integer, Optional ByVal Wait As Boolean = False)
        ' -ab takes bits per second, so a BitRate of 128000 yields "-ab 128000"; the audio is
        ' re-encoded with libfaac into TemporaryFilename.
        __Arguments = " -y -i """ & SafePath(RECORD.Filename) & """  -f aac -acodec libfaac -ab " & BitRate & " """ & SafePath(RECORD.TemporaryFilename) & """"
        Server_Start()
        If Wait = True Then Me.__Wait()
    End Sub

    Public Sub __DEMUX_AUDIO_IN_MP4(ByVal RECORD As AUDIO_RECORD, ByVal BitRate As Integer, Optional ByVal Wait As Boolean = False)
        ' Builds the same command as the AVI variant.
        __Arguments = " -y -i """ & SafePath(RECORD.Filename) & """  -f aac -acodec libfaac -ab " & BitRate & " """ & SafePath(RECORD.TemporaryFilename) & """"
        Server_Start()
        If Wait = True Then Me.__Wait()
    End Sub
#End Region

End Class
