' Keeps MyVBit matched to the same-bitrate checkbox: when checked it holds " -b <VBit>k ",
' otherwise it is empty.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub ChSameBit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChSameBit.CheckedChanged
        ' Resets to 1530 on every toggle, so checking the box gives " -b 1530k ".
        VBit.Value = 1530
        VBit.Enabled = ChSameBit.Checked
        If ChSameBit.Checked Then
            MyVBit = " -b " & VBit.Value & "k "
        Else
            MyVBit = ""
        End If
    End Sub

    Private Sub VBit_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VBit.ValueChanged
        If ChSameBit.Checked Then
            MyVBit = " -b " & VBit.Value & "k "
        Else
            MyVBit = ""
        End If
    End Sub

End Class
