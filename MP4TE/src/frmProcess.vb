''' <summary>
''' A progress dialog that a caller drives through its properties: task counts, progress-bar value,
''' message and filename. Messages and log lines build up in lstLog, which __log_save appends to a
''' file. Cancel only raises the flag read through __stop, so work stops only where the caller
''' checks it. The Detail checkbox shows or hides the log and resizes the form, remembering the
''' height it had when last expanded.
''' </summary>
Public Class frmProcess

    Private Sub frmProcess_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set windows size
        Me.Height = 210
        lstLog.Visible = False
    End Sub

    ''' <summary>
    ''' Set only by Cancel or the __stop setter; nothing in this form acts on it.
    ''' </summary>
    Dim varStop As Boolean = False
    Dim varTasks As Integer = 0
    Dim varTask As Integer = 0
    ''' <summary>
    ''' -1 means the log was never collapsed, so the first expansion uses the default height of 555.
    ''' </summary>
    Dim varBackup As Integer = -1

    Public Property __stop() As Boolean
        Get
            Return varStop
        End Get
        Set(ByVal Value As Boolean)
            varStop = Value
        End Set
    End Property

    Public Property __maximum() As Integer
        Get
            Return pbTasks.Maximum
        End Get
        Set(ByVal Value As Integer)
            ' Maximum is never set below the current value: with Value 7, setting 5 gives Maximum
            ' 7, so progress is never pulled back.
            If Value > pbTasks.Value Then
                pbTasks.Maximum = Value
            Else
                pbTasks.Maximum = pbTasks.Value
            End If
        End Set
    End Property

    Public Property __value() As Integer
        Get
            Return pbTasks.Value
        End Get
        Set(ByVal Value As Integer)
            ' ProgressBar.Value throws outside Minimum..Maximum, so a larger value first raises
            ' Maximum: Maximum 10 and value 12 leaves both at 12.
            If pbTasks.Maximum >= Value Then
                pbTasks.Value = Value
            Else
                pbTasks.Maximum = Value
                pbTasks.Value = Value
            End If
        End Set
    End Property

    Public Property __tasks() As Integer
        Get
            Return varTasks
        End Get
        Set(ByVal Value As Integer)
            varTasks = Value
            ' Both counters rebuild the label from the two fields, e.g. task 3 of 8 shows "3 / 8".
            lbTasks.Text = varTask & " / " & varTasks
        End Set
    End Property

    Public Property __task() As Integer
        Get
            Return varTask
        End Get
        Set(ByVal Value As Integer)
            varTask = Value
            lbTasks.Text = varTask & " / " & varTasks
        End Set
    End Property

    Public Property __message() As String
        Get
            Return lbMessage.Text
        End Get
        Set(ByVal Value As String)
            ' Appending "" turns Nothing into an empty string before Trim; an empty message leaves
            ' the label alone and "{clear}" blanks it, yet both are still logged below.
            Value = (Value & "").Trim
            If Value = String.Empty Then
            ElseIf Value = "{clear}" Then
                lbMessage.Text = ""
            Else
                lbMessage.Text = Value
            End If
            lstLog.Items.Add(Value)
            ' Selecting the last item keeps the newest line in view. Mono's hidden list has no item
            ' layout and throws on a selection.
            If lstLog.Visible Then lstLog.SelectedIndex = lstLog.Items.Count - 1
        End Set
    End Property

    Public Property __filename() As String
        Get
            Return lbFilename.Text
        End Get
        Set(ByVal Value As String)
            lbFilename.Text = (Value & "").Trim
        End Set
    End Property

    Public WriteOnly Property __log() As String
        Set(ByVal Value As String)
            ' Unlike __message, this adds to the log only and never changes the label.
            Value = (Value & "").Trim
            lstLog.Items.Add(Value)
            If lstLog.Visible Then lstLog.SelectedIndex = lstLog.Items.Count - 1
        End Set
    End Property

    Public Sub __log_clear()
        lstLog.Items.Clear()
    End Sub

    Public Sub __log_save(ByVal Filename As String)
        ' An existing file is appended to, otherwise created; VB WriteLine writes each entry as a
        ' quoted string.
        Dim tmpfile As Integer = FreeFile()
        If IO.File.Exists(Filename) Then
            FileOpen(tmpfile, Filename, OpenMode.Append)
        Else
            FileOpen(tmpfile, Filename, OpenMode.Output)
        End If
        For i As Integer = 0 To lstLog.Items.Count - 1
            WriteLine(tmpfile, CStr(lstLog.Items.Item(i)))
        Next
        FileClose(tmpfile)
    End Sub

    Private Sub chkDetail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDetail.CheckedChanged
        If chkDetail.Checked Then
            If varBackup = -1 Then
                Me.Height = 555
            Else
                Me.Height = varBackup
            End If
            lstLog.Visible = True
        Else
            lstLog.Visible = False
            ' The current height is saved before collapsing so that re-expanding restores a height
            ' the user resized.
            varBackup = Me.Height
            Me.Height = 200
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        varStop = True
    End Sub
End Class
