Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Example

    ''' <summary>A small CBox module, as a module defines it: it sets up a drawing and reports what it did.</summary>
    Public Class ExampleModule
        Inherits CBoxBase

        ' Plain getters: CBoxBase reads these while it is constructed, before a subclass's fields are set.
        Public Overrides ReadOnly Property AcScriptItemName As String
            Get
                Return "Example"
            End Get
        End Property
        Public Overrides ReadOnly Property AcScriptItemDescription As String
            Get
                Return "Layer, blocks and linetype from the template"
            End Get
        End Property
        Public Overrides ReadOnly Property AcScriptItemGroupName As String
            Get
                Return "CAD-General"
            End Get
        End Property
        Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function initAssembly(ByVal Path As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Runs the whole job in one transaction: it creates or finds the layer, inserts each block
        ''' into model space on that layer, lists the attributes each insert got and imports the
        ''' linetype. Then it commits, prints every row and hands the table to the report writer. It
        ''' returns True whatever the rows hold.
        ''' </summary>
        Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
            Dim db As Database = AcadDoc.Database
            ' Collects one row per step, item text and result text; the same table is printed and
            ' then put into the report.
            Dim done As New DataTable("Done")
            done.Columns.Add("Item")
            done.Columns.Add("Result")
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim layerId As ObjectId = CBoxToolsCAD.createLayer(tr, db, "Doors", False)
                done.Rows.Add("Layer Doors", layerId.ToString)
                ' Model space is looked up by its name in the block table; getBlockDef gives
                ' Nothing when that name is missing.
                Dim space As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(tr, db, BlockTableRecord.ModelSpace, OpenMode.ForRead)
                For Each block As String In {"Door", "Tree"}
                    ' Each block goes at (10, 5, 0), turned by π/2 radians (90 degrees) and scaled
                    ' by 2 on every axis.
                    Dim refId As ObjectId = CBoxToolsCAD.insertBlockRef(block, space, New Point3d(10, 5, 0), Math.PI / 2, New Scale3d(2),
                                                                        layerId, True, True, db, tr)
                    ' The row is written before the validity check, so a block that could not be
                    ' inserted still gets a line, showing the null id.
                    done.Rows.Add("Block " & block, refId.ToString)
                    If refId.IsValid Then
                        ' Only read here: the loop lists the attributes the insert attached to the
                        ' new reference, with the position each one got.
                        For Each attId As ObjectId In CType(tr.GetObject(refId, OpenMode.ForRead), BlockReference).AttributeCollection
                            Dim att As AttributeReference = CType(tr.GetObject(attId, OpenMode.ForRead), AttributeReference)
                            done.Rows.Add("  Attribute " & att.Tag, att.Position.ToString)
                        Next
                    End If
                Next
                Dim linetypeId As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate("DASHED", "LinetypeTableId", db, tr,
                                                                                     TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
                done.Rows.Add("Linetype DASHED", linetypeId.ToString)
                ' Commit comes after every step, and the rows are printed only after it.
                tr.Commit()
            End Using
            ' {0,-22} pads the item text to 22 characters, left-aligned, so the results line up in
            ' one column.
            For Each row As DataRow In done.Rows
                Console.WriteLine("{0,-22} {1}", row(0), row(1))
            Next
            Dim data As New DataSet
            data.Tables.Add(done)
            WriteDoc.AddElement(Me, False, CheckResult.ReportResultType.Error, data, "", "", 20)
            Return True
        End Function
    End Class

    Module Program
        ''' <summary>Arguments: drawing, template drawing, block folder, report; each defaults to the example data.</summary>
        Function Main(args As String()) As Integer
            Dim here As String = AppDomain.CurrentDomain.BaseDirectory
            ' Takes argument i when the caller gave it, made absolute against the current
            ' directory, else the fallback; with no arguments the drawing is data/drawing.dwg
            ' beside the program.
            Dim arg = Function(i As Integer, fallback As String) If(args.Length > i, IO.Path.GetFullPath(args(i)), fallback)
            Dim drawing As String = arg(0, IO.Path.Combine(here, "data", "drawing.dwg"))
            ' Set on the shared tool class before executeFunction, which calls that class for the
            ' layer, the blocks and the linetype.
            CBoxToolsCAD.Settings_TemplateDrawing = arg(1, IO.Path.Combine(here, "data", "template.dwt"))
            CBoxToolsCAD.Settings_PathsToBlocks = arg(2, IO.Path.Combine(here, "data", "blocks"))
            Dim report As String = arg(3, IO.Path.Combine(IO.Path.GetTempPath(), "CBoxExampleReport.docx"))

            Dim doc As Document = Application.DocumentManager.Open(drawing)
            Dim cboxModule As New ExampleModule
            ' An inactive module ends the run with exit code 1 before executeFunction is called.
            If Not cboxModule.IsActivated(GetType(ExampleModule).Assembly) Then
                Console.WriteLine("Module not activated.")
                Return 1
            End If
            ' The module's result is not checked; the report is written either way.
            cboxModule.executeFunction(doc)
            Try
                WriteDoc.CreateReport(IO.Path.Combine(here, "ReportTemplate.docx"), report)
            Catch ex As ComponentModel.Win32Exception
                ' Mono can't hand the saved report to a viewer; the report is written already.
            End Try
            Console.WriteLine("Report: " & report)
            Return 0
        End Function
    End Module

End Namespace
