' Swaps LinkColor to ActiveLinkColor while the pointer is over the link, restoring the color saved
' on entry when it leaves.
Imports System.Windows.Forms
Imports System.Drawing

Public Class LinkLabelEx
    Inherits LinkLabel

    Protected _savedLinkColor As Color = SystemColors.HotTrack

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)

        _savedLinkColor = LinkColor
        MyBase.OnMouseEnter(e)
        LinkColor = ActiveLinkColor

    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)

        MyBase.OnMouseLeave(e)
        LinkColor = _savedLinkColor
    End Sub

End Class
