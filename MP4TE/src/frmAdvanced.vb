''' <summary>
''' Shows and edits the advanced transcoding settings kept in Config. On load, four drop-downs are
''' filled with readable forms of enum member names and all controls are set from Config; OK copies
''' them back and closes, while Cancel closes without saving. Each drop-down setting is stored as
''' its list position, so it matches the enum only when the values run 0, 1, 2 in declaration order.
''' </summary>
Public Class frmAdvanced

    ''' <summary>
    ''' Rewrites the array in place and returns it, dropping one leading underscore and turning the
    ''' rest into spaces, e.g. "_128_kbps" becomes "128 kbps".
    ''' </summary>
    Private Function getList(ByVal list() As String) As String()
        For i As Integer = 0 To list.Length - 1
            If list(i).StartsWith("_") Then
                list(i) = list(i).Substring(1, list(i).Length - 1)
            End If

            list(i) = list(i).Replace("_", " ")
        Next

        Return list
    End Function

    Private Sub frmAdvanced_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cbTranscodingMethod.Items.Clear()
        cbTranscodingMethod.Items.AddRange(getList([Enum].GetNames(GetType(VideoTransCodeMethod))))

        cbScreenSize.Items.Clear()
        cbScreenSize.Items.AddRange(getList([Enum].GetNames(GetType(VideoScreenSize))))

        cbVideoBitRate.Items.Clear()
        cbVideoBitRate.Items.AddRange(getList([Enum].GetNames(GetType(VideoBitRate))))

        cbBitRate.Items.Clear()
        cbBitRate.Items.AddRange(getList([Enum].GetNames(GetType(AudioBitRate))))

        chkForceTranscode.Checked = Config.ForceToTransCoding
        chkForceOriginal.Checked = Config.ForceToUseOriginalIfCompatible
        chkMultiThread.Checked = Config.MultiThreadsForH264
        ' A stored value outside the list's range makes this assignment throw, since ComboBox
        ' accepts only -1 up to Items.Count - 1.
        cbTranscodingMethod.SelectedIndex = Config.VideoTransCodeMethod
        cbScreenSize.SelectedIndex = Config.VideoScreenSize
        cbVideoBitRate.SelectedIndex = Config.VideoBitRate
        cbBitRate.SelectedIndex = Config.AudioBitRate
        chkNormalize.Checked = Config.AudioNormalization

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Config.ForceToTransCoding = chkForceTranscode.Checked
        Config.ForceToUseOriginalIfCompatible = chkForceOriginal.Checked
        Config.MultiThreadsForH264 = chkMultiThread.Checked
        Config.VideoTransCodeMethod = cbTranscodingMethod.SelectedIndex
        Config.VideoScreenSize = cbScreenSize.SelectedIndex
        Config.VideoBitRate = cbVideoBitRate.SelectedIndex
        Config.AudioBitRate = cbBitRate.SelectedIndex
        Config.AudioNormalization = chkNormalize.Checked

        Close()
    End Sub

End Class
