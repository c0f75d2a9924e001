Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters

<Collection("CBox")>
Public Class UiTests

    ''' <summary>
    ''' Returns itself as IWindowsFormsEditorService, so EditValue can reach ShowDialog. ShowDialog
    ''' blocks until the WithForm timer presses a button on the dialog.
    ''' </summary>
    Private Class EditorService
        Implements IServiceProvider, IWindowsFormsEditorService
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IWindowsFormsEditorService), Me, Nothing)
        End Function
        Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
        End Sub
        Public Sub DropDownControl(control As Control) Implements IWindowsFormsEditorService.DropDownControl
        End Sub
        Public Function ShowDialog(dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
            Return dialog.ShowDialog()
        End Function
    End Class

    <Fact>
    Public Sub FTextEditor_Separator1_ShowsSeparatorsAsLinesAndReturnsSemicolons()
        ' Filled inside the timer callback, while the dialog is still open.
        Dim shown As String = Nothing
        Dim result As Object = WithForm(Sub(f)
                                            Dim editor As F_TextEditor = CType(f, F_TextEditor)
                                            shown = editor.TextContent
                                            ' The blank line between B and C checks that empty
                                            ' lines are dropped on return.
                                            editor.TextContent = "A" & vbCrLf & "B" & vbCrLf & vbCrLf & "C"
                                            Press(f, DialogResult.OK)
                                        End Sub,
                                        Function() New FTextEditor_Separator1().EditValue(Nothing, New EditorService, "A;B,C"))
        ' Both ";" and "," are shown as line breaks.
        Assert.Equal("A" & vbCrLf & "B" & vbCrLf & "C", shown)
        ' On OK the lines are joined with ";" and the empty line is left out.
        Assert.Equal("A;B;C", result)
    End Sub

    <Fact>
    Public Sub FTextEditor_ReturnsEditedTextOnOkAndTheValueOnCancel()
        Dim ok As Object = WithForm(Sub(f)
                                        CType(f, F_TextEditor).TextContent = "new" & vbCrLf & "text"
                                        Press(f, DialogResult.OK)
                                    End Sub, Function() New FTextEditor().EditValue(Nothing, New EditorService, "old"))
        ' The plain FTextEditor returns the text as typed, line breaks included.
        Assert.Equal("new" & vbCrLf & "text", ok)
        Dim cancelled As Object = WithForm(Sub(f)
                                               CType(f, F_TextEditor).TextContent = "new"
                                               Press(f, DialogResult.Cancel)
                                           End Sub, Function() New FTextEditor_Separator1().EditValue(Nothing, New EditorService, "A;B"))
        ' Cancel returns the original value even though the text was edited.
        Assert.Equal("A;B", cancelled)
        Assert.Equal(Drawing.Design.UITypeEditorEditStyle.Modal, New FTextEditor().GetEditStyle(Nothing))
        ' AcLineTypeConverter also opens a modal editor rather than a drop-down.
        Assert.Equal(Drawing.Design.UITypeEditorEditStyle.Modal, New AcLineTypeConverter().GetEditStyle(Nothing))
    End Sub

    <Fact>
    Public Sub AcColorConverter_ReturnsTheDialogColourOnOkAndKeepsTheValueOnCancel()
        Dim start As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 3)
        Dim picked As Teigha.Colors.Color = CType(WithForm(Sub(f)
                                                               ' Single() requires exactly one NumericUpDown on the
                                                               ' dialog, and setting it to 5 picks ACI 5.
                                                               Controls(Of NumericUpDown)(f).Single().Value = 5
                                                               Press(f, DialogResult.OK)
                                                           End Sub, Function() New AcColorConverter().EditValue(Nothing, New EditorService, start)), Teigha.Colors.Color)
        Assert.True(picked.IsByAci)
        Assert.Equal(5S, picked.ColorIndex)
        Dim kept As Object = WithForm(Sub(f) Press(f, DialogResult.Cancel), Function() New AcColorConverter().EditValue(Nothing, New EditorService, start))
        ' On Cancel the very same Color instance comes back, not an equal copy.
        Assert.Same(start, kept)
        Assert.Equal(Drawing.Design.UITypeEditorEditStyle.Modal, New AcColorConverter().GetEditStyle(Nothing))
    End Sub

    <Fact>
    Public Sub F_TextEditor_ShowsButtonsAndSwitchesToTheFixedSpaceFont()
        Using editor As New F_TextEditor
            editor.Show()
            editor.TextContent = "abc"
            Assert.Equal("abc", editor.TextContent)
            ' The getters report exactly what was set, for the button flags and for FixedSpaceFont
            ' switched on and back off.
            editor.showCancel = False
            editor.showOK = True
            Assert.False(editor.showCancel)
            Assert.True(editor.showOK)
            editor.FixedSpaceFont = True
            Assert.True(editor.FixedSpaceFont)
            editor.FixedSpaceFont = False
            Assert.False(editor.FixedSpaceFont)
            editor.Close()
        End Using
    End Sub

End Class
