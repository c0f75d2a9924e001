' Holds one report entry: the Word body it is written into, a header and description text, an
' optional screenshot with its display size, a status, a result category, a DataSet and two handle
' strings. The constructors form a chain in which each one takes one more argument than the last
' and delegates to it, so every overload ends in the parameterless constructor and then assigns
' its own extra value. Values that no overload sets keep their property defaults.
Imports System.Drawing

Public Class CheckResult
    Public Property Element As CBoxBase
    Public Property Body As DocumentFormat.OpenXml.Wordprocessing.Body
    Public Property Screenshot As Bitmap
    ''' <summary>
    ''' Defaults to 100 when no overload supplies it; only the twelve-argument constructor sets it.
    ''' </summary>
    Public Property ScreenshotSizePercent As Integer = 100
    Public Property Handle As String
    Public Property HandleLnk As String
    ''' <summary>
    ''' Derived only from Status, not from ResultType. A default-built instance has ResultType Error
    ''' but Status Success, so IsError is False.
    ''' </summary>
    Public ReadOnly Property IsError() As Boolean
        Get
            Return Status = StatusType.Error
        End Get
    End Property
    Public Property Data As DataSet
    Public Property ElementHeader As String = ""
    Public Property ElementDesc As String = ""
    Public Property Status As StatusType = StatusType.Success
    ''' <summary>
    ''' Defaults to Error, independent of the Success default of Status.
    ''' </summary>
    Public Property ResultType As ReportResultType = ReportResultType.Error
    ''' <summary>
    ''' Stays 0 unless one of the body-taking constructors passes a line count.
    ''' </summary>
    Public Property ReportMaxLines As Integer = 0

    Public Enum StatusType
        Success
        [Error]
    End Enum

    Public Enum ReportResultType
        [Error]
        Info
        Warning
        Header
        None
    End Enum

    ''' <summary>
    ''' Leaves every property at its declared default.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer)
        ' Delegating first lets the property defaults apply before the arguments below overwrite
        ' them.
        Me.New()
        Me.Body = body
        ElementHeader = Header
        ElementDesc = Desc
        ReportMaxLines = MaxNumberOfLines

    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap)
        Me.New(body, Header, Desc, MaxNumberOfLines)
        Me.Screenshot = screenshot
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot)
        Me.Element = element
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element)
        Me.Status = status
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType, ByVal handle As String)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element, status)
        Me.Handle = handle
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType, ByVal handle As String, ByVal data As DataSet)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element, status, handle)

        Me.Data = data
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType, ByVal handle As String, ByVal data As DataSet, ByVal handleLnk As String)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element, status, handle, data)

        Me.HandleLnk = handleLnk
    End Sub

    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType, ByVal handle As String, ByVal data As DataSet, ByVal handleLnk As String, ByVal resultType As ReportResultType)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element, status, handle, data, handleLnk)

        Me.ResultType = resultType
    End Sub

    ''' <summary>
    ''' For example, passing 50 here sets ScreenshotSizePercent to 50 after the chain has already
    ''' set the other eleven values through the eleven-argument overload.
    ''' </summary>
    Public Sub New(ByVal body As DocumentFormat.OpenXml.Wordprocessing.Body, ByVal Header As String, ByVal Desc As String, ByVal MaxNumberOfLines As Integer, ByVal screenshot As Bitmap, ByVal element As CBoxBase, ByVal status As StatusType, ByVal handle As String, ByVal data As DataSet, ByVal handleLnk As String, ByVal resultType As ReportResultType, ByVal ScreenshotSizePercent As Integer)
        Me.New(body, Header, Desc, MaxNumberOfLines, screenshot, element, status, handle, data, handleLnk, resultType)

        Me.ScreenshotSizePercent = ScreenshotSizePercent
    End Sub
End Class
