''' <summary>
''' Lets the user choose which video, audio and title tracks of a NORRALIN.TRACK_LIST_RECORD are
''' checked, and manage its title files. Setting __record stores the record and builds two checked
''' lists. In clbDefault the video line sits at row 0, followed by one row per audio track; clbAddon
''' holds one row per TITLE entry. Every entry gets a row even when its file type is unrecognised,
''' so row positions match array indices, and the getter, the language and font editor, and removal
''' all rely on that. Dropping files onto clbAddon loads new titles, and reading __record copies the
''' on-screen check marks back into the record.
''' </summary>
Public Class frmTrackSelector


    ''' <summary>
    ''' The record being edited; list rows are built from it and the getter writes check marks back
    ''' into it.
    ''' </summary>
    Private varTrack As NORRALIN.TRACK_LIST_RECORD
    Private SRT As New NORRALIN.SUBTITLE
    Private TOOL As New NORRALIN.COMMON(NORRALIN.BYTE_ORDER.INTEL)


    ''' <summary>
    ''' Getting returns the record with Checked flags taken from the current check marks, not from
    ''' what was passed in.
    ''' </summary>
    Public Property __record() As NORRALIN.TRACK_LIST_RECORD
        Get
            ' Every flag is cleared first, so only rows checked now end up True.
            varTrack.VIDEO.Checked = False
            If varTrack.AUDIO IsNot Nothing Then
                For i As Integer = 0 To varTrack.AUDIO.Length - 1
                    varTrack.AUDIO(i).Checked = False
                Next
            End If
            ' Row n above 0 is AUDIO(n - 1); for example, a checked row 2 marks AUDIO(1).
            For Each idx As Integer In clbDefault.CheckedIndices
                If idx = 0 Then
                    varTrack.VIDEO.Checked = True
                Else
                    varTrack.AUDIO(idx - 1).Checked = True
                End If
            Next

            If varTrack.TITLE IsNot Nothing Then
                For i As Integer = 0 To varTrack.TITLE.Length - 1
                    varTrack.TITLE(i).Checked = False
                Next
                For Each idx As Integer In clbAddon.CheckedIndices
                    varTrack.TITLE(idx).Checked = True
                Next
            End If
            Return varTrack
        End Get

        Set(ByVal value As NORRALIN.TRACK_LIST_RECORD)
            varTrack = value

            SetRecord()
        End Set
    End Property

    ''' <summary>
    ''' Called by the setter and again on Load. clbDefault is cleared here, while clbAddon is
    ''' cleared inside SetRecordTitle after its checks are saved.
    ''' </summary>
    Private Sub SetRecord()
        clbDefault.Items.Clear()
        SetRecordVideo(clbDefault, varTrack.VIDEO)
        SetRecordAudio(clbDefault, varTrack.AUDIO)
        SetRecordTitle(clbAddon, varTrack.TITLE)
    End Sub

    Private Sub SetRecordVideo(ByVal Control As CheckedListBox, ByVal Video As NORRALIN.VIDEO_RECORD)
        Dim txt As String
        Dim sub_txt As String

        txt = "VIDEO - " & SRT.__ToSRTime(varTrack.VIDEO.Length) & " "
        txt += Video.Format & " " & Video.Profile & " "
        txt += Video.Width & "x" & Video.Height & " "
        txt += Video.FPS & "fps "
        ' Integer division drops the remainder, so 1500700 shows as "1500kbps".
        txt += Video.Bitrate \ 1000 & "kbps "

        ' Flags are joined with slashes; for example, BVOP and QPel give " [BVOP/QPel]". With no
        ' flags nothing is appended.
        sub_txt = ""
        If Video.__BVOP Then
            sub_txt += "BVOP"
        End If
        If Video.__CABAC Then
            If sub_txt <> "" Then sub_txt += "/"
            sub_txt += "CABAC"
        End If
        If Video.__QPel Then
            If sub_txt <> "" Then sub_txt += "/"
            sub_txt += "QPel"
        End If
        If Video.__GMC <> 0 Then
            If sub_txt <> "" Then sub_txt += "/"
            sub_txt += "GMC=" & Video.__GMC
        End If
        If Video.__PacketBitStream Then
            If sub_txt <> "" Then sub_txt += "/"
            sub_txt += "PBS"
        End If

        If sub_txt <> "" Then txt += " [" & sub_txt & "]"
        Control.Items.Add(txt, Video.Checked)
    End Sub

    Private Sub SetRecordAudio(ByVal Control As CheckedListBox, ByVal Audio() As NORRALIN.AUDIO_RECORD)
        Dim txt As String
        If Audio IsNot Nothing Then
            For i As Integer = 0 To Audio.Length - 1
                Select Case System.IO.Path.GetExtension(Audio(i).Filename.ToLower)
                    ' Only audio from these containers is described in full.
                    Case ".mp4", ".m4v", ".avi" : '
                    Case Else
                        ' The row is still added so that row positions keep matching AUDIO indices
                        ' for the getter.
                        Control.Items.Add("AUDIO - unknown", Audio(i).Checked)
                        Continue For
                End Select

                txt = "AUDIO - " & SRT.__ToSRTime(Audio(i).Length) & " " & Audio(i).Format
                If Audio(i).Format = "AAC" Then
                    txt += "-" & Audio(i).Profile
                End If

                txt += " "
                txt += Audio(i).BitRateMode & " "
                txt += Audio(i).SamplingRate & "Hz "
                txt += Audio(i).Channels & "ch "

                ' VBR tracks show average and peak, so 128000 and 320000 give "128(320)"; other
                ' modes show one rate.
                If Audio(i).BitRateMode = "VBR" Then
                    txt += Audio(i).BitRate \ 1000 & "(" & Audio(i).MaxBitRate \ 1000 & ") kpbs"
                Else
                    txt += Audio(i).BitRate \ 1000 & "kbps "
                End If

                Control.Items.Add(txt, Audio(i).Checked)

            Next
        End If
    End Sub

    Private Sub SetRecordTitle(ByVal Control As CheckedListBox, ByVal Title() As NORRALIN.TITLE_RECORD)
        Dim txt As String
        Dim ext As String
        ' The checks on screen go back into the records first, so a rebuild keeps the user's
        ' choices. clbAddon is always cleared, whatever control is passed in.
        For i As Integer = 0 To clbAddon.Items.Count - 1
            Title(i).Checked = clbAddon.GetItemChecked(i)
        Next
        clbAddon.Items.Clear()
        If Title IsNot Nothing Then
            For i As Integer = 0 To Title.Length - 1
                ' Only SRT and SAMI files or MP4/M4V containers are described.
                Select Case System.IO.Path.GetExtension(Title(i).Filename.ToLower)
                    Case ".srt", ".smi" : '
                    Case ".mp4", ".m4v" : '
                    Case Else
                        ' Unknown files keep a row so indices stay aligned, but they are forced
                        ' unchecked both on screen and in the record.
                        Control.Items.Add("TITLE - Unknown", False)
                        Title(i).Checked = False
                        Continue For
                End Select

                txt = "TITLE - " & Title(i).TrackID & " "
                ext = System.IO.Path.GetExtension(Title(i).Filename.ToLower)
                If ext = ".srt" Then
                    txt += "SRT "
                ElseIf ext = ".smi" Then
                    txt += "SAMI"
                ElseIf ext = ".mp4" OrElse ext = ".m4v" Then
                    txt += Title(i).Format
                End If
                txt += " "

                txt += Title(i).Language & " "
                txt += "'" & System.IO.Path.GetFileName(Title(i).Filename) & "'"

                Control.Items.Add(txt, Title(i).Checked)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a new title was appended, which tells the caller to rebuild clbAddon.
    ''' </summary>
    Private Function AddTitle(ByVal Filename As String) As Boolean
        Dim RecTitle As NORRALIN.TITLE_RECORD
        If varTrack.TITLE IsNot Nothing Then
            For i As Integer = 0 To varTrack.TITLE.Length - 1
                ' A file already in the list, its full path compared without case, is refused, and
                ' the caller then skips rebuilding the list.
                If IO.Path.GetFullPath(Filename).ToLower = IO.Path.GetFullPath(varTrack.TITLE(i).Filename).ToLower Then
                    Return False
                End If
            Next
        End If

        ' A loaded record whose Format is empty is not added.
        RecTitle = TOOL.LOAD_TITLE(Filename)
        If RecTitle.Format <> "" Then
            If varTrack.TITLE Is Nothing Then
                ReDim varTrack.TITLE(0)
            Else
                ' Grows by one slot: a length of 2 gives upper bound 2, so the new title lands at
                ' index 2.
                ReDim Preserve varTrack.TITLE(varTrack.TITLE.Length)
            End If
            varTrack.TITLE(varTrack.TITLE.Length - 1) = RecTitle
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub frmTrackSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        SetRecord()
    End Sub

    Private Sub clbAddOn_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles clbAddon.DragDrop
        Dim filedrop() As String = e.Data.GetData("FileDrop", False)
        Dim str As String
        For i As Integer = 0 To filedrop.Length - 1
            ' Concatenating with "" turns a Nothing entry into a string before Trim.
            str = "" & filedrop(i)
            str = str.Trim

            ' The rebuild keeps the check states on screen, and the new title comes in checked.
            If AddTitle(str) = True Then SetRecordTitle(clbAddon, varTrack.TITLE)
        Next
    End Sub

    Private Sub clbAddOn_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles clbAddon.DragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub clbAddOn_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles clbAddon.SelectedIndexChanged
        If clbAddon.SelectedIndex > -1 Then
            ' Finds the combo entry starting with the bracketed code, such as "[eng]". With no
            ' match, FindString gives -1, which clears the selection.
            cbLanguage.SelectedIndex = cbLanguage.FindString("[" & varTrack.TITLE(clbAddon.SelectedIndex).Language & "]")
            ' Shows the font as "Name, Sizept", the text that btnApply and txtFont_Click split on
            ' the comma.
            txtFont.Text = varTrack.TITLE(clbAddon.SelectedIndex).FontName & ", " & varTrack.TITLE(clbAddon.SelectedIndex).FontSize & "pt"
        End If
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        If clbAddon.SelectedIndex > -1 Then
            ' Takes the three-letter code between the brackets, for example "[eng] English" gives
            ' "eng". With no language chosen the code stays as it was.
            If cbLanguage.Text.Length > 3 Then varTrack.TITLE(clbAddon.SelectedIndex).Language = cbLanguage.Text.Substring(1, 3)
            ' The text before the first comma is the name, and Val reads the leading number after
            ' it, so "Arial, 12pt" gives "Arial" and 12.
            varTrack.TITLE(clbAddon.SelectedIndex).FontName = txtFont.Text.Trim.Split(",")(0).Trim
            varTrack.TITLE(clbAddon.SelectedIndex).FontSize = CSng(Val(txtFont.Text.Trim.Split(",")(1).Trim))
            SetRecordTitle(clbAddon, varTrack.TITLE)
        End If
    End Sub

    ''' <summary>
    ''' Only the on-screen checks change; TITLE flags follow when the list is rebuilt or __record is
    ''' read.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        For i As Integer = 0 To clbAddon.Items.Count - 1
            clbAddon.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub ClearAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearAllToolStripMenuItem.Click
        For i As Integer = 0 To clbAddon.Items.Count - 1
            clbAddon.SetItemChecked(i, False)
        Next
    End Sub

    ''' <summary>
    ''' Removes the selected title from the record and the list without a rebuild.
    ''' </summary>
    Private Sub RemoveSelectedToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RemoveSelectedToolStripMenuItem.Click
        Dim idx As Integer = clbAddon.SelectedIndex
        If idx < 0 Then Exit Sub
        ' Later titles move down one place, so list lines keep matching TITLE indices.
        For i As Integer = idx To varTrack.TITLE.Length - 2
            varTrack.TITLE(i) = varTrack.TITLE(i + 1)
        Next
        ' Removing the only title leaves TITLE as Nothing, which the Nothing checks elsewhere
        ' expect.
        If varTrack.TITLE.Length = 1 Then
            varTrack.TITLE = Nothing
        Else
            ' Shrinks by one: a length of 3 gives upper bound 1, so two titles remain.
            ReDim Preserve varTrack.TITLE(varTrack.TITLE.Length - 2)
        End If
        clbAddon.Items.RemoveAt(idx)
    End Sub

    Private Sub txtFont_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFont.Click
        ' An empty box gets a default so the split below finds both a name and a size.
        If txtFont.Text = "" Then txtFont.Text = "Arial, 12pt"
        fd.Font = New Font(txtFont.Text.Trim.Split(",")(0), Val(txtFont.Text.Trim.Split(",")(1)), FontStyle.Regular, GraphicsUnit.Point)
        If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Writes the choice back in the format btnApply parses; the record itself changes only
            ' when Apply is clicked.
            txtFont.Text = fd.Font.Name & ", " & fd.Font.Size & "pt"
        End If
    End Sub

End Class
