Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program folder of the tests (where the README's test command lays tools\) and the small
''' media files the tests make there with ffmpeg.
''' </summary>
Friend Module Media

    Friend ReadOnly Root As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "/"

    ''' <summary>
    ''' A fresh folder under the program folder for one test's files.
    ''' </summary>
    Friend Function NewFolder(ByVal Name As String) As String
        Dim Folder As String = Root & "work/" & Name & "/"
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Runs ffmpeg with Arguments, writing Filename, two seconds of 320x240 test picture.
    ''' </summary>
    Friend Function Make(ByVal Filename As String, ByVal Arguments As String) As String
        Dim Info As New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i testsrc=size=320x240:rate=25 -f lavfi -i sine=frequency=440 " & Arguments & " -t 2 """ & Filename & """")
        Info.UseShellExecute = False
        Using Run As Process = Process.Start(Info)
            Run.WaitForExit()
            Assert.Equal(0, Run.ExitCode)
        End Using
        Return Filename
    End Function

    Friend Function MakeXvidAvi(ByVal Filename As String, ByVal Audio As String) As String
        Return Make(Filename, "-c:v mpeg4 -vtag XVID -bf 0 " & Audio)
    End Function

    Friend Function MakeH264Mp4(ByVal Filename As String, Optional ByVal Subtitle As String = "", Optional ByVal Profile As String = "baseline") As String
        If Subtitle = "" Then Return Make(Filename, "-c:v libx264 -profile:v " & Profile & " -pix_fmt yuv420p -c:a aac")
        Return Make(Filename, "-i """ & Subtitle & """ -map 0 -map 1 -map 2 -c:v libx264 -profile:v " & Profile & " -pix_fmt yuv420p -c:a aac -c:s mov_text -metadata:s:s:0 language=kor")
    End Function

    Friend Function WriteSrt(ByVal Filename As String) As String
        File.WriteAllText(Filename, "1" & vbCrLf & "00:00:00,500 --> 00:00:01,500" & vbCrLf & "Hello" & vbCrLf & vbCrLf &
                                    "2" & vbCrLf & "00:00:01,600 --> 00:00:01,900" & vbCrLf & "World" & vbCrLf)
        Return Filename
    End Function

    Friend Function WriteSmi(ByVal Filename As String) As String
        File.WriteAllText(Filename, "<SAMI><BODY>" & vbCrLf & "<SYNC Start=500><P Class=KRCC>Annyeong<br>Line two" & vbCrLf &
                                    "<SYNC Start=2000><P Class=KRCC>&nbsp;" & vbCrLf & "</BODY></SAMI>" & vbCrLf, New System.Text.UTF8Encoding(False))
        Return Filename
    End Function

End Module
