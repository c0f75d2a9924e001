' Stand-in for the registration service, which can't be had here. It always refuses: no module
' that needs registration is ever activated, whatever it is given.
Namespace Global.TORTERIO.RegUpdate.Registration

    Public NotInheritable Class Registration
        Public Shared Function TORTERIO_isregistered(appName As String, appId As String, majorVersion As String, fileDate As String,
                                                     option1 As Boolean, option2 As Boolean, text As String, option3 As Boolean) As Boolean
            Return False
        End Function
    End Class

End Namespace
