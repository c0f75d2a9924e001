' Stand-in for the CAD host's Bricscad.ApplicationServices and Bricscad.EditorInput: the running
' host with its active document, its command line (standard output) and its system variables.
' Not the host's code; only what the library, the example and the tests call.
Imports Teigha.DatabaseServices

Namespace Global.Bricscad.ApplicationServices

    Public NotInheritable Class Application
        ''' <summary>LOCALE starts from the current UI culture, e.g. "ENU" or "DEU".</summary>
        Private Shared ReadOnly pVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"LOCALE", Globalization.CultureInfo.CurrentUICulture.ThreeLetterWindowsLanguageName}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function GetSystemVariable(name As String) As Object
            If Not pVariables.ContainsKey(name) Then Throw New ArgumentException("eInvalidInput: unknown system variable " & name)
            Return pVariables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If Not pVariables.ContainsKey(name) Then Throw New ArgumentException("eInvalidInput: unknown system variable " & name)
            pVariables(name) = value
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Reads a drawing file and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, False)
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, True, "")
            MdiActiveDocument = New Document(fileName, db)
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New EditorInput.Editor

        Friend Sub New(name As String, db As Database)
            Me.Name = name
            Database = db
        End Sub
    End Class

End Namespace

Namespace Global.Bricscad.EditorInput

    Public Class Editor
        ''' <summary>The command line: writes to standard output.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter() As Object)
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub
    End Class

End Namespace
