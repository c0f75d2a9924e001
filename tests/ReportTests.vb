Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' The report list, ContainsErrors and the overrides on WriteDoc are shared statics, so this class
''' must share the serial collection.
''' </summary>
<Collection("CBox")>
Public Class ReportTests
    Implements IDisposable

    ''' <summary>
    ''' The template is looked up next to the assembly that holds WriteDoc, so ReportTemplate.docx
    ''' must be copied beside it.
    ''' </summary>
    Private ReadOnly template As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(WriteDoc).Assembly.Location), "ReportTemplate.docx")
    ''' <summary>
    ''' The name "Line" and description "Draws a line" of this module are the texts expected in the
    ''' headers written for its results.
    ''' </summary>
    Private ReadOnly element As New AcScriptObjects_Line

    ''' <summary>
    ''' xUnit disposes the class instance after each test. Clearing the list and the overrides here
    ''' stops a failed test from leaking results into the next one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CBoxBase.ClearReportElements()
        WriteDoc.resetOverrides()
    End Sub

    ''' <summary>A table with a linked Name column, a picture column and one row per name.</summary>
    Private Shared Function Data(ParamArray names() As String) As DataSet
        Dim table As New DataTable("Found")
        table.Columns.Add("Name")
        table.Columns.Add("lnk_Name")
        table.Columns.Add("Pic", GetType(Bitmap))
        For Each name As String In names
            ' An empty name gets an empty link, so its row shows no hyperlink. Every row gets a
            ' 4x2 bitmap.
            table.Rows.Add(name, If(name = "", "", "example.com/" & name), New Bitmap(4, 2))
        Next
        Dim ds As New DataSet
        ds.Tables.Add(table)
        Return ds
    End Function

    Private Shared Function Texts(e As DocumentFormat.OpenXml.OpenXmlElement) As List(Of String)
        ' Each paragraph's InnerText in document order, so table cells and headers come out as one
        ' flat list.
        Return e.Descendants(Of Paragraph).Select(Function(p) p.InnerText).ToList()
    End Function

    <Fact>
    Public Sub CreateReport_WritesAPartPerResultAndEmptiesTheList()
        Dim report As String = IO.Path.Combine(NewFolder(), "report.docx")
        ' Five rows with a limit of 3, plus a 40x30 screenshot tagged with handle "1A" and its
        ' link. The Boolean True together with the Error type is what marks this result as an
        ' error.
        WriteDoc.AddElement(element, True, CheckResult.ReportResultType.Error, Data("A", "B", "C", "D", "E"), "Check A", "Doors without number", 3,
                            New Bitmap(40, 30), "1A", "example.com/1A")
        WriteDoc.AddElement(element, CheckResult.StatusType.Success, CheckResult.ReportResultType.Error, Data("F"), "Check B", "Walls", 10)
        ' A call with no module is not stored, which is why the count just below is 2.
        WriteDoc.AddElement(Nothing, True, CheckResult.ReportResultType.Error, Data("G"), "Dropped", "", 10)
        Assert.Equal(2, CBoxBase.ReportElements.Count)
        Assert.True(WriteDoc.ContainsErrors)
        ' Disabling screenshot creation lets CreateReport run without capturing a CAD view. The
        ' reset flag is checked below: all three overrides must be False afterwards.
        WriteDoc.Overrides_ScreenshotCreationDisable = True
        WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite = True
        WriteDoc.Overrides_ResetOverridesAfterReport = True
        Try
            ' The assertions after this call read the saved file, so they rely on it existing even
            ' when that exception is caught.
            WriteDoc.CreateReport(template, report)
        Catch ex As ComponentModel.Win32Exception
            ' Mono can't hand the saved report to a viewer.
        End Try
        ' CreateReport consumes the list: it becomes Nothing (not an empty list), and
        ' ContainsErrors goes back to False.
        Assert.Null(CBoxBase.ReportElements)
        Assert.False(WriteDoc.ContainsErrors)
        Assert.False(WriteDoc.Overrides_ScreenshotCreationDisable)
        Assert.False(WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite)
        Assert.False(WriteDoc.Overrides_ResetOverridesAfterReport)
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(report, False)
            Dim main As MainDocumentPart = doc.MainDocumentPart
            Dim text As List(Of String) = Texts(main.Document)
            ' Comparing with the body's paragraphs shows every paragraph sits in the body.
            Assert.Equal(text, Texts(main.Document.Body))
            ' Each result starts with its title and description, then a German status text,
            ' because LOCALE is DEU.
            Assert.Equal({"Check A", "Doors without number", "Fehler!"}, text.Take(3))
            ' With 5 rows and a limit of 3, three rows are written and a summary row reads "und 2
            ' weitere".
            Assert.Contains("und 2 weitere", text)
            Assert.Contains("Handle: 1A", text)
            ' A Success status writes the no-error text even though the result type is Error.
            Assert.Equal({"Check B", "Walls", "Keine Fehler gefunden!"}, text.SkipWhile(Function(t) t <> "Check B").Take(3))
            ' Five images: three row pictures within the limit, the screenshot of Check A, and the
            ' one row picture of Check B.
            Assert.Equal(5, main.ImageParts.Count)
            Assert.Equal({"http://example.com/A", "http://example.com/B", "http://example.com/C", "http://example.com/1A", "http://example.com/F"},
                         main.HyperlinkRelationships.Select(Function(r) r.Uri.ToString))
        End Using
    End Sub

    <Fact>
    Public Sub ContainsErrors_CountsErrorsButNotWarnings()
        ' A Warning-type result with True, and an Error-type result with False, both leave
        ' ContainsErrors False. Only True with Error sets it.
        WriteDoc.AddElement(element, True, CheckResult.ReportResultType.Warning, Data("A"), "", "", 0)
        WriteDoc.AddElement(element, False, CheckResult.ReportResultType.Error, Data("A"), "", "", 0)
        Assert.False(WriteDoc.ContainsErrors)
        WriteDoc.AddElement(element, True, CheckResult.ReportResultType.Error, Data("A"), "", "", 0)
        Assert.True(WriteDoc.ContainsErrors)
        WriteDoc.Overrides_ScreenshotCreationDisable = True
        WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite = True
        WriteDoc.resetOverrides()
        Assert.False(WriteDoc.Overrides_ScreenshotCreationDisable Or WriteDoc.Overrides_ScreenshotBackgroundColor_DoOverwrite)
    End Sub

    ''' <summary>Runs act on a copy of the template, in memory.</summary>
    Private Sub WithDocument(act As Action(Of WordprocessingDocument))
        ' A copy in an expandable MemoryStream lets WordprocessingDocument open it for editing
        ' without changing the template file.
        Using stream As New IO.MemoryStream
            Dim bytes() As Byte = IO.File.ReadAllBytes(template)
            stream.Write(bytes, 0, bytes.Length)
            Using doc As WordprocessingDocument = WordprocessingDocument.Open(stream, True)
                act(doc)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WriteCheckResult_WritesHeaderStatusAndTables()
        WithDocument(
            Sub(doc)
                Dim main As Document = doc.MainDocumentPart.Document
                ' The status is Error but the report type is Warning. The status line "Warnung!"
                ' follows the report type, and the header text comes from the module.
                Dim result As New CheckResult(Nothing, "", "", 0, Nothing, element, CheckResult.StatusType.Error, "", Data("A"), "", CheckResult.ReportResultType.Warning)
                Dim body As Body = WriteDoc.WriteCheckResult(main, result)
                ' lnk_Name is hidden, so only the Name and Pic headers appear. The picture cell
                ' and one further paragraph have no text.
                Assert.Equal({"Line", "Draws a line", "Warnung!", "Name", "Pic", "A", "", ""}, Texts(body))
                Assert.Equal("CBoxGruppeHeader", body.Descendants(Of ParagraphStyleId).First().Val.Value)
                ' The Header type writes the title in CBoxReportHeader style. Neither its "-"
                ' description nor a status line appears.
                Dim header As Body = WriteDoc.WriteCheckResult(main, element, Data("A"), "Report", "-", 0, CheckResult.StatusType.Error, CheckResult.ReportResultType.Header)
                Assert.Equal({"Report", "Name", "Pic", "A", "", ""}, Texts(header))
                Assert.Equal("CBoxReportHeader", header.Descendants(Of ParagraphStyleId).First().Val.Value)
                Assert.Equal("Keine Fehler gefunden!", Texts(WriteDoc.WriteCheckResult(main, element, Data("A"), "H", "", 0, CheckResult.StatusType.Success, CheckResult.ReportResultType.Warning))(2))
                ' The None type writes no status line, so the third paragraph is already the table
                ' header "Name". Index 1 holds the empty description.
                Assert.Equal("Name", Texts(WriteDoc.WriteCheckResult(main, element, Data("A"), "H", "", 0, CheckResult.StatusType.Error, CheckResult.ReportResultType.None))(2))
                ' Without data, no body is built and the result is Nothing.
                Assert.Null(WriteDoc.WriteCheckResult(main, element, Nothing, "H", "", 0, CheckResult.StatusType.Error, CheckResult.ReportResultType.Error))
            End Sub)
    End Sub

    <Fact>
    Public Sub GetTable_HidesLinkColumnsLinksCellsAndCutsRowsPastTheLimit()
        WithDocument(
            Sub(doc)
                Dim main As Document = doc.MainDocumentPart.Document
                ' Limit 2 over four rows, where the second row has an empty name and so no link.
                Dim table As Table = WriteDoc.GetTable(main, Data("A", "", "C", "D").Tables(0), 2)
                Dim rows = table.Elements(Of TableRow).ToList()
                ' The header row joins Name and Pic. Two data rows follow, then a summary row for
                ' the two rows that were cut.
                Assert.Equal({"NamePic", "A", "", "und 2 weitere"}, rows.Select(Function(r) r.InnerText))
                Assert.Equal(2, rows(0).Elements(Of TableCell).Count)
                Assert.Single(rows(1).Descendants(Of Hyperlink))
                ' The row without a link still carries its picture.
                Assert.Empty(rows(2).Descendants(Of Hyperlink))
                Assert.Single(rows(2).Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing))
                ' The summary row's last cell continues a horizontal merge, so the summary text
                ' spans the columns.
                Assert.Equal(MergedCellValues.Continue, rows(3).Elements(Of TableCell).Last().TableCellProperties.HorizontalMerge.Val.Value)
                ' Limit 0 cuts nothing: one header row plus three data rows gives 4 rows.
                Assert.Equal(4, WriteDoc.GetTable(main, Data("A", "B", "C").Tables(0), 0).Elements(Of TableRow).Count)
                ' A table with no rows gives Nothing instead of an empty table.
                Assert.Null(WriteDoc.GetTable(main, Data().Tables(0), 2))
            End Sub)
    End Sub

    <Fact>
    Public Sub ReportParts_WriteStyledParagraphsLinksAndImages()
        WithDocument(
            Sub(doc)
                Dim main As Document = doc.MainDocumentPart.Document
                ' The lookup is case-sensitive and only finds style ids defined in the template,
                ' and "Hyperlink" is not one of them.
                Assert.True(WriteDoc.IsStyleIdInDocument(doc, "CBoxErrorText"))
                Assert.False(WriteDoc.IsStyleIdInDocument(doc, "cboxerrortext"))
                Assert.False(WriteDoc.IsStyleIdInDocument(doc, "Hyperlink"))
                Dim body As New Body
                ' With False, the module overload writes the name in CBoxGruppeHeader style plus a
                ' description paragraph. The string overload with True writes only the title, in
                ' CBoxReportHeader style.
                WriteDoc.WriteElementHeader(body, element, "", "", False)
                WriteDoc.WriteElementHeader(body, "Same header", "same", True)
                WriteDoc.WriteError(body)
                WriteDoc.WriteWarning(body)
                WriteDoc.WriteNoError(body)
                WriteDoc.WriteNone(body)
                WriteDoc.WriteImage(main, body, New Bitmap(20, 10), "2B")
                WriteDoc.WriteDataSet(main, body, Data("A"), 0, 50)
                ' WriteNone adds no paragraph, since nothing appears between the no-error text and
                ' the handle line.
                Assert.Equal({"Line", "Draws a line", "Same header", "Fehler!", "Warnung!", "Keine Fehler gefunden!", "Handle: 2B", "", "Name", "Pic", "A", "", ""}, Texts(body))
                Assert.Equal({"CBoxGruppeHeader", "CBoxHeaderDescription", "CBoxReportHeader", "CBoxErrorText", "CBoxWarningText", "CBoxNoErrorText", "CBoxStandard"},
                             body.Elements(Of Paragraph).Take(7).Select(Function(p) p.ParagraphProperties.ParagraphStyleId.Val.Value))
                Dim extents = body.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Extent).ToList()
                ' A 20x10 image keeps its 2:1 aspect ratio in the extent.
                Assert.Equal({2500000L, 1250000L}, {extents(0).Cx.Value, extents(0).Cy.Value})
                Assert.Equal(1250000L, extents(1).Cx.Value)

                Dim link As Hyperlink = WriteDoc.GetHyperlink(main, "example.com/x", "x")
                Assert.Equal("x", link.InnerText)
                Assert.Equal("http://example.com/x", doc.MainDocumentPart.HyperlinkRelationships.Single(Function(r) r.Id = link.Id.Value).Uri.ToString)
                ' An empty URL gives a hyperlink without a relationship id.
                Assert.Null(WriteDoc.GetHyperlink(main, "", "x").Id)

                Dim props As RunProperties = WriteDoc.CreateRunProperties(30, True, "Courier")
                ' The font size is stored as the string "30".
                Assert.Equal({"Courier", "True", "30"}, {props.RunFonts.Ascii.Value, props.Bold.Val.Value.ToString, props.FontSize.Val.Value})
                Dim run As New Run
                WriteDoc.SetRunProperties(run)
                ' SetRunProperties with no arguments applies font size "24".
                Assert.Equal("24", run.GetFirstChild(Of RunProperties).FontSize.Val.Value)
                Assert.Null(WriteDoc.GetDefaultParagraphProperties().ParagraphStyleId)
                ' Without a style the properties carry no style id. With one, KeepNext is also
                ' set.
                Assert.NotNull(WriteDoc.GetDefaultParagraphProperties("X").KeepNext)
            End Sub)
    End Sub

End Class
