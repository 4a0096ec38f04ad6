' Runs an external program on a below-normal-priority worker thread and hands each line of its
' standard output to a caller-supplied callback, until the output ends or StopProcess is set.
Imports System
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms

Public Class COMMON
    Public Executable As String = ""
    Public Arguments As String = ""
    ''' <summary>
    ''' Server clears this on start, so setting it before the thread runs has no effect.
    ''' </summary>
    Public StopProcess As Boolean = False
    Public STDOUT As __STDOUT = Nothing

    ''' <summary>
    ''' Called on the worker thread, not the UI thread.
    ''' </summary>
    Public Delegate Sub __STDOUT(Text As String)

    Private Sub Server()
        ' A blank or whitespace-only path returns without starting a process.
        If Executable.Trim = String.Empty Then Exit Sub
        StopProcess = False
        Dim psi As New System.Diagnostics.ProcessStartInfo(Executable, Arguments)
        psi.CreateNoWindow = True
        psi.UseShellExecute = False
        psi.RedirectStandardInput = False
        psi.RedirectStandardOutput = True

        Dim p As New System.Diagnostics.Process()
        p.StartInfo = psi
        p.Start()


        Dim r As StreamReader = p.StandardOutput


        ' Every line is read until the output ends.
        While Not r.EndOfStream
            Application.DoEvents()
            If StopProcess Then Exit While

            If psi.RedirectStandardOutput Then
                If STDOUT IsNot Nothing Then STDOUT(r.ReadLine)
            End If
        End While
        p.Close()


    End Sub
    Public Sub CreateThread()
        Dim _THREAD As New Thread(AddressOf Server)
        _THREAD.Priority = ThreadPriority.BelowNormal
        _THREAD.Start()
    End Sub
    Public Sub CreateThread(Exec As String, Args As String, CallBack As __STDOUT)
        Executable = Exec
        Arguments = Args
        STDOUT = CallBack

        CreateThread()
    End Sub
End Class
