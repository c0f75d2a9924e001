Imports System.Collections.Specialized
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox.TORTERIOTools

''' <summary>
''' Sharing the "CBox" collection keeps the tests of that collection from running in parallel while
''' these change the static CBoxToolsCAD settings and redirect Console.Out.
''' </summary>
<Collection("CBox")>
Public Class CadTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run once per test, because xUnit creates a new instance for each test, so
    ''' every test gets the folder from its own NewFolder call.
    ''' </summary>
    Private ReadOnly dir As String = NewFolder()
    Private ReadOnly template As String
    Private ReadOnly db As Database

    ''' <summary>
    ''' The template holds Doors (color 3) and Walls (color 5), and the Door block with NUMBER at
    ''' (1,0,0) and WIDTH at (0,1,0). It also has an xref, an overlay and an anonymous block, plus a
    ''' Doors group. The open drawing has its own Walls with color 1, a locked Old layer and Window,
    ''' so tests can tell the drawing's records from the template's.
    ''' </summary>
    Public Sub New()
        template = WriteDrawing(dir, "template.dwt", "LAYER|Doors|3", "LAYER|Walls|5", "LTYPE|DASHED", "STYLE|Notes", "DIMSTYLE|ISO-25",
                                "BLOCK|Door", "ATTDEF|Door|NUMBER|1,0,0", "ATTDEF|Door|WIDTH|0,1,0",
                                "BLOCK|Site|XREF", "BLOCK|Plan|OVERLAY", "BLOCK|*U1", "DICT|GroupDictionaryId|Doors")
        db = Application.DocumentManager.Open(WriteDrawing(dir, "drawing.dwg", "LAYER|Walls|1", "LAYER|Old|7|LOCKED", "BLOCK|Window")).Database
        ' With an empty block path list, lookups see only the template and the open drawing until
        ' a test adds folders.
        CBoxToolsCAD.Settings_TemplateDrawing = template
        CBoxToolsCAD.Settings_PathsToBlocks = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Resets the active document and both settings, static state that would otherwise leak
        ' into the next test of the collection.
        Application.DocumentManager.MdiActiveDocument = Nothing
        CBoxToolsCAD.Settings_TemplateDrawing = ""
        CBoxToolsCAD.Settings_PathsToBlocks = ""
    End Sub

    ''' <summary>What the code wrote to the command line while act ran.</summary>
    Private Shared Function CommandLine(act As Action) As String
        ' Console.Out is process-wide, so the old writer is restored in the Finally block even
        ' when act throws, and the text is read only afterwards.
        Dim before As IO.TextWriter = Console.Out
        Dim text As New IO.StringWriter
        Console.SetOut(text)
        Try
            act()
        Finally
            Console.SetOut(before)
        End Try
        Return text.ToString
    End Function

    Private Function Layer(tr As Transaction, id As ObjectId) As LayerTableRecord
        Return CType(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord)
    End Function

    <Fact>
    Public Sub FindBlockByName_AnswersWhereTheBlockIs()
        Dim source As String = WriteDrawing(dir, "source.dwg", "BLOCK|Lamp")
        Dim bench As String = WriteDrawing(dir, "Bench.dwg")
        Dim tree As String = WriteDrawing(dir, "lib/trees/Tree.DWG")
        CBoxToolsCAD.Settings_PathsToBlocks = dir & "; " & IO.Path.Combine(dir, "lib") & "..."
        ' Results have the form file;block. A block in the open drawing has an empty file part, a
        ' drawing found as a file has an empty block part, and "" means not found. A trailing
        ' "..." on lib lets "Trees/Tree" match lib/trees/Tree.DWG despite the different case.
        Assert.Equal(";Window", CBoxToolsCAD.findBlockByName("Window", True, True))
        Assert.Equal(bench & ";", CBoxToolsCAD.findBlockByName(bench, True, True))
        Assert.Equal(source & ";Lamp", CBoxToolsCAD.findBlockByName("Lamp", True, True, source))
        ' "Door.dwg" loses its extension and is found as a block of the template.
        Assert.Equal(template & ";Door", CBoxToolsCAD.findBlockByName("Door.dwg", True, True))
        Assert.Equal(tree & ";", CBoxToolsCAD.findBlockByName("Trees/Tree", True, True))
        Assert.Equal("", CBoxToolsCAD.findBlockByName("Nowhere", True, True))
    End Sub

    <Fact>
    Public Sub FindBlockByName_KeepsTheOrderOfSourcesAndSearchesSubfoldersOnlyWithDots()
        WriteDrawing(dir, "lib/sub/Door.DWG")
        CBoxToolsCAD.Settings_PathsToBlocks = IO.Path.Combine(dir, "lib")
        ' Without "..." the lib entry is not searched below its own level, so sub/Door.DWG stays
        ' unseen and the answer is "". The leading "," in the next setting does not stop lib from
        ' being searched.
        Assert.Equal("", CBoxToolsCAD.findBlockByName("Door", False, True))
        CBoxToolsCAD.Settings_PathsToBlocks = "," & IO.Path.Combine(dir, "lib") & "..."
        ' With the first flag True, the template's Door is returned ahead of the file under lib;
        ' with it False, the file is returned.
        Assert.Equal(template & ";Door", CBoxToolsCAD.findBlockByName("Door", True, True))
        Assert.Equal(IO.Path.Combine(dir, "lib", "sub", "Door.DWG") & ";", CBoxToolsCAD.findBlockByName("Door", False, True))
        ' The template's xref, overlay and anonymous blocks are not returned, although the
        ' template holds them.
        Assert.Equal("", CBoxToolsCAD.findBlockByName("Site", True, False))
        Assert.Equal("", CBoxToolsCAD.findBlockByName("Plan", True, False))
        Assert.Equal("", CBoxToolsCAD.findBlockByName("*U1", True, False))
    End Sub

    <Fact>
    Public Sub InsertBlockRef_ImportsTheDefinitionAndPlacesItsAttributes()
        WriteDrawing(dir, "blocks/trees/Tree.DWG", "ATTDEF|*Model_Space|SPECIES|0,2,0")
        CBoxToolsCAD.Settings_PathsToBlocks = dir & "; " & IO.Path.Combine(dir, "blocks") & "..."
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(tr, db, BlockTableRecord.ModelSpace, OpenMode.ForRead)
            Dim walls As ObjectId = CBoxToolsCAD.createLayer(tr, db, "Walls", False)
            ' Door is not in the drawing, so its definition comes from the template. NUMBER at
            ' (1,0,0) scaled by 2 gives (2,0), turned by π/2 gives (0,2), and moved to (10,5)
            ' gives (10,7). WIDTH at (0,1,0) gives (0,2), then (-2,0), then (8,5).
            Dim doorId As ObjectId = CBoxToolsCAD.insertBlockRef("Door", space, New Point3d(10, 5, 0), Math.PI / 2, New Scale3d(2), walls, True, False, db, tr)
            Dim door As BlockReference = CType(tr.GetObject(doorId, OpenMode.ForRead), BlockReference)
            Assert.Equal(walls, door.LayerId)
            Assert.Equal(2.0, door.ScaleFactors.X)
            Dim atts = door.AttributeCollection.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), AttributeReference)).ToList()
            Assert.Equal({"NUMBER", "WIDTH"}, atts.Select(Function(a) a.Tag))
            Assert.Equal(10.0, atts(0).Position.X, 9)
            Assert.Equal(7.0, atts(0).Position.Y, 9)
            Assert.Equal(8.0, atts(1).Position.X, 9)

            ' Tree is reachable only through the blocks entry with "...". The ObjectId overload
            ' with ObjectId.Null as the layer puts the reference on the current layer.
            Dim treeDef As ObjectId = CBoxToolsCAD.getBlockDefByBlockName("Tree", False, True, db, tr)
            Dim treeId As ObjectId = CBoxToolsCAD.insertBlockRef(treeDef, space, New Point3d(0, 0, 0), 0, New Scale3d(1), ObjectId.Null, db, tr)
            Dim tree As BlockReference = CType(tr.GetObject(treeId, OpenMode.ForRead), BlockReference)
            Assert.Equal(db.Clayer, tree.LayerId)
            Assert.Equal(1, tree.AttributeCollection.Count)
            ' Model space ends with two references, Door and Tree.
            Assert.Equal(2, space.Cast(Of ObjectId).Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetBlockDefByBlockName_TakesAFileAndReportsWhatIsNotFound()
        Dim file As String = WriteDrawing(dir, "Bench.dwg", "ATTDEF|*Model_Space|SEAT|1,1,0")
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(tr, db, BlockTableRecord.ModelSpace, OpenMode.ForRead)
            ' Given a file path, the definition is named after the file, Bench. SEAT at (1,1,0)
            ' lands at (11,6), since there is no rotation and the scale is 1.
            Dim ref As BlockReference = CType(tr.GetObject(CBoxToolsCAD.insertBlockRef(file, space, New Point3d(10, 5, 0), 0, New Scale3d(1), ObjectId.Null, False, False, db, tr), OpenMode.ForRead), BlockReference)
            Dim bench As BlockTableRecord = CType(tr.GetObject(ref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
            Assert.Equal("Bench", bench.Name)
            Dim seat As AttributeReference = CType(tr.GetObject(ref.AttributeCollection.Cast(Of ObjectId).Single, OpenMode.ForRead), AttributeReference)
            Assert.Equal(11.0, seat.Position.X, 9)
            Assert.Equal(6.0, seat.Position.Y, 9)
            ' Rewriting Bench.dwg with a second attribute does not refresh the loaded definition.
            ' Both the path and the name lookup return the existing one, which still has one
            ' entity.
            WriteDrawing(dir, "Bench.dwg", "ATTDEF|*Model_Space|SEAT|1,1,0", "ATTDEF|*Model_Space|BACK|0,2,0")
            Assert.Equal(bench.ObjectId, CBoxToolsCAD.getBlockDefByBlockName(file, False, False, db, tr))
            Assert.Single(bench.Cast(Of ObjectId))
            Assert.Equal(bench.ObjectId, CBoxToolsCAD.getBlockDefByBlockName("Bench", False, False, db, tr))
            Dim result As ObjectId = ObjectId.Null
            ' With both flags False, Door, which exists only in the template, is not found and the
            ' result is invalid.
            Dim said As String = CommandLine(Sub() result = CBoxToolsCAD.getBlockDefByBlockName("Door", False, False, db, tr))
            Assert.False(result.IsValid)
            said &= CommandLine(Sub() CBoxToolsCAD.insertBlockRef("Nowhere", bench, New Point3d(0, 0, 0), 0, New Scale3d(1), ObjectId.Null, True, True, db, tr))
            ' The captured text collects all three calls. An empty name is reported as a
            ' CriticalError; "Blockdefinition not found" also appears among the messages.
            said &= CommandLine(Sub() CBoxToolsCAD.getBlockDefByBlockName("", True, True, db, tr))
            Assert.Contains("Blockdefinition not found", said)
            Assert.Contains("CriticalError: No blockname defined.", said)
        End Using
    End Sub

    <Fact>
    Public Sub FindInTemplate_LooksNamesUpInTheTemplate()
        ' The lookup trims the name and ignores case, so " doors " matches Doors. Each lookup
        ' checks only its own table, so the text style Notes is not found as a layer.
        Assert.True(CBoxToolsCAD.findLayerByNameInTemplate(" doors "))
        Assert.True(CBoxToolsCAD.findLinetypeByNameInTemplate("DASHED"))
        Assert.True(CBoxToolsCAD.findTextstyleByNameInTemplate("Notes"))
        Assert.True(CBoxToolsCAD.findDimstyleByNameInTemplate("ISO-25"))
        Assert.False(CBoxToolsCAD.findLayerByNameInTemplate("Notes"))
        ' The result's text is "0" when the name is absent, as the next test shows.
        Assert.NotEqual("0", CBoxToolsCAD.TemplateDrawingInfo.findBlockNameInTemplate(template, "Door").ToString)
    End Sub

    <Fact>
    Public Sub TemplateCache_IsReadAgainWhenTheFileChangesAndSkipsSpecialBlocks()
        Assert.True(CBoxToolsCAD.findLayerByNameInTemplate("Doors"))
        ' Site (xref), Plan (overlay), *U1 (anonymous) and model space all answer "0", although
        ' the template holds them.
        For Each skipped As String In {"Site", "Plan", "*U1", BlockTableRecord.ModelSpace}
            Assert.Equal("0", CBoxToolsCAD.TemplateDrawingInfo.findBlockNameInTemplate(template, skipped).ToString)
        Next
        ' After the rewrite only Stairs exists. Moving the write time a minute ahead makes the
        ' timestamp differ from the one at the first read, and the next lookups then see the new
        ' content.
        IO.File.WriteAllLines(template, {"LAYER|Stairs|2"})
        IO.File.SetLastWriteTime(template, Date.Now.AddMinutes(1))
        Assert.True(CBoxToolsCAD.findLayerByNameInTemplate("Stairs"))
        Assert.False(CBoxToolsCAD.findLayerByNameInTemplate("Doors"))
        Dim other As String = WriteDrawing(dir, "other.txt", "LAYER|Stairs|2")
        ' other.txt holds Stairs as well, yet it answers "0".
        Assert.Equal("0", CBoxToolsCAD.TemplateDrawingInfo.findLayerNameInTemplate(other, "Stairs").ToString)
    End Sub

    <Fact>
    Public Sub ImportSymbTable_CopiesMissingRecordsIntoTheDrawing()
        Dim source As String = WriteDrawing(dir, "source.dwg", "STYLE|Labels")
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' The table is named by its Database property name, matched here in lower case as
            ' "linetypetableid". The returned id is the drawing's new DASHED record.
            Dim dashed As ObjectId = CBoxToolsCAD.importSymbTableFromTemplate("DASHED", "linetypetableid", db, tr, TORTERIOMessaging.MsgTypes.Error)
            Assert.Equal(dashed, CType(tr.GetObject(db.LinetypeTableId, OpenMode.ForRead), SymbolTable)("DASHED"))
            Assert.True(CType(tr.GetObject(db.TextStyleTableId, OpenMode.ForRead), SymbolTable).Has("Notes") = False)
            ' transferObjectFromTemplateDWG takes the record's type name instead and returns True;
            ' the copied Notes is then visible through tr.
            Assert.True(CBoxToolsCAD.transferObjectFromTemplateDWG("Notes", GetType(TextStyleTableRecord).Name, db, TORTERIOMessaging.MsgTypes.Error))
            Assert.True(CType(tr.GetObject(db.TextStyleTableId, OpenMode.ForRead), SymbolTable).Has("Notes"))
            ' Same import, but from a given drawing file: Labels comes from source.dwg, not from
            ' the template.
            Dim labels As ObjectId = CBoxToolsCAD.importSymbTableFromDWG("Labels", source, "TextStyleTableId", db, tr, TORTERIOMessaging.MsgTypes.Error)
            Assert.Equal(labels, CType(tr.GetObject(db.TextStyleTableId, OpenMode.ForRead), SymbolTable)("Labels"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportSymbTable_KeepsAnExistingRecord()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim walls As ObjectId = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), SymbolTable)("Walls")
            ' Walls already exists in the drawing, so its id is returned and the transfer reports
            ' True. Its color stays 1, the drawing's value, not the template's 5.
            Assert.Equal(walls, CBoxToolsCAD.importSymbTableFromTemplate("Walls", "LayerTableId", db, tr, TORTERIOMessaging.MsgTypes.Error))
            Assert.True(CBoxToolsCAD.transferObjectFromTemplateDWG("Walls", GetType(LayerTableRecord).Name, db, TORTERIOMessaging.MsgTypes.Error))
            Assert.Equal(walls, CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), SymbolTable)("Walls"))
            Assert.Equal(1S, Layer(tr, walls).Color.ColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ImportSymbTable_ReportsEachMissingParameterOrFile()
        Dim missing As String = IO.Path.Combine(dir, "missing.dwg")
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim results As New List(Of Object)
            ' Each failing call returns an invalid ObjectId (results 0 to 3 and 6) or False
            ' (results 4 and 5). Its message goes to the command line, prefixed with the name of
            ' the MsgTypes value passed, such as CriticalError for the missing database.
            Dim said As String = CommandLine(
                Sub()
                    results.Add(CBoxToolsCAD.importSymbTableFromTemplate("", "LayerTableId", db, tr, TORTERIOMessaging.MsgTypes.Error))
                    results.Add(CBoxToolsCAD.importSymbTableFromTemplate("X", "", db, tr, TORTERIOMessaging.MsgTypes.Error))
                    results.Add(CBoxToolsCAD.importSymbTableFromTemplate("X", "LayerTableId", Nothing, tr, TORTERIOMessaging.MsgTypes.CriticalError))
                    results.Add(CBoxToolsCAD.importSymbTableFromDWG("X", missing, "LayerTableId", db, tr, TORTERIOMessaging.MsgTypes.Error))
                    results.Add(CBoxToolsCAD.transferObjectFromTemplateDWG("Nope", GetType(LayerTableRecord).Name, db, TORTERIOMessaging.MsgTypes.Error))
                    results.Add(CBoxToolsCAD.transferObjectFromTemplateDWG("Doors", GetType(LayerTableRecord).Name, db, TORTERIOMessaging.MsgTypes.Error, missing))
                    results.Add(CBoxToolsCAD.importDictionaryFromTemplate("GroupDictionaryId", "", db, tr, TORTERIOMessaging.MsgTypes.Error))
                End Sub)
            Assert.All(results.Take(4).Concat(results.Skip(6)), Sub(r) Assert.False(CType(r, ObjectId).IsValid))
            Assert.Equal({False, False}, results.Skip(4).Take(2))
            Assert.Contains("Error: Name not specified", said)
            Assert.Contains("Error: ObjectID for Symboltable is not specified", said)
            Assert.Contains("CriticalError: DestinationDB is not specified", said)
            Assert.Contains("File '" & missing & "' does not exist", said)
            ' Nope is not in the template. Doors is, but the source file given for it does not
            ' exist.
            Assert.Contains("<Name> does not exist", said)
            Assert.Contains("Quelldatei nicht zugreifbar ('" & missing & "')", said)
            Assert.Contains("Error: DictionaryItemKey not specified", said)
        End Using
    End Sub

    <Fact>
    Public Sub ImportDictionaryFromTemplate_CopiesTheItem()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' The key matches regardless of case. "doors" copies the template's entry under its
            ' own key, Doors, and "DOORS" later returns that same item instead of adding a second
            ' entry.
            Dim item As ObjectId = CBoxToolsCAD.importDictionaryFromTemplate("GroupDictionaryId", "doors", db, tr, TORTERIOMessaging.MsgTypes.Error)
            Dim groups As DBDictionary = CType(tr.GetObject(db.GroupDictionaryId, OpenMode.ForRead), DBDictionary)
            Assert.Equal({"Doors"}, groups.Cast(Of DBDictionaryEntry).Select(Function(e) e.Key))
            Assert.Equal(item, groups.Cast(Of DBDictionaryEntry).Single().Value)
            Assert.Equal(item, CBoxToolsCAD.importDictionaryFromTemplate("GroupDictionaryId", "DOORS", db, tr, TORTERIOMessaging.MsgTypes.Error))
        End Using
    End Sub

    <Fact>
    Public Sub CreateLayer_TakesTheDrawingsThenTheTemplatesThenANewLayer()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' Lookup order: the drawing's Walls (color 1) is used rather than the template's
            ' (color 5). Doors comes from the template with color 3, and Fresh is created with
            ' color 7.
            Assert.Equal(1S, Layer(tr, CBoxToolsCAD.createLayer(tr, db, "Walls", False)).Color.ColorIndex)
            Assert.Equal(3S, Layer(tr, CBoxToolsCAD.createLayer(tr, db, "Doors", False)).Color.ColorIndex)
            Dim fresh As LayerTableRecord = Layer(tr, CBoxToolsCAD.createLayer(tr, db, "Fresh", False))
            Assert.Equal("Fresh", fresh.Name)
            Assert.Equal(7S, fresh.Color.ColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub CreateLayer_ReportsEveryBadArgument()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ids As New List(Of ObjectId)
            Dim said As String = CommandLine(
                Sub()
                    ' Only this call passes True. Its failure on the invalid name "a*b" is the
                    ' message checked with the CriticalError prefix and eInvalidInput; the missing
                    ' transaction is checked with the Error prefix.
                    ids.Add(CBoxToolsCAD.createLayer(tr, db, "a*b", True))
                    ids.Add(CBoxToolsCAD.createLayer(Nothing, db, "X", False))
                    ids.Add(CBoxToolsCAD.createLayer(tr, Nothing, "X", False))
                    ids.Add(CBoxToolsCAD.createLayer(tr, db, "", False))
                End Sub)
            Assert.All(ids, Sub(id) Assert.False(id.IsValid))
            Assert.Contains("CriticalError: Fehler bei Erstellung eines Layers aufgetreten (eInvalidInput", said)
            Assert.Contains("Error: Fehler bei Erstellung eines Layers aufgetreten, keine Transaction angegeben", said)
            Assert.Contains("keine Acad-Database angegeben", said)
            Assert.Contains("keine Layername angegeben", said)
        End Using
    End Sub

    <Fact>
    Public Sub UnLockAndReLockLayers_RestoreOnlyTheLockedOnes()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' unLockLayers returns the names of the layers it unlocked, here only Old.
            ' reLockLayers locks just those again, so Walls, which was never locked, stays
            ' unlocked.
            Dim locked As StringCollection = CBoxToolsCAD.unLockLayers(db, tr)
            Assert.Equal({"Old"}, locked.Cast(Of String))
            Dim table As SymbolTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), SymbolTable)
            Assert.False(Layer(tr, table("Old")).IsLocked)
            CBoxToolsCAD.reLockLayers(db, tr, locked)
            Assert.True(Layer(tr, table("Old")).IsLocked)
            Assert.False(Layer(tr, table("Walls")).IsLocked)
        End Using
    End Sub

End Class
