Imports NORRALIN

''' <summary>
''' Prints what NORRALIN reads from each file named on the command line: the tracks of a video,
''' an audio file's format, or a subtitle's format and length.
''' </summary>
Module Example

    Sub Main(ByVal Args() As String)
        Dim Tool As New COMMON(BYTE_ORDER.INTEL)
        For Each Filename As String In Args
            Console.WriteLine(Filename)
            ' The checks run in order: video first, then subtitle, and anything else falls through
            ' to the audio branch, so a file matching both tests is listed only as video.
            If Tool.IsSupportedVideo(Filename) Then
                Dim List As TRACK_LIST_RECORD = Tool.LOAD_VIDEO(Filename)
                Console.WriteLine("  format " & List.Format.ToString)
                ' An empty Filename on the VIDEO record is taken to mean the container has no
                ' video track, so no video line is printed for it.
                If List.VIDEO.Filename <> "" Then
                    With List.VIDEO
                        Console.WriteLine("  video #" & .TrackID & " " & .Format & " " & .Width & "x" & .Height & " " & .FPS & "fps " & .Length & "ms " & .Language)
                    End With
                End If
                ' AUDIO and TITLE can be Nothing when the container holds no such tracks, so each
                ' array is checked before it is looped over.
                If List.AUDIO IsNot Nothing Then
                    For Each Audio As AUDIO_RECORD In List.AUDIO
                        Console.WriteLine("  audio #" & Audio.TrackID & " " & Audio.Format & " " & Audio.SamplingRate & "Hz " & Audio.Channels & "ch " & Audio.BitRate & "bps " & Audio.Length & "ms")
                    Next
                End If
                If List.TITLE IsNot Nothing Then
                    For Each Title As TITLE_RECORD In List.TITLE
                        Console.WriteLine("  title #" & Title.TrackID & " " & Title.Format & " " & Title.Language & " " & Title.Length & "ms")
                    Next
                End If
            ElseIf Tool.IsSupportedTitle(Filename) Then
                Dim Title As TITLE_RECORD = Tool.LOAD_TITLE(Filename)
                Console.WriteLine("  title " & Title.Format & " " & Title.Length & "ms")
            Else
                ' This branch calls LOAD_AUDIO on any remaining file without first checking that
                ' it is a supported audio format.
                Dim Audio As AUDIO_RECORD = Tool.LOAD_AUDIO(Filename)
                Console.WriteLine("  audio " & Audio.Format & " " & Audio.SamplingRate & "Hz " & Audio.Channels & "ch " & Audio.Length & "ms")
            End If
        Next
    End Sub

End Module
