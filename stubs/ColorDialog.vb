' Stand-in for the CAD host's colour dialog (Bricscad.Windows.ColorDialog): a plain dialog with one
' number, the colour index (0 = ByBlock and 256 = ByLayer where those are offered), that returns a
' Teigha colour. Not the host's code; only what the library calls.
Imports System.Windows.Forms
Imports Teigha.Colors

Namespace Global.Bricscad.Windows

    Public Class ColorDialog
        Inherits Form

        <Flags>
        Public Enum ColorTabs
            ACITab = 1
            TrueColorTab = 2
        End Enum

        Private ReadOnly pIndex As New NumericUpDown With {.Left = 10, .Top = 10}
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property IncludeByBlockByLayer As Boolean

        Public Sub New()
            Text = "Color"
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 10, .Top = 40}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 90, .Top = 40}
            Controls.AddRange({pIndex, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        ''' <summary>This plain dialog has one page, whatever tabs are asked for.</summary>
        Public Sub SetDialogTabs(tabs As ColorTabs)
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            pIndex.Minimum = If(IncludeByBlockByLayer, 0, 1)
            pIndex.Maximum = If(IncludeByBlockByLayer, 256, 255)
            pIndex.Value = Math.Max(pIndex.Minimum, Math.Min(pIndex.Maximum, If(Color.IsByLayer, 256, If(Color.IsByBlock, 0, CInt(Color.ColorIndex)))))
            MyBase.OnShown(e)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult = DialogResult.OK Then
                Select Case pIndex.Value
                    Case 0 : Color = Color.FromColorIndex(ColorMethod.ByBlock, 0)
                    Case 256 : Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                    Case Else : Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(pIndex.Value))
                End Select
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

End Namespace
