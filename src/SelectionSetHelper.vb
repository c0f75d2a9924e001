' Keeps one shared array of ObjectIds that persists across calls and is reached only through the
' SET, ADD, CLEAR and GET methods. Every call writes to that single stored array.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports System.Collections.Generic

Public Class SelectionSetHelper
    Private Shared pCBoxSelectionIDs As ObjectId() = Nothing

    Public Shared Function CBoxSelection_SET(ByRef ObjIDs As ObjectId()) As Boolean
        Dim locRES As Boolean = True
        ' An empty or Nothing input clears the stored selection rather than storing an empty
        ' array.
        If ObjIDs Is Nothing OrElse Not ObjIDs.GetLength(0) > 0 Then
            CBoxSelection_CLEAR()
        Else
            ' Stores the caller's array reference, so later changes to that array show through
            ' GET.
            pCBoxSelectionIDs = ObjIDs
        End If
        ' Both SET and ADD always return True.
        Return locRES
    End Function


    Public Shared Function CBoxSelection_ADD(ByRef ObjIDs As ObjectId()) As Boolean
        Dim locRES As Boolean = True
        If Not ObjIDs Is Nothing AndAlso ObjIDs.GetLength(0) > 0 Then
            If pCBoxSelectionIDs Is Nothing OrElse pCBoxSelectionIDs.Length = 0 Then
                pCBoxSelectionIDs = ObjIDs
            Else
                Dim locStoredCount As Integer = pCBoxSelectionIDs.GetLength(0)
                ' This step reallocates the array. For example, with 3 stored IDs and 2 new ones,
                ' the upper bound becomes 4, and CopyTo starts writing at index 3.
                ReDim Preserve pCBoxSelectionIDs(locStoredCount + ObjIDs.Length - 1)
                ObjIDs.CopyTo(pCBoxSelectionIDs, locStoredCount)
            End If
        End If
        Return locRES
    End Function

    Public Shared Sub CBoxSelection_CLEAR()
        pCBoxSelectionIDs = Nothing
    End Sub


    Public Shared Function CBoxSelection_GET() As ObjectId()
        Return pCBoxSelectionIDs
    End Function

    Public Class ObjectNames
        Public Const Hatch As String = "HATCH"
        Public Const Insert As String = "INSERT"
        ''' <summary>
        ''' These two values are wildcard patterns, while the other values are exact entity type
        ''' names.
        ''' </summary>
        Public Const PolyAll As String = "*POLY*"
        Public Const TextAll As String = "*TEXT"
        Public Const Line As String = "LINE"
        Public Const LWPolyline As String = "LWPOLYLINE"

        Public Const xx As String = ""
        Public Const xx1 As String = ""
    End Class
End Class
