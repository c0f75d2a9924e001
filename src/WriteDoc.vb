' Builds a Word report from the check results queued in CBoxBase.ReportElements, using the Open
' XML SDK. Callers queue results with AddElement. CreateReport copies a template to the output
' path and turns each queued result into a detached Body holding a header, status text, data
' tables and an optional screenshot. It clones those children into the document ahead of its
' section properties, saves, clears the queue and opens the file through the shell. In tables,
' columns prefixed lnk_ carry link targets for their partner columns, and Bitmap columns become
' inline pictures. The shared override flags keep their values across reports until they are set
' again or reset.
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.Drawing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

Public Class WriteDoc
    ''' <summary>
    ''' Paragraph and character style ids are written as plain references. Their formatting comes
    ''' entirely from the style definitions in the template that CreateReport copies.
    ''' </summary>
    Private Const WordStyle_CBox_DocInfoRechts As String = "CBoxDocInfoRechts"
    Private Const WordStyle_CBox_Firma1 As String = "CBoxFirma1"
    Private Const WordStyle_CBox_Firma2 As String = "CBoxFirma2"
    Private Const WordStyle_CBox_Fusszeile As String = "CBoxFusszeile"
    Private Const WordStyle_CBox_Header_OrtDatum As String = "CBoxHeaderOrtDatum"
    Private Const WordStyle_CBox_HeaderTitel As String = "CBoxHeaderTitel"
    Private Const WordStyle_CBox_Standard As String = "CBoxStandard"
    Private Const WordStyle_CBoxErrorText As String = "CBoxErrorText"
    Private Const WordStyle_CBoxWarningText As String = "CBoxWarningText"
    Private Const WordStyle_CBoxNoErrorText As String = "CBoxNoErrorText"
    Private Const WordStyle_CBoxGruppeHeader As String = "CBoxGruppeHeader"
    Private Const WordStyle_CBoxTableHeader As String = "CBoxTableHeader"
    Private Const WordStyle_CBoxTableContent As String = "CBoxTableContent"
    Private Const WordStyle_CBox_HeaderDescription As String = "CBoxHeaderDescription"
    Private Const WordStyle_CBox_ReportHeaderDescription As String = "CBoxReportHeaderDescription"
    Private Const WordStyle_CBox_ReportHeader As String = "CBoxReportHeader"

    ''' <summary>
    ''' Overrides for screenshot creation in the report
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared pOverrides_ScreenshotCreationDisable As Boolean = False
    ''' <summary>
    ''' The shared override state lives for the whole process and is shared by all callers. Only
    ''' resetOverrides, or CreateReport when Overrides_ResetOverridesAfterReport is set, returns it
    ''' to its defaults.
    ''' </summary>
    Private Shared pOverrides_ScreenshotBackgroundColor_DoOverwrite As Boolean = False
    Private Shared pOverrides_ScreenshotBackGroundColor_Default As System.Drawing.Color = System.Drawing.Color.White
    ''' <summary>
    ''' Starts out equal to the default colour. A value assigned through the property stays in place
    ''' after resetOverrides.
    ''' </summary>
    Private Shared pOverrides_ScreenshotBackGroundColor As System.Drawing.Color = pOverrides_ScreenshotBackGroundColor_Default
    ''' <summary>
    ''' Defaults to False, so overrides survive CreateReport unless a caller opts in to resetting
    ''' them after each report.
    ''' </summary>
    Private Shared pOverrides_ResetAfterReport As Boolean = False ' im normalfall reset nach jedem Report

    ''' <summary>
    ''' Disables screenshot creation. Until this Property is set back to false, no screenshots will be created
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Overrides_ScreenshotCreationDisable() As Boolean
        Get
            Return pOverrides_ScreenshotCreationDisable
        End Get
        Set(ByVal value As Boolean)
            pOverrides_ScreenshotCreationDisable = value
        End Set
    End Property
    ''' <summary>
    ''' Set to true to use the Overrides_ScreenshotBackGroundColor, set to false to use document settings
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Overrides_ScreenshotBackgroundColor_DoOverwrite() As Boolean
        Get
            Return pOverrides_ScreenshotBackgroundColor_DoOverwrite
        End Get
        Set(ByVal value As Boolean)
            pOverrides_ScreenshotBackgroundColor_DoOverwrite = value
        End Set
    End Property
    ''' <summary>
    ''' Only used, if Overrides_ScreenshotBackgroundColor_DoOverwrite is True
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Overrides_ScreenshotBackGroundColor() As System.Drawing.Color
        Get
            Return pOverrides_ScreenshotBackGroundColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            pOverrides_ScreenshotBackGroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' Set to true, if Overrides should be resetet after CreateReport called once otherwise set to false
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property Overrides_ResetOverridesAfterReport() As Boolean
        Get
            Return pOverrides_ResetAfterReport
        End Get
        Set(ByVal value As Boolean)
            pOverrides_ResetAfterReport = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all overrides to Standard Values
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub resetOverrides()
        ' Clears the three Boolean flags, including the reset-after-report flag itself. A
        ' following CreateReport therefore will not reset again unless the flag is set anew.
        pOverrides_ScreenshotCreationDisable = False
        pOverrides_ScreenshotBackgroundColor_DoOverwrite = False
        pOverrides_ResetAfterReport = False
    End Sub
    ''' <summary>
    ''' Checks if any element in Reportelements containts Errors (does not check Warnings here)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ContainsErrors() As Boolean
        Get
            ' Result stays False when the list is Nothing or empty, or when no non-Nothing element
            ' qualifies.
            Dim oResult As Boolean = False
            If Not CBoxBase.ReportElements Is Nothing Then
                If CBoxBase.ReportElements.Count > 0 Then
                    For Each reportElement As CheckResult In CBoxBase.ReportElements
                        If Not reportElement Is Nothing Then
                            ' An element counts only when IsError is set and its ResultType is
                            ' Error. A failing check reported as Warning or None does not make
                            ' this property True.
                            If reportElement.IsError Then
                                If reportElement.ResultType = CheckResult.ReportResultType.Error Then
                                    oResult = True
                                    ' The first qualifying element decides the answer, so the rest
                                    ' of the list is not examined.
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Kopiert die Templatedatei nach documentFilename und fügt die Elemente mit eventuellen Fehler aus CBoxController
    ''' in das Dokument ein
    ''' </summary>
    ''' <param name="templateFilename"></param>
    ''' <param name="documentFilename"></param>
    ''' <remarks></remarks>
    Public Shared Sub CreateReport(ByVal templateFilename As String, ByVal documentFilename As String)
        Dim wordDoc As Document = Nothing
        ' Any existing report at the target path is replaced. File.Copy without overwrite would
        ' throw if the file were still there.
        If File.Exists(documentFilename) Then File.Delete(documentFilename)
        File.Copy(templateFilename, documentFilename)
        ' The document is opened for editing, so the template copy itself becomes the report.
        Using MyDocument As WordprocessingDocument = WordprocessingDocument.Open(documentFilename, True)
            If MyDocument.DocumentType = WordprocessingDocumentType.MacroEnabledDocument Then
                ' A template saved as macro-enabled is converted to a plain document type, so the
                ' output file gets the ordinary document content type.
                MyDocument.ChangeDocumentType(WordprocessingDocumentType.Document)
            End If
            Dim mainPart As MainDocumentPart = MyDocument.MainDocumentPart
            wordDoc = mainPart.Document
            Dim docBody As Body = wordDoc.Body
            ' Every result is inserted ahead of this element. Section properties must stay the
            ' last child of the body, so results land after the template's own content and before
            ' the closing page setup.
            Dim docSectionProperties As SectionProperties = docBody.GetFirstChild(Of SectionProperties)()
            ' Hinzufügen eventueller Reportelements
            If Not CBoxBase.ReportElements Is Nothing Then
                If CBoxBase.ReportElements.Count > 0 Then
                    For Each reportElement As CheckResult In CBoxBase.ReportElements
                        If Not reportElement Is Nothing Then
                            If reportElement.Body Is Nothing Then
                                ' The Body is built once and stored on the result. A result that
                                ' already carries a Body from an earlier pass is reused as it is.
                                reportElement.Body = WriteCheckResult(wordDoc, reportElement)
                            End If
                            If Not reportElement.Body Is Nothing Then
                                If reportElement.IsError Then
                                    If Not reportElement.Screenshot Is Nothing Then
                                        ' Only failing results get their screenshot. The picture,
                                        ' and an optional handle line, are appended to the
                                        ' result's own Body after its data tables, so they follow
                                        ' the tables in the report.
                                        WriteImage(wordDoc, reportElement.Body, reportElement.Screenshot, reportElement.Handle, reportElement.HandleLnk, reportElement.ScreenshotSizePercent)
                                    End If
                                End If
                                ' Results are appended in ReportElements order to the document's
                                ' one body, before its closing section properties. Results that
                                ' produced no body (no element or no data) are left out.
                                For Each child As OpenXmlElement In reportElement.Body.ChildElements
                                    ' The result's children are cloned rather than moved, so
                                    ' reportElement.Body keeps its content after insertion.
                                    docBody.InsertBefore(child.CloneNode(True), docSectionProperties)
                                Next
                            End If

                        End If
                    Next
                End If
            End If

            ' Schließen und speichern!
            MyDocument.Save()
            ' The explicit Close and Dispose come before the End Using, which would otherwise
            ' release the document. Either way, the file is written and released before the shell
            ' opens it below.
            MyDocument.Close()
            MyDocument.Dispose()
        End Using
        ' The queue is emptied only after a successful save. If an exception occurs earlier, the
        ' queued results are kept for a later attempt.
        CBoxBase.ClearReportElements()
        If pOverrides_ResetAfterReport Then resetOverrides()
        ' Starten
        Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
        psi.FileName = documentFilename
        psi.UseShellExecute = True
        ' With UseShellExecute, the finished file opens in whatever application the system
        ' associates with its extension.
        System.Diagnostics.Process.Start(psi)
    End Sub

#Region "Writing Checkresultps"
    ''' <summary>
    ''' Creates a Checkresult using CBoxBase Element, Dataset, header and Description, adds it to a global list of Reportelements that can be used with CreateReport
    ''' </summary>
    ''' <param name="element"></param>
    ''' <param name="hasErrors"></param>
    ''' <param name="data"></param>
    ''' <param name="Header"></param>
    ''' <param name="Desc"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddElement(ByVal element As CBoxBase, _
                                 ByVal hasErrors As Boolean,
                                 resultType As CheckResult.ReportResultType,
                                 ByVal data As DataSet, _
                                 ByVal header As String, _
                                 ByVal desc As String, _
                                 MaxNumberOfLines As Integer, _
                                 Optional ByVal screenshot As Bitmap = Nothing, _
                                 Optional ByVal handle As String = Nothing, _
                                 Optional ByVal handleLnk As String = Nothing, _
                                 Optional ByVal ScreenshotSizePercent As Integer = 100)
        ' Maps the Boolean onto the status enum: True gives Error and False gives Success.
        ' Everything else is passed through unchanged to the status-based overload.
        Dim status As CheckResult.StatusType = CheckResult.StatusType.Success
        If hasErrors Then status = CheckResult.StatusType.Error
        AddElement(element, status, resultType, data, header, desc, MaxNumberOfLines, screenshot, handle, handleLnk, ScreenshotSizePercent)
    End Sub

    Public Shared Sub AddElement(ByVal element As CBoxBase, _
                           ByVal status As CheckResult.StatusType,
                           resultType As CheckResult.ReportResultType,
                           ByVal data As DataSet, _
                           ByVal header As String, _
                           ByVal desc As String, _
                           MaxNumberOfLines As Integer, _
                           Optional ByVal screenshot As Bitmap = Nothing, _
                           Optional ByVal handle As String = Nothing, _
                           Optional ByVal handleLnk As String = Nothing, _
                           Optional ByVal ScreenshotSizePercent As Integer = 100)
        ' A Nothing element is dropped without notice, so nothing is queued for it.
        ' WriteCheckResult would return no Body for such a result anyway.
        If Not element Is Nothing Then
            ' InitReportElements is called on every addition, ahead of Add, so the queue exists
            ' before the first result is appended to it.
            CBoxBase.InitReportElements()
            CBoxBase.ReportElements.Add(New CheckResult(Nothing, header, desc, MaxNumberOfLines, screenshot, element, status, handle, data, handleLnk, resultType, ScreenshotSizePercent))
        End If

    End Sub


    Public Shared Function WriteCheckResult(doc As Document, ByRef checkResult As CheckResult) As Body
        ' Unpacks the stored fields of a queued result into the full overload. The handle and link
        ' fields are not used here; CreateReport passes those to WriteImage separately.
        Return WriteCheckResult(doc, checkResult.Element, checkResult.Data, checkResult.ElementHeader, checkResult.ElementDesc, checkResult.ReportMaxLines, checkResult.Status, checkResult.ResultType, checkResult.Screenshot, checkResult.ScreenshotSizePercent)
    End Function


    ''' <summary>
    ''' Writes a checkresult to a word document
    ''' 
    ''' Problem, wenn Dataset als Tabelle bei doppelten Spaltennamen zusätzlich noch alle Datentypes den Spaltennamen zugeordnet hat, kann ein Datarow latebinding nicht auf diesen Namen aufgelöst werden
    ''' Beim ersten vorkommen wird dann der zugewiesene Datentype zurückgegeben und alle späteren vorkommnisse enthalten nur noch Strings, da die Bindung im ersten Fall gelöst wird!
    ''' </summary>
    ''' <param name="element"></param>
    ''' <param name="data"></param>
    ''' <param name="Header"></param>
    ''' <param name="Desc"></param>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Shared Function WriteCheckResult(ByVal doc As Document, _
                           ByVal element As CBoxBase, _
                           ByVal data As DataSet, _
                           ByVal Header As String, _
                           ByVal Desc As String, _
                           MaxNumberOfLines As Integer, _
                           ByVal status As CheckResult.StatusType,
                           resultType As CheckResult.ReportResultType,
                           Optional ByVal screenshot As Bitmap = Nothing,
                           Optional ByVal ScreenshotSizePercent As Integer = 100) As Body
        Dim oBody As Body = Nothing
        ' A result needs both an element and a DataSet. If either is Nothing, the function returns
        ' Nothing and CreateReport leaves the result out of the document.
        If Not element Is Nothing AndAlso Not data Is Nothing Then
            oBody = New Body()
            ' The Header result type changes only which header and description styles are used. It
            ' has no status line of its own in the Select below.
            WriteElementHeader(oBody, element, Header, Desc, resultType = CheckResult.ReportResultType.Header)
            ' Status and result type together pick the status line. Error with Error gives
            ' "Error!", Error with Warning gives "Warning!", and Success with Error or Warning
            ' gives "No errors found!". The None type, and Header with any status, add no status
            ' text.
            Select Case status
                Case CheckResult.StatusType.Error
                    Select Case resultType
                        Case CheckResult.ReportResultType.Error
                            WriteError(oBody)
                        Case CheckResult.ReportResultType.Warning
                            WriteWarning(oBody)
                        Case CheckResult.ReportResultType.None
                            WriteNone(oBody)
                    End Select
                Case CheckResult.StatusType.Success
                    Select Case resultType
                        Case CheckResult.ReportResultType.Error, CheckResult.ReportResultType.Warning
                            WriteNoError(oBody)
                        Case CheckResult.ReportResultType.None
                            WriteNone(oBody)
                    End Select
            End Select
            ' Tables follow the header and status paragraphs. The screenshot size percentage is
            ' reused as the size for any Bitmap cells in those tables.
            WriteDataSet(doc, oBody, data, MaxNumberOfLines, ScreenshotSizePercent)
        End If
        Return oBody
    End Function

    Public Shared Sub WriteImage(doc As Document, body As Body, image As Bitmap, Optional ByVal handle As String = Nothing, Optional ByVal handleLnk As String = Nothing, Optional ByVal SizePercent As Integer = 100)
        If Not image Is Nothing Then
            Dim mainPart As MainDocumentPart = doc.MainDocumentPart
            ' Each call adds a new PNG image part to the main document part, even when the same
            ' bitmap was used before.
            Dim pngPart As ImagePart = mainPart.AddImagePart(ImagePartType.Png)
            Using imageStream = New System.IO.MemoryStream()
                image.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
                ' The stream is rewound after saving, because FeedData reads from the current
                ' position and would otherwise find nothing to copy.
                imageStream.Position = 0
                pngPart.FeedData(imageStream)
                imageStream.Close()
            End Using
            If Not handle Is Nothing Then
                Dim para As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
                para.Append(GetDefaultParagraphProperties(WordStyle_CBox_Standard))
                Dim textRun As Run = para.AppendChild(Of Run)(New Run())
                ' In VB a Nothing string compares equal to String.Empty. A missing handleLnk
                ' therefore takes the plain-text branch, for example "Handle: 2F4A". A non-empty
                ' link puts the handle text inside a hyperlink after the "Handle: " run.
                If handleLnk <> String.Empty Then
                    textRun.Append(New Text("Handle: "))
                    para.Append(GetHyperlink(doc, handleLnk, handle))
                Else
                    textRun.Append(New Text("Handle: " + handle))
                End If

            End If
            ' The width divided by the height gives the aspect ratio as a Double. AddImageToBody
            ' uses it to derive the height from a fixed width. For example, a 1000 by 500 bitmap
            ' gives a ratio of 2.0.
            AddImageToBody(doc, body, mainPart.GetIdOfPart(pngPart), image.Width / image.Height, handleLnk, SizePercent)

        End If
    End Sub


    ''' <summary>
    ''' Appends a paragraph that holds one inline DrawingML picture, which references an existing
    ''' image part by its relationship id. The picture's size is fixed in EMUs rather than taken
    ''' from the bitmap's pixels.
    ''' </summary>
    Private Shared Sub AddImageToBody(doc As Document, parentElement As OpenXmlElement, relationshipId As String, Optional ByVal ratio As Double = 1.0, Optional ByVal handleLnk As String = Nothing, Optional ByVal SizePercent As Integer = 100)
        ' Define the reference of the image.
        ' Fixen der Größe des Bildes im Dokument auf konstant, invertierung der Höhe
        Dim width As Integer = 2500000
        ' The base width of 2,500,000 EMU is about 2.73 inches, at 914,400 EMU per inch.
        Dim height As Integer
        If SizePercent > 0 Then
            ' For example, a SizePercent of 40 gives CInt(2500000 / 100 * 40) = 1,000,000 EMU. A
            ' value of zero or less keeps the full base width.
            width = CInt(width / 100 * SizePercent)
        End If
        ' The height follows from the width and the ratio. At 1,000,000 EMU wide, a ratio of 2.0
        ' gives a height of 500,000 EMU. A ratio of 0.5 gives 2,000,000 EMU, so tall images grow
        ' taller at the same width.
        height = CInt(width / ratio)

        ' The same width and height go into both the inline extent and the picture's transform
        ' extents, so the layout box and the drawn shape agree.
        Dim imageExtent As New DW.Extent() With {.Cx = width, .Cy = height}
        Dim imageEffectExtent As New DW.EffectExtent() With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L}
        ' Random GUID names keep each drawing's name distinct within the document.
        Dim imageDocProperties As New DW.DocProperties() With {.Id = 1UI, .Name = Guid.NewGuid().ToString()}
        Dim frameProperties As New DW.NonVisualGraphicFrameDrawingProperties(New A.GraphicFrameLocks() With {.NoChangeAspect = True})
        Dim imageExtents As New A.Extents() With {.Cx = width, .Cy = height}
        Dim imageOffset As New A.Offset() With {.X = 0L, .Y = 0L}
        Dim imageFillRectangle As New A.FillRectangle()
        Dim imageBlipExtension As New A.BlipExtension() With {.Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}"}
        Dim imageBlipExtensionList As New A.BlipExtensionList(imageBlipExtension)
        ' Embed links the blip to the image part added by the caller. Without a matching
        ' relationship id, the picture would show as missing.
        Dim imageBlip As New A.Blip(imageBlipExtensionList) With {.Embed = relationshipId, .CompressionState = A.BlipCompressionValues.Print}
        Dim imageStretch As New A.Stretch(imageFillRectangle)
        Dim imageBlipFill As New PIC.BlipFill(imageBlip, imageStretch)
        Dim imageAdjustValueList As New A.AdjustValueList()
        Dim imageGeometry As New A.PresetGeometry(imageAdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle}
        Dim imageTransform As New A.Transform2D(imageOffset, imageExtents)
        Dim imageShapeProperties As New PIC.ShapeProperties(imageTransform, imageGeometry)
        Dim imageDrawingProperties As New PIC.NonVisualDrawingProperties() With {.Id = 0UI, .Name = Guid.NewGuid().ToString()}
        Dim imagePictureDrawingProperties As New PIC.NonVisualPictureDrawingProperties()
        Dim imagePictureProperties As New PIC.NonVisualPictureProperties(imageDrawingProperties, imagePictureDrawingProperties)
        Dim imagePicture As New PIC.Picture(imagePictureProperties, imageBlipFill, imageShapeProperties)
        ' This URI is the standard DrawingML picture namespace. It tells readers that the graphic
        ' data holds a pic:Picture.
        Dim imageGraphicData As New A.GraphicData(imagePicture) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"}
        Dim imageGraphic As New A.Graphic(imageGraphicData)

        Dim imageInline As New DW.Inline(imageExtent, imageEffectExtent, imageDocProperties, frameProperties, imageGraphic) With {.DistanceFromTop = 0UI, _
                              .DistanceFromBottom = 0UI, _
                              .DistanceFromLeft = 0UI, _
                              .DistanceFromRight = 0UI}

        Dim imageDrawing As New DocumentFormat.OpenXml.Wordprocessing.Drawing(imageInline)
        ' The picture goes into its own new paragraph at the end of the parent. The parent can be
        ' a Body or a table cell.
        parentElement.AppendChild(Of Paragraph)(New Paragraph(New Run(imageDrawing)))
    End Sub

    Public Shared Sub WriteNoError(body As Body)
        If Not body Is Nothing Then
            Dim para As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
            para.Append(GetDefaultParagraphProperties(WordStyle_CBoxNoErrorText))
            Dim textRun As Run = para.AppendChild(Of Run)(New Run())
            Dim txt As Text = Nothing
            ' Language selection only checks whether the short code starts with "DE", ignoring
            ' case, for example "de" or "DE-AT". Every other code falls back to English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                txt = New Text("Keine Fehler gefunden!")
            Else
                txt = New Text("No errors found!")
            End If
            textRun.Append(txt)
        End If
    End Sub

    ''' <summary>
    ''' Writes the localized error line in the error style. Like the warning and no-error variants,
    ''' it does nothing when body is Nothing.
    ''' </summary>
    Public Shared Sub WriteError(body As Body)
        If Not body Is Nothing Then
            Dim para As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
            para.Append(GetDefaultParagraphProperties(WordStyle_CBoxErrorText))
            Dim textRun As Run = para.AppendChild(Of Run)(New Run())
            Dim txt As Text = Nothing
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                txt = New Text("Fehler!")
            Else
                txt = New Text("Error!")
            End If
            textRun.Append(txt)
        End If
    End Sub

    Public Shared Sub WriteWarning(body As Body)
        If Not body Is Nothing Then
            Dim para As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
            para.Append(GetDefaultParagraphProperties(WordStyle_CBoxWarningText))
            Dim textRun As Run = para.AppendChild(Of Run)(New Run())
            Dim txt As Text = Nothing
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                txt = New Text("Warnung!")
            Else
                txt = New Text("Warning!")
            End If
            textRun.Append(txt)
        End If
    End Sub

    ''' <summary>
    ''' Writes nothing
    ''' </summary>
    ''' <param name="body"></param>
    ''' <remarks></remarks>
    Public Shared Sub WriteNone(body As Body)
        ' Write nothing
    End Sub

    ''' <summary>
    ''' Each table of the DataSet becomes one Word table, appended to the result Body in the
    ''' DataSet's table order.
    ''' </summary>
    Public Shared Sub WriteDataSet(doc As Document, body As Body, dataSet As DataSet, MaxNumberOfLines As Integer, ScreenshotSizePercent As Integer)
        ' The null-conditional chain yields Nothing for a missing DataSet or Tables. VB treats
        ' that comparison as not true, so the loop is skipped.
        If dataSet?.Tables?.Count > 0 Then
            For Each sourceTable As DataTable In dataSet.Tables
                ' Get DataTables and append to body (so for not to doc)
                Dim docTable As Table = GetTable(doc, sourceTable, MaxNumberOfLines, BorderValues.Single, 8UI, ScreenshotSizePercent)
                ' GetTable returns Nothing for tables without rows, so empty tables leave no trace
                ' in the report.
                If Not docTable Is Nothing Then
                    body.Append(docTable)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creataes a table from Datatable. Adds Description text as Table Header with text font style defined by DescriptionTextType. DescriptionTextType can be:
    ''' TextType.Error, TextType.Warning, TextType.Ok or TextType.Description
    ''' </summary>
    ''' <param name="table"></param>
    ''' <param name="borderStyle"></param>
    ''' <param name="borderSize"></param>
    ''' <param name="Description"></param>
    ''' <param name="DescriptionTextType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTable(doc As Document, table As DataTable, MaxNumerOfLines As Integer, Optional ByVal borderStyle As BorderValues = BorderValues.Single, Optional ByVal borderSize As UInt32 = 8UI, Optional ImageSizePercent As Integer = 100) As Table
        Dim wordTable As Table = Nothing
        ' A Nothing table or one with zero rows produces no Word table, not even a header row.
        If Not table Is Nothing AndAlso table.Rows.Count > 0 Then

            ' Create table in document
            wordTable = New Table()
            'Assign the table-properties
            Dim tblProp As TableProperties = New TableProperties()
            Dim tblBrd As TableBorders = New TableBorders()
            tblBrd.TopBorder = New TopBorder()
            tblBrd.TopBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            ' Border sizes are in eighths of a point, so the default of 8 draws 1-point lines.
            tblBrd.TopBorder.Size = borderSize
            tblBrd.BottomBorder = New BottomBorder()
            tblBrd.BottomBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            tblBrd.BottomBorder.Size = borderSize
            tblBrd.LeftBorder = New LeftBorder()
            tblBrd.LeftBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            tblBrd.LeftBorder.Size = borderSize
            tblBrd.RightBorder = New RightBorder()
            tblBrd.RightBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            tblBrd.RightBorder.Size = borderSize
            tblBrd.InsideHorizontalBorder = New InsideHorizontalBorder()
            tblBrd.InsideHorizontalBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            tblBrd.InsideHorizontalBorder.Size = borderSize
            tblBrd.InsideVerticalBorder = New InsideVerticalBorder()
            tblBrd.InsideVerticalBorder.Val = New EnumValue(Of BorderValues)(borderStyle)
            tblBrd.InsideVerticalBorder.Size = borderSize
            ' All six borders, both outer and inner, get the same style and width, which gives a
            ' full grid.
            tblProp.TableBorders = tblBrd
            'Apply property on the table
            wordTable.AppendChild(Of TableProperties)(tblProp)

            ' Global List of Columns to check lnk_ with datacolumns
            ' List contains DataColumnNames in lower format
            Dim columnNameList As List(Of String)

            ' Add header row to table
            ' Create a row
            Dim tr As New TableRow()
            For Each dc As DataColumn In table.Columns
                ' Columns whose names start with lnk_, in any case, are hidden. They only supply
                ' link targets for the visible column of the same name.
                If Not dc.ColumnName.ToLower.StartsWith("lnk_") Then
                    'Create a cell
                    Dim tc1 As New TableCell()
                    'Add a paragraph with a run and a text
                    Dim p = tc1.AppendChild(Of Paragraph)(New Paragraph())
                    Dim headerProperties = GetDefaultParagraphProperties(WordStyle_CBoxTableHeader)
                    headerProperties.Append(New Justification() With {.Val = JustificationValues.Center})
                    p.Append(headerProperties)
                    Dim cellRun = p.AppendChild(Of Run)(New Run())
                    ' The column caption is preferred as the header text. The column name is used
                    ' only when the caption is empty.
                    If dc.Caption = String.Empty Then
                        cellRun.Append(New Text(dc.ColumnName))
                    Else
                        cellRun.Append(New Text(dc.Caption))
                    End If

                    'Add the cell to the row
                    tr.Append(tc1)
                End If
            Next
            wordTable.Append(tr)
            'Creating a List containing all columnnames, with lower caps as original does not matter
            columnNameList = New List(Of String)()
            For Each dc As DataColumn In table.Columns
                ' Names are stored in lower case so that the lnk_ partner lookup below works
                ' whatever the case of the original name.
                columnNameList.Add(dc.ColumnName.ToLower)
            Next
            Dim row As Integer = 0
            For Each dr As DataRow In table.Rows
                row += 1
                ' Create a row
                Dim tr2 As New TableRow()
                ' With MaxNumerOfLines = 3 and 10 rows, rows 1 to 3 are written normally. Row 4
                ' becomes one merged cell reading "and 7 more", from 10 - 4 + 1, and the loop then
                ' stops. A limit of zero or less writes every row.
                If row > MaxNumerOfLines AndAlso MaxNumerOfLines > 0 Then
                    Dim tc2 As TableCell = New TableCell()
                    tc2.TableCellProperties = New TableCellProperties()
                    ' Span first cell to whole table
                    tc2.TableCellProperties.HorizontalMerge = New HorizontalMerge()
                    ' Restart opens a horizontal merge. The continuation cells appended below join
                    ' this cell into one cell across the row.
                    tc2.TableCellProperties.HorizontalMerge.Val = MergedCellValues.Restart
                    ' Create a paragraph in empty cell
                    Dim p = tc2.AppendChild(Of Paragraph)(New Paragraph)
                    Dim cellRun = p.AppendChild(Of Run)(New Run())
                    Dim txt As String = ""
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        txt = "und " & (table.Rows.Count - row + 1).ToString & " weitere"
                    Else
                        txt = "and " & (table.Rows.Count - row + 1).ToString & " more"
                    End If
                    cellRun.Append(New Text(txt))
                    tr2.Append(tc2)
                    ' Add blanks to end of this row
                    For iword = 1 To tr.Elements(Of TableCell)().Count() - 1
                        ' One continuation cell per header cell after the first, so the merged row
                        ' spans the shown columns. Each gets the empty paragraph a cell must
                        ' contain, and cell properties that continue the merge started by tc2
                        ' rather than restarting it.
                        Dim tcsub = New TableCell(New Paragraph())
                        tcsub.TableCellProperties = New TableCellProperties()
                        ' Continue the merged cell
                        tcsub.TableCellProperties.HorizontalMerge = New HorizontalMerge()
                        tcsub.TableCellProperties.HorizontalMerge.Val = MergedCellValues.Continue
                        tr2.Append(tcsub)
                    Next
                Else
                    ' Fill rows normally
                    For Each dc As DataColumn In table.Columns

                        If Not dc.ColumnName.ToLower.StartsWith("lnk_") Then

                            ' Problem, wenn Dataset als Tabelle bei doppelten Spaltennamen zusätzlich noch alle Datentypes den Spaltennamen zugeordnet hat, kann ein Datarow latebinding nicht auf diesen Namen aufgelöst werden
                            ' Beim ersten vorkommen wird dann der zugewiesene Datentype zurückgegeben und alle späteren vorkommnisse enthalten nur noch Strings, da die Bindung im ersten Fall gelöst wird!

                            ' Iterating over columns and filling cells 
                            'Create a cell
                            Dim tc1 As New TableCell()
                            'Add a paragraph with a run and a text
                            Dim p = tc1.AppendChild(Of Paragraph)(New Paragraph())
                            Dim cellRun = p.AppendChild(Of Run)(New Run())
                            ' Bitmap columns are written as pictures; every other type is written
                            ' as text. A cell value of Nothing or DBNull leaves the cell with only
                            ' its empty run. No picture is made without a Document to hold the
                            ' image part.
                            If dc.DataType Is GetType(System.Drawing.Bitmap) Then
                                If Not dr.Item(dc.ColumnName) Is Nothing AndAlso Not doc Is Nothing Then
                                    If Not IsDBNull(dr.Item(dc.ColumnName)) Then
                                        Dim loImage As Bitmap = CType(dr.Item(dc.ColumnName), Bitmap)
                                        '  Add image here
                                        Dim mainPart As MainDocumentPart = doc.MainDocumentPart
                                        ' Each picture cell adds its own PNG part. A table with
                                        ' many image rows therefore grows the package by one part
                                        ' per picture.
                                        Dim pngPart As ImagePart = mainPart.AddImagePart(ImagePartType.Png)
                                        Using imageStream = New System.IO.MemoryStream()
                                            loImage.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
                                            imageStream.Position = 0
                                            pngPart.FeedData(imageStream)
                                            imageStream.Close()
                                        End Using
                                        ' The picture is appended to the cell, after the cell's
                                        ' existing empty paragraph. It is sized with the
                                        ' percentage passed in as ImageSizePercent.
                                        AddImageToBody(doc, tc1, mainPart.GetIdOfPart(pngPart), loImage.Width / loImage.Height, Nothing, ImageSizePercent)
                                    End If
                                End If
                            Else
                                ' Test if column has an corresponding hyperlink column
                                Dim lnkColumnName As String
                                ' For a column named "Drawing", the partner column is
                                ' "lnk_drawing". This matches the lower-cased names collected in
                                ' columnNameList.
                                lnkColumnName = "lnk_" & dc.ColumnName.ToLower
                                ' Nur Lnk. hinzufügen, falls der nicht Leer ist!
                                If columnNameList.Contains(lnkColumnName) AndAlso dr.Item(lnkColumnName).ToString <> String.Empty Then
                                    ' The hyperlink goes straight into the paragraph, beside the
                                    ' empty run. The visible text is the column value and the
                                    ' target is the partner value.
                                    p.Append(GetHyperlink(doc, dr.Item(lnkColumnName).ToString, dr.Item(dc.ColumnName).ToString))
                                Else
                                    cellRun.Append(New Text(dr.Item(dc.ColumnName).ToString))
                                End If
                            End If
                            'Add the cell to the row
                            tr2.Append(tc1)
                        End If
                    Next
                End If 'END of Row if
                ' The merged summary row is appended before the loop exits, so it is always the
                ' last row of a truncated table.
                wordTable.Append(tr2)
                ' Do not add over StatusChangeTreshhold
                If row > MaxNumerOfLines AndAlso MaxNumerOfLines > 0 Then
                    Exit For
                End If
            Next
        End If ' END of if table is nothing If
        ' Return table
        GetTable = wordTable
    End Function
#End Region

    Public Shared Sub WriteElementHeader(body As Body, element As CBoxBase, Header As String, Desc As String, isReportHeader As Boolean)
        If Not body Is Nothing AndAlso Not element Is Nothing Then
            Dim oHeader As String = ""
            ' A blank or whitespace header or description falls back to values taken from the
            ' element. Trim is applied before the emptiness check, so whitespace-only text counts
            ' as blank.
            If Not String.IsNullOrEmpty(Header) Then oHeader = Header.Trim()
            Dim oDesc As String = ""
            If Not String.IsNullOrEmpty(Desc) Then oDesc = Desc.Trim()

            If String.IsNullOrEmpty(oHeader) Then
                ' For example, item "Check1" with function "Lines" gives "Check1 - Lines". When
                ' the two names are equal, only the item name is used.
                oHeader = element.AcScriptItemName + If(element.AcScriptItemName <> element.UserDef_FunctionName, " - " + element.UserDef_FunctionName, "")
            End If
            If String.IsNullOrEmpty(oDesc) Then
                oDesc = element.UserDef_FunctionDescription
            End If
            WriteElementHeader(body, oHeader, oDesc, isReportHeader)
        End If


    End Sub

    ''' <summary>
    ''' Writes a header paragraph, optionally followed by a description paragraph. Report headers
    ''' and group headers each use their own pair of styles.
    ''' </summary>
    Public Shared Sub WriteElementHeader(body As Body, header As String, description As String, isReportHeader As Boolean)
        If Not body Is Nothing Then

            Dim stylename As String
            If isReportHeader Then
                stylename = WordStyle_CBox_ReportHeader
            Else
                stylename = WordStyle_CBoxGruppeHeader
            End If

            ' Create paragraph and run header
            Dim para As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
            para.Append(GetDefaultParagraphProperties(stylename))
            Dim headerRun As Run = para.AppendChild(Of Run)(New Run())
            Dim txt_header As Text = New Text(header)
            headerRun.Append(txt_header)
            ' append description text (if not already in default style)
            ' if description similar to header does not write it
            If description <> String.Empty AndAlso description.Trim <> "-" AndAlso Not header.ToUpper.Contains(description.ToUpper) Then
                Dim descriptionstylename As String
                If isReportHeader Then
                    descriptionstylename = WordStyle_CBox_ReportHeaderDescription
                Else
                    descriptionstylename = WordStyle_CBox_HeaderDescription
                End If

                Dim txt_desc As Text = New Text(description)
                Dim paragraph_desc As Paragraph = body.AppendChild(Of Paragraph)(New Paragraph())
                paragraph_desc.Append(GetDefaultParagraphProperties(descriptionstylename))
                Dim run_desc As Run = paragraph_desc.AppendChild(Of Run)(New Run())
                run_desc.Append(txt_desc)
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends fresh run properties to the run, so the run should not already contain a
    ''' RunProperties element.
    ''' </summary>
    Public Shared Sub SetRunProperties(run As Run, Optional ByVal fontSize As Integer = 24, Optional ByVal isBold As Boolean = False, Optional ByVal font As String = "Arial")
        Dim runProps As RunProperties = CreateRunProperties(fontSize, isBold, font)
        run.Append(runProps)
    End Sub

    Public Shared Function CreateRunProperties(Optional ByVal fontSize As Integer = 24, Optional ByVal isBold As Boolean = False, Optional ByVal font As String = "Arial") As RunProperties
        Dim runProps As New RunProperties()
        runProps.Append(New RunFonts() With {.Ascii = font})
        runProps.Append(New Bold() With {.Val = isBold})
        ' The OOXML font size is in half-points, so the default of 24 gives 12 pt. Only the ASCII
        ' font slot is set.
        runProps.Append(New FontSize() With {.Val = New StringValue(fontSize.ToString())})
        CreateRunProperties = runProps
    End Function

    Public Shared Function IsStyleIdInDocument(doc As WordprocessingDocument, styleid As String) As Boolean
        Dim docStyles As Styles = doc.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim styleCount As Integer = docStyles.Elements(Of Style)().Count()
        If styleCount = 0 Then
            Return False
        Else
            ' The match requires the exact, case-sensitive style id and a paragraph-type style. A
            ' character or table style with the same id does not count.
            Dim foundStyle As Style = docStyles.Elements(Of Style)().Where(Function(st) String.Equals(CStr(st.StyleId), styleid) AndAlso st.Type.Value = StyleValues.Paragraph).FirstOrDefault()
            If foundStyle Is Nothing Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Shared Function GetDefaultParagraphProperties(Optional ByVal styleName As String = Nothing) As ParagraphProperties
        Dim paraProperties As New ParagraphProperties()
        ' KeepNext holds the paragraph on the same page as the following one, which keeps a header
        ' with its table. KeepLines prevents the paragraph itself from breaking across pages.
        paraProperties.Append(New KeepNext())
        paraProperties.Append(New KeepLines())
        ' A Nothing style name compares equal to String.Empty in VB, so it yields properties
        ' without a style reference.
        If styleName <> String.Empty Then
            paraProperties.ParagraphStyleId = New ParagraphStyleId() With {.Val = styleName}
        End If
        Return paraProperties
    End Function

    Public Shared Function GetHyperlink(doc As Document, uri As String, displayText As String) As Hyperlink
        Dim link As New Hyperlink()
        ' An empty uri returns a bare Hyperlink with no run and no relationship. The display text
        ' is then not written.
        If uri <> String.Empty Then
            Dim linkUri As System.Uri = Nothing
            Dim relationship As ReferenceRelationship = Nothing
            If Not uri.ToLower.StartsWith("http://") AndAlso Not uri.ToLower.StartsWith("https://") AndAlso Not uri.ToLower.StartsWith("file://") Then
                uri = "http://" & uri
            End If
            linkUri = New System.Uri(uri)
            ' The link target is stored as an external relationship of the main part. The
            ' hyperlink refers to it through the relationship id assigned below.
            relationship = doc.MainDocumentPart.AddHyperlinkRelationship(linkUri, True)
            Dim linkRunProperties As New RunProperties(New RunStyle() With {.Val = "Hyperlink"}, _
                                                       New Underline() With {.Val = UnderlineValues.Single}, _
                                                       New DocumentFormat.OpenXml.Wordprocessing.Color() With {.ThemeColor = ThemeColorValues.Hyperlink})
            ' The run gets the Hyperlink character style plus an explicit single underline and the
            ' theme's hyperlink colour. Links therefore look like links even if the template lacks
            ' that style.
            Dim linkRun As New Run(New Text(displayText))
            linkRun.RunProperties = linkRunProperties
            link.AppendChild(Of Run)(linkRun)
            ' History marks the link for the visited-links history, as Word does for links it
            ' inserts itself.
            link.History = OnOffValue.FromBoolean(True)
            link.Id = relationship.Id
        End If
        GetHyperlink = link
    End Function
End Class
