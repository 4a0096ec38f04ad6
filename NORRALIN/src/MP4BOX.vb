' Builds an MP4Box command line from track files and runs it on a background thread, passing each
' line of the tool's standard output to an optional callback. Callers set __opt_ipod and
' __opt_output_filename, then call __muxing or __adding. Those reset __arguments, append one -add
' entry per checked track through the __opt_add_* functions and __arguments_add, and start the
' worker through Server_Start. Server reads the tool's output until it ends or __done is assigned,
' then sets the done flag that __done and __wait read. The argument string is shared state, so the
' __opt_add_* functions only build a usable command after __arguments has been reset.
Imports System.Threading
Public Class MP4BOX
#Region "EVENTS"
    ''' <summary>
    ''' Receives each message with the ID "mp4box" for process output and status, or "system_log"
    ''' for unsupported file errors.
    ''' </summary>
    Public Delegate Sub __STDOUT(ByVal Text As String, ByVal ID As String)
    Private STDOUT As __STDOUT = Nothing
    Public Delegate Sub __DOEVENTS()
    Private DOEVENTS As __DOEVENTS = Nothing
#End Region

    ''' <summary>
    ''' The path is stored as given here; only the __executable setter trims it.
    ''' </summary>
    Public Sub New(Optional ByVal Path As String = "mp4box.exe")
        varExecutable = Path
    End Sub

    Private Sub ServerMessage(ByVal Message As String, Optional ByVal ID As String = "mp4box")
        If STDOUT IsNot Nothing Then STDOUT.Invoke(Message, ID)
    End Sub

    ''' <summary>
    ''' Written by Server_Start and the __done setter, and read by the worker thread's read loop.
    ''' </summary>
    Private varStop As Boolean = False
    ''' <summary>
    ''' Set by the worker when the process ends or fails to start, and reset by Server_Start.
    ''' </summary>
    Private varDone As Boolean = False
    Private varExecutable As String = "mp4box.exe"
    Private varArguments As String = ""
    Private Sub Server()

        ' A blank executable path makes the worker return without starting anything and without
        ' setting varDone.
        If __executable.Trim = String.Empty Then Exit Sub

        Me.ServerMessage("PROCESS START : " & Now.ToLongTimeString, "mp4box")
        Me.ServerMessage("Executable : " & __executable, "mp4box")
        Me.ServerMessage("Arguments  : " & varArguments, "mp4box")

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
            ' A tool that can not be started ends the job at once.
            ServerMessage("ERROR : " & ex.Message, "mp4box")
            varDone = True
            Exit Sub
        End Try
        ' Runs until the tool's output ends or a stop is asked for through __done. Only standard
        ' output is redirected, so only its lines reach the STDOUT callback.
        While (Not varProcess.StandardOutput.EndOfStream) And Not (varStop)
            ' ReadLine blocks until a line or the end of the stream arrives, so a stop request is
            ' only seen after the next line. Both callbacks run here on the worker thread, not on
            ' the caller's thread.
            ServerMessage(varProcess.StandardOutput.ReadLine, "mp4box")
            If DOEVENTS IsNot Nothing Then DOEVENTS.Invoke()
        End While
        ' The process is killed only on a stop request; when its output ended normally it is just
        ' closed.
        If varStop AndAlso Not varProcess.HasExited Then varProcess.Kill()
        varProcess.Close()

        Me.ServerMessage("PROCESS DONE : " & Now.ToLongTimeString, "mp4box")
        varDone = True

    End Sub

    Private MP4BOX_THREAD As Thread
    Private Sub Server_Start()
        varDone = False
        varStop = False
        ' Flags are reset before the thread starts, so __done reads False from the start of each
        ' run.
        MP4BOX_THREAD = New Thread(AddressOf Server)
        MP4BOX_THREAD.Start()
    End Sub

    Public Property __executable() As String
        Set(ByVal value As String)
            varExecutable = value.Trim
        End Set
        Get
            Return varExecutable
        End Get
    End Property

    Public Property __arguments() As String
        Set(ByVal value As String)
            varArguments = value.Trim
        End Set
        Get
            Return varArguments
        End Get
    End Property
    ''' <summary>
    ''' Joins parts with exactly one space and skips the space when the string is empty. Example:
    ''' after __arguments = " " (stored as ""), adding -add "a.mp4#1" gives no leading space, and
    ''' adding -new "o.mp4" next gives -add "a.mp4#1" -new "o.mp4".
    ''' </summary>
    Public WriteOnly Property __arguments_add() As String
        Set(ByVal value As String)
            value = value.Trim
            If (("" & varArguments).Trim <> String.Empty) Then varArguments = varArguments & " "
            varArguments = varArguments & value
        End Set
    End Property
    Public Property __done() As Boolean
        Get
            Return varDone
        End Get
        Set(ByVal value As Boolean)
            ' Any assignment, True or False, sets the stop flag and the value is ignored. It ends
            ' the read loop in Server, which then ends the external process.
            varStop = True
        End Set
    End Property
    Public Function __wait(Optional ByVal MaximumWaitTime As Double = Double.MaxValue) As Boolean
        ' Timer counts seconds since midnight, so MaximumWaitTime is in seconds, and the default
        ' Double.MaxValue waits until done. The loop polls without sleeping and calls DOEVENTS on
        ' the caller's thread on each pass.
        Dim T As Double = DateAndTime.Timer
        While (DateAndTime.Timer - T < MaximumWaitTime)
            If DOEVENTS IsNot Nothing Then DOEVENTS.Invoke()
            If Me.__done = True Then Exit While
        End While
        ' False means the limit was reached before the worker set the done flag.
        Return Me.__done
    End Function

#Region "CALLBACK"

    ''' <summary>
    ''' Each overload replaces the stored delegate, and passing Nothing turns that callback off.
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

#End Region

    Private variPod As Boolean = False
    Public Property __opt_ipod() As Boolean
        Get
            Return variPod
        End Get
        Set(ByVal value As Boolean)
            variPod = value
        End Set
    End Property

    Private varOutputFilename As String = ""
    Public Property __opt_output_filename() As String
        Get
            Return varOutputFilename
        End Get
        Set(ByVal value As String)
            varOutputFilename = value
        End Set
    End Property
    Public Function __opt_add_video(ByVal Filename As String, Optional ByVal TrackID As Integer = 0) As Boolean

        ' A missing file returns False with no message, unlike an unsupported extension.
        If (System.IO.File.Exists(Filename) = False) Then Return False

        Select Case System.IO.Path.GetExtension(Filename).ToLower
            ' The track number becomes the # selector: file C:\v.mp4 with TrackID 2 gives -add
            ' "C:\v.mp4#2", and the default 0 gives #0. AVI selects by media type, and raw H.264
            ' streams take no selector.
            Case ".mp4" : __arguments_add = "-add " & Chr(34) & Filename & "#" & TrackID & Chr(34)
            Case ".m4v" : __arguments_add = "-add " & Chr(34) & Filename & "#" & TrackID & Chr(34)
            Case ".avi" : __arguments_add = "-add " & Chr(34) & Filename & "#" & "video" & Chr(34)
            Case ".264", ".h264", ".x264" : __arguments_add = "-add " & Chr(34) & Filename & Chr(34)
            Case Else
                If STDOUT IsNot Nothing Then STDOUT.Invoke("ERROR : Unsupported Video file extension '" & Filename & "'", "system_log")
                Return False
        End Select

        Return True

    End Function

    Public Function __opt_add_audio(ByVal Filename As String, Optional ByVal TrackID As Integer = 0, Optional ByVal Language As String = "und") As Boolean

        If (System.IO.File.Exists(Filename) = False) Then Return False

        Select Case System.IO.Path.GetExtension(Filename).ToLower
            ' The .mp4 case ignores Language, while .avi and .aac pick the audio track by type and
            ' tag it, for example -add "a.aac#audio:lang=und".
            Case ".mp4" : __arguments_add = "-add " & Chr(34) & Filename & "#" & TrackID & Chr(34)
            Case ".avi" : __arguments_add = "-add " & Chr(34) & Filename & "#audio" & ":lang=" + Language & Chr(34)
            Case ".aac" : __arguments_add = "-add " & Chr(34) & Filename & "#audio" & ":lang=" + Language & Chr(34)
            Case Else
                If STDOUT IsNot Nothing Then STDOUT.Invoke("ERROR : Unsupported Audio file extension '" & Filename & "'", "system_log")
                Return False
        End Select

        Return True

    End Function

    Public Function __opt_add_title(ByVal Filename As String, Optional ByVal TrackID As Integer = 0, Optional ByVal Language As String = "und", Optional ByVal FontName As String = "Arial", Optional ByVal FontSize As Integer = 12) As Boolean

        If (System.IO.File.Exists(Filename) = False) Then Return False

        Select Case System.IO.Path.GetExtension(Filename).ToLower
            Case ".mp4" : __arguments_add = "-add " & Chr(34) & Filename & "#" & TrackID & Chr(34)
            Case ".srt"

                ' Blank values from the record fall back to the defaults, so Language "", FontName
                ' "" and FontSize 0 give :lang=und:font=Arial:size=12.
                If Language = "" Then Language = "und"
                If FontName = "" Then FontName = "Arial"
                If FontSize = 0 Then FontSize = 12

                __arguments_add = "-add " & Chr(34) & Filename & ":lang=" + Language & ":font=" + FontName & ":size=" & FontSize & Chr(34)
            Case Else
                If STDOUT IsNot Nothing Then STDOUT.Invoke("ERROR : Unsupported Subtitle file extension '" & Filename & "'", "system_log")
                Return False
        End Select

        Return True

    End Function

    Public Function __adding(ByVal RECORD() As TITLE_RECORD, Optional ByVal Wait As Boolean = False, Optional ByVal Delay As Double = Double.MaxValue) As Boolean

        If RECORD IsNot Nothing Then

            ' Resetting clears anything left by an earlier run or an earlier failed call; the
            ' setter trims " -ipod " to "-ipod" and " " to "".
            __arguments = IIf(__opt_ipod = True, " -ipod ", " ")

            ' The output file comes first and no -new is added, so the checked subtitle tracks are
            ' added to that file.
            __arguments_add = Chr(34) & Me.varOutputFilename & Chr(34)

            For I As Integer = 0 To RECORD.Length - 1

                If RECORD(I).Checked Then
                    If Me.__opt_add_title(RECORD(I).TemporaryFilename, RECORD(I).TrackID, RECORD(I).Language, RECORD(I).FontName, CInt(RECORD(I).FontSize)) = False Then
                        ' Returning here leaves the partly built arguments in place and starts no
                        ' process.
                        Return False
                    End If
                End If

            Next

            Me.Server_Start()

            If Wait = True Then Me.__wait(Delay)

        End If

        ' A Nothing array also returns True, without starting the tool.
        Return True

    End Function

    Public Function __muxing(ByVal RECORD As TRACK_LIST_RECORD, Optional ByVal Wait As Boolean = False, Optional ByVal Delay As Double = Double.MaxValue) As Boolean

        __arguments = IIf(__opt_ipod = True, " -ipod ", " ")

        If RECORD.VIDEO.Checked Then
            If Me.__opt_add_video(RECORD.VIDEO.TemporaryFilename, RECORD.VIDEO.TrackID) = False Then
                Return False
            End If
        End If

        If RECORD.AUDIO IsNot Nothing Then
            For A As Integer = 0 To RECORD.AUDIO.Length - 1
                If RECORD.AUDIO(A).Checked Then
                    ' No language is passed, so AVI and AAC audio is always tagged "und".
                    If Me.__opt_add_audio(RECORD.AUDIO(A).TemporaryFilename, RECORD.AUDIO(A).TrackID) = False Then
                        Return False
                    End If
                End If
            Next
        End If

        If RECORD.TITLE IsNot Nothing Then
            For T As Integer = 0 To RECORD.TITLE.Length - 1
                If RECORD.TITLE(T).Checked Then
                    If Me.__opt_add_title(RECORD.TITLE(T).TemporaryFilename, RECORD.TITLE(T).TrackID, RECORD.TITLE(T).Language, RECORD.TITLE(T).FontName, CInt(RECORD.TITLE(T).FontSize)) = False Then
                        Return False
                    End If
                End If
            Next
        End If

        ' The setter trims the leading space, so the command ends like -add "a.mp4#0" -new
        ' "out.mp4", with the output file named after -new.
        __arguments_add = " -new " & Chr(34) & Me.__opt_output_filename & Chr(34)

        Server_Start()
        ' Without Wait the call returns as soon as the thread starts, and the result of __wait is
        ' not passed back.
        If Wait = True Then __wait(Delay)

        Return True

    End Function

End Class
