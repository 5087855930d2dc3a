Imports System.Windows.Forms
Imports cytaRio
Imports ImpressionPackager

''' <summary>
''' The packager's pop-up for a packaging error, as the progress window passes it on. A timer answers
''' the message box (under Mono and Xvfb) so the test does not wait for a user.
''' </summary>
Public Class PackagerPopupTests

    <Fact>
    Public Sub AnErrorPopsUpAndYesCancelsPackaging()
        Dim captions As New List(Of String)
        Using answer As New Timer With {.Interval = 100}
            AddHandler answer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        captions.Add(box.Text)
                        box.DialogResult = DialogResult.Yes
                    Next
                End Sub
            answer.Start()
            CancelPackaging = False

            ShowPackagerPopup(New PackageProgressEventArgs(PackageProgressEventTypes.Error, "L1", "Shell source folder not found.", PackagerWarningTypes.None, Nothing))
        End Using

        Assert.Equal({"Error"}, captions)
        Assert.True(CancelPackaging)
    End Sub

End Class
