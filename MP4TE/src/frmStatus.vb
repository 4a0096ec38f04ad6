' Runs an external program and shows its standard output line by line. Load enables the timer,
' whose tick paints the form and calls Wait, which starts Executable with CommandLine, reads until
' the output ends, then disposes the form. Executable and CommandLine must be set before the form
' loads. Cancel kills the process and disposes the form.
Imports System.IO

Public Class frmStatus
    Public Executable As String = ""
    Public CommandLine As String = ""
    ''' <summary>
    ''' Shared by Wait and Cancel so Cancel can kill the process Wait started.
    ''' </summary>
    Dim MyProcess As New Process
    Sub Wait()

        Dim pinfo As New ProcessStartInfo(Executable, CommandLine)

        ' Output can be redirected only when UseShellExecute is False.
        pinfo.UseShellExecute = False
        pinfo.RedirectStandardOutput = True
        pinfo.CreateNoWindow = True

        MyProcess.StartInfo = pinfo
        MyProcess.Start()

        Dim msg As String
        Dim output As IO.StreamReader = New StreamReader(MyProcess.StandardOutput.BaseStream)
        ' ReadLine waits for a full line, so the form repaints only between lines; DoEvents keeps
        ' Cancel clickable. Every line is read until the output ends.
        While Not output.EndOfStream
            msg = output.ReadLine()
            If msg IsNot Nothing Then
                txtMessage.Text = msg
                lbMessage.Items.Add(msg)
                lbMessage.SelectedIndex = lbMessage.Items.Count - 1
            End If
            Application.DoEvents()
        End While
        output.Close()
        MyProcess.Close()

        ' The form closes itself once the program's output ends.
        Me.Dispose()
    End Sub

    Private Sub chkDetail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDetail.CheckedChanged
        If chkDetail.Checked Then
            Me.Height = 590
        Else
            Me.Height = 135
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Try
            MyProcess.Kill()
        Catch ex As InvalidOperationException
            ' The process has already ended, or has not been started yet.
        End Try
        Me.Dispose()
    End Sub

    Private Sub timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer.Tick
        ' Disabled first so later ticks, which DoEvents would process, cannot run Wait again.
        timer.Enabled = False
        Me.Refresh()
        Me.Update()
        Wait()
    End Sub

    Private Sub frmStatus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        timer.Enabled = True
    End Sub
End Class
