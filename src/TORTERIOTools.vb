Imports Bricscad.ApplicationServices

Namespace TORTERIOTools

    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            [Error]
            CriticalError
        End Enum

        ''' <summary>
        ''' Writes the message, its type and the exception's message to the active document's
        ''' command line, or to standard output when no document is open. ShowMessageBox also
        ''' shows it in a message box; Sender, when given, names where it comes from.
        ''' </summary>
        Public Shared Sub MessageAdd2(ByVal Message As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes,
                                      ByVal ShowMessageBox As Boolean, ByVal Sender As Object)
            Dim txt As String = MsgType.ToString & ": " & Message
            If Sender IsNot Nothing Then txt = Sender.GetType.Name & " - " & txt
            If Ex IsNot Nothing Then txt &= " (" & Ex.Message & ")"
            Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
            If AcadDoc IsNot Nothing Then
                AcadDoc.Editor.WriteMessage(vbLf & txt & vbLf)
            Else
                Console.WriteLine(txt)
            End If
            If ShowMessageBox Then MsgBox(txt)
        End Sub

    End Class

    Public Class TORTERIOString

        ''' <summary>
        ''' The part of Text at Index (from 0) between Separator; -1 is the last part, -2 the one
        ''' before it. "" when there is no such part.
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim parts() As String = Split(Text, Separator)
            If Index < 0 Then Index += parts.Length
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

    End Class

End Namespace
