' Finds, imports and inserts CAD symbol records for the active BricsCAD drawing, and supplies
' property-grid converters and editors for CAD settings. Block lookups walk a fixed chain of
' sources, stopping at the first hit: the destination drawing, an explicit drawing file, a source
' or template drawing, then the folders in Settings_PathsToBlocks. Template contents are checked
' through the nested TemplateDrawingInfo cache, which holds one template's record names and is
' rebuilt when the file name or its last write time changes. Missing records are copied in with
' WblockCloneObjects or Database.Insert, and the import* helpers look in the destination first so
' existing records are returned rather than copied again. Failures inside the lookup and import
' helpers are mostly caught, reported through MessageAdd2 and turned into ObjectId.Null, False or
' an empty string, with German text when CBoxBase.LanguageCodeShort starts with "DE".
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Bricscad.Windows
Imports Bricscad.EditorInput

''' <summary>
''' Holds only Shared members and nested types, so callers use it without an instance. The two
''' Settings properties below are the only state of the outer class and are shared by every caller.
''' </summary>
Public Class CBoxToolsCAD

#Region "CAD"

    ''' <summary>
    ''' Full path of the template drawing consulted by every template lookup and import here.
    ''' TemplateDrawingInfo.isInCache accepts it only when it ends in .DWG or .DWT and the file
    ''' exists; otherwise template searches report not found, and transferObjectFromTemplateDWG logs
    ''' that the source is not accessible unless a different source file is passed.
    ''' </summary>
    Public Shared Property Settings_TemplateDrawing As String = ""
    ''' <summary>
    ''' Folder list for block files, with entries separated by ";" or ",". An entry ending in "..."
    ''' is searched including all subfolders, e.g. "Lib1, Lib2..." searches Lib1 at top level only
    ''' and Lib2 recursively. Blank entries and folders that do not exist are skipped.
    ''' </summary>
    Public Shared Property Settings_PathsToBlocks As String = ""

    ''' <summary>
    ''' Locates a block by name without importing it and encodes where it was found as "file;block":
    ''' ";Door" means present in the active drawing, "Door.dwg;" a whole drawing file to use as the
    ''' block, and "Template.dwt;Door" a named block inside that drawing. Sources are tried in the
    ''' order below and the first hit wins, so a block already in the active drawing shadows
    ''' template and folder copies. The source and template steps look names up in the
    ''' TemplateDrawingInfo cache instead of opening the drawing each time.
    ''' </summary>
    Public Shared Function findBlockByName(ByVal BlockName As String, ByVal searchInTemplateFile As Boolean, ByVal searchInBlockPaths As Boolean, Optional ByVal DWgSourceFileName As String = "") As String
        'returns Filename (incl Path) für Auslesen der Blocks am FileSystem (an Funktion ReadDwgCopyBlockDef() übergeben)
        '... liefert ""    ... wenn nicht gefunden
        '... liefert ";Name" ... wenn bereits in currentDWG vorhanden
        Dim retBlockFullName As String = ""

        ' Lookups by name use the trimmed BLName, while the explicit-file step below tests
        ' BlockName exactly as passed. A name that is blank after trimming skips every step and
        ' returns an empty string.
        Dim BLName As String = BlockName.Trim
        If BLName.Length > 0 Then
            ' Drops a trailing .DWG in any letter case but keeps folder parts, e.g. "Sub\Door.dwg"
            ' becomes "Sub\Door"; the folder part is removed only later, in the block paths step.
            If BLName.ToUpper.EndsWith(".DWG") Then
                BLName = Left(BLName, BLName.Length - 4)
            End If

            'try finding blockdef in actual drawing
            If retBlockFullName = "" Then
                ' Private transaction on the active document's database. It only reads, so it is
                ' disposed in Finally without Commit. With no active document this step finds
                ' nothing and the search moves on.
                Dim trAct As Transaction = Nothing
                Try
                    Dim AcadDoc = Application.DocumentManager.MdiActiveDocument
                    If AcadDoc IsNot Nothing Then
                        Dim acadDb = AcadDoc.Database
                        trAct = acadDb.TransactionManager.StartOpenCloseTransaction

                        ' A non-Nothing record from getBlockDef counts as present. Any exception
                        ' in this step is swallowed by the empty Catch, so the search continues
                        ' with the next source instead of failing.
                        Dim blckDef As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(trAct, acadDb, BLName, OpenMode.ForRead)
                        If blckDef IsNot Nothing Then
                            retBlockFullName = ";" & BLName
                        End If
                    End If
                Catch ex As Exception
                Finally
                    If trAct IsNot Nothing Then
                        trAct.Dispose()
                        trAct = Nothing
                    End If
                End Try
            End If

            'try finding filename incl path of blockname
            If retBlockFullName = "" Then
                ' then is the Full FileName including Path
                If My.Computer.FileSystem.FileExists(BlockName) Then
                    ' BlockName is used verbatim here, so an existing path such as
                    ' "Blocks\Door.dwg" yields "Blocks\Door.dwg;" with an empty block part,
                    ' meaning the whole file is the block.
                    retBlockFullName = BlockName & ";"
                End If
            End If

            'try finding dwgfile containing the blockname
            If retBlockFullName = "" Then
                ' find in Source Drawing and import and insert
                If Not String.IsNullOrEmpty(DWgSourceFileName.Trim) Then
                    ' findBlockNameInTemplate returns a new, default Handle when the file cannot
                    ' be cached or the name is absent, and the comparison with "0" treats that
                    ' default as not found. Passing a drawing other than Settings_TemplateDrawing
                    ' makes the single shared cache reload for that file, and the next template
                    ' lookup reloads the template again.
                    If CBoxToolsCAD.TemplateDrawingInfo.findBlockNameInTemplate(DWgSourceFileName, BLName).ToString <> "0" Then
                        retBlockFullName = DWgSourceFileName & ";" & BLName
                    End If
                End If
            End If

            'try finding blockname in specified by templatefile
            If retBlockFullName = "" AndAlso
               searchInTemplateFile = True Then
                ' find in TemplateFile and import and insert
                If CBoxToolsCAD.TemplateDrawingInfo.findBlockNameInTemplate(Settings_TemplateDrawing, BLName).ToString <> "0" Then
                    ' Same cached check against the configured template; the result names the
                    ' template file and the block inside it, separated by ";".
                    retBlockFullName = Settings_TemplateDrawing & ";" & BLName
                End If
            End If

            'try finding dwgfile containing the blockname in blockpaths
            If retBlockFullName = "" AndAlso
               searchInBlockPaths = True Then
                'or is in one of the base paths to buildingblocks (Settings.Attribute)
                Dim BlockPaths_rgx As String = Settings_PathsToBlocks.Trim
                If BlockPaths_rgx.Length > 0 Then
                    ' Commas become semicolons so both separators split the list. Example:
                    ' "A;B...,C" gives "A", "B..." and "C", each trimmed in the loop.
                    Dim BlockPaths_rgx_Parts() As String = Settings_PathsToBlocks.Replace(",", ";").Split(";"c)

                    ' Directories are tried in list order, and the first one holding a matching
                    ' file ends the loop.
                    For Each strDirectory As String In BlockPaths_rgx_Parts
                        Dim searchDirectory_rg As String = strDirectory.Trim
                        Dim searchopt As Microsoft.VisualBasic.FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly
                        ' A trailing "..." switches to a recursive search and is cut off, so
                        ' "Lib..." searches Lib and every folder below it.
                        If searchDirectory_rg.EndsWith("...") Then
                            searchopt = FileIO.SearchOption.SearchAllSubDirectories
                            searchDirectory_rg = Left(searchDirectory_rg, searchDirectory_rg.Length - 3)
                        End If

                        If searchDirectory_rg.Trim.Length > 0 AndAlso
                           My.Computer.FileSystem.DirectoryExists(searchDirectory_rg.Trim) Then
                            ' Only the last path segment is searched as a file name, e.g.
                            ' "Sub/Door" or "Sub\Door" becomes "Door". BLName keeps this reduced
                            ' value for the remaining directories too.
                            If BLName.Replace("\", "/").Contains("/") Then
                                'in the case of blockname contains subdirectories then get only the block name
                                BLName = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BLName.Replace("\", "/"), -1, "/")
                            End If
                            ' Looks for "<name>.DWG" in this folder, and in its subfolders when
                            ' recursive; if several files match, the first in the returned
                            ' collection is used.
                            Dim blockFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) =
                                                            My.Computer.FileSystem.GetFiles(searchDirectory_rg, searchopt, BLName & ".DWG")
                            If blockFiles IsNot Nothing AndAlso
                               blockFiles.Count > 0 Then
                                ' A folder hit is encoded like an explicit file: path, then ";"
                                ' with an empty block part, so the whole drawing stands for the
                                ' block.
                                retBlockFullName = blockFiles.Item(0) & ";"
                                Exit For
                            End If
                        End If
                    Next

                End If
            End If

        End If

        Return retBlockFullName

    End Function

    ''' <summary>
    ''' Findet Blocknamen in Vorlagendatei (TemplateDrawing) vorhanden, wenn nötig von dort in AktDWG importieren und ObjectID liefern.
    ''' </summary>
    ''' <param name="BlockName">der Name des Blocks, falls mit ".DWG" dahinter dann wird dies als Quelldatei angenommen</param>
    ''' <param name="searchInTemplateFile">suche auch in Blocks der Vorlagendatei (TemplateDrawing)</param>
    ''' <param name="searchInBlockPaths">suche jeweils in Blockverzeichnissen (Settings.Attribute)</param>
    ''' <param name="AcadDocDB">da wird nämlich hinein importiert</param>
    ''' <param name="TrAct">Transaction innerhalb der der Datensatz aktualisert werden soll.</param>
    ''' <returns>ObjectID der gefundenen/importierten Blockdefinition.</returns>
    ''' <remarks></remarks>
    Public Shared Function getBlockDefByBlockName(ByVal BlockName As String,
                                                  ByVal searchInTemplateFile As Boolean,
                                                  ByVal searchInBlockPaths As Boolean,
                                                  ByVal AcadDocDB As Database,
                                                  ByVal TrAct As Transaction) As ObjectId
        ' Every step below runs only while retObjectId is still not valid, so the first source
        ' that yields an id wins and later sources are never opened. ObjectId.Null is returned
        ' when all of them fail.
        Dim retObjectId As ObjectId = ObjectId.Null

        If Not String.IsNullOrEmpty(BlockName) Then
            Dim BLName As String = BlockName.Trim
            If BLName.ToUpper.EndsWith(".DWG") Then
                ' For a file-style name both the extension and the folder are removed, e.g.
                ' "Lib\Sub\Door.dwg" gives "Door", which becomes the block name used in the
                ' destination. BlockName itself keeps the full path for the explicit-file step.
                BLName = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Left(BLName, BLName.Length - 4).Replace("\", "/"), -1, "/")
            End If

            'try finding blockdef in actual drawing
            If Not retObjectId.IsValid Then
                Try
                    Dim AcadDoc = Application.DocumentManager.MdiActiveDocument
                    ' The active document only gates this step; the lookup itself runs in the
                    ' caller's TrAct against AcadDocDB. Exceptions here are dropped silently and
                    ' the next source is tried.
                    If AcadDoc IsNot Nothing Then
                        Dim blckDef As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDocDB, BLName, OpenMode.ForRead)
                        If blckDef IsNot Nothing Then
                            retObjectId = blckDef.ObjectId
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            'try finding filename incl path of blockname
            If Not retObjectId.IsValid Then
                ' then is the Full FileName including Path
                If My.Computer.FileSystem.FileExists(BlockName) Then
                    ' Side database built without a default drawing and without a document; it
                    ' holds the block file only long enough for Insert.
                    Dim sdb As New Database(False, True)
                    Try
                        'read the dwg into the side database
                        sdb.ReadDwgFile(BlockName, System.IO.FileShare.None, True, "")

                        ' Database.Insert turns the model space of the side database into a block
                        ' definition named BLName in AcadDocDB and returns its id. It runs only
                        ' after the lookup above found no block of that name.
                        retObjectId = AcadDocDB.Insert(BLName, sdb, False)
                    Catch ex As Exception
                        ' A read or insert failure is logged as an error and leaves retObjectId
                        ' invalid, so the template and path steps still get their turn.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & BlockName & "')",
                                                          ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    Finally
                        If sdb IsNot Nothing Then
                            ' The Finally block releases the side database on success and failure
                            ' alike: CloseInput(True) closes the drawing file, then Dispose frees
                            ' the database.
                            sdb.CloseInput(True)
                            sdb.Dispose()
                            sdb = Nothing
                        End If
                    End Try
                End If
            End If

            'find in TemplateFile and import and insert
            If Not retObjectId.IsValid AndAlso
              searchInTemplateFile = True Then
                ' The cached handle check avoids opening the template when it does not hold the
                ' block. The table is addressed as "BlockTableID", which getSymbTableID resolves
                ' case-insensitively to Database.BlockTableId.
                If CBoxToolsCAD.TemplateDrawingInfo.findBlockNameInTemplate(Settings_TemplateDrawing, BLName).ToString <> "0" Then
                    retObjectId = importSymbTableFromTemplate(BLName, "BlockTableID",
                                                              AcadDocDB, TrAct, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
                End If
            End If

            'try finding dwgfile containing the blockname in blockpaths
            If Not retObjectId.IsValid AndAlso
              searchInBlockPaths = True Then
                'or is in one of the base paths to buildingblocks (Settings.Attribute)
                Dim BlockPaths_rgx As String = Settings_PathsToBlocks.Trim
                If BlockPaths_rgx.Length > 0 Then
                    ' Same splitting and "..." rules as in findBlockByName: commas and semicolons
                    ' both separate entries, and a trailing "..." means recursive.
                    Dim BlockPaths_rgx_Parts() As String = Settings_PathsToBlocks.Replace(",", ";").Split(";"c)

                    For Each strDirectory As String In BlockPaths_rgx_Parts
                        Dim searchDirectory_rg As String = strDirectory.Trim
                        Dim searchopt As Microsoft.VisualBasic.FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly
                        If searchDirectory_rg.EndsWith("...") Then
                            searchopt = FileIO.SearchOption.SearchAllSubDirectories
                            searchDirectory_rg = Left(searchDirectory_rg, searchDirectory_rg.Length - 3)
                        End If

                        If searchDirectory_rg.Trim.Length > 0 AndAlso
                           My.Computer.FileSystem.DirectoryExists(searchDirectory_rg.Trim) Then
                            ' Only the last path segment is used as the file name; BLName keeps
                            ' that reduced value afterwards, so it is also the name given to the
                            ' inserted definition.
                            If BLName.Replace("\", "/").Contains("/") Then
                                'in the case of blockname contains subdirectories then get only the block name
                                BLName = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BLName.Replace("\", "/"), -1, "/")
                            End If
                            Dim blockFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) =
                                    My.Computer.FileSystem.GetFiles(searchDirectory_rg, searchopt, BLName & ".DWG")
                            If blockFiles IsNot Nothing AndAlso
                               blockFiles.Count > 0 Then

                                ' The first matching file is read into a side database and
                                ' inserted as BLName, exactly as in the explicit-file step above.
                                Dim sdb As New Database(False, True)
                                Try
                                    'read the dwg into the side database
                                    sdb.ReadDwgFile(blockFiles.Item(0), System.IO.FileShare.None, True, "")

                                    retObjectId = AcadDocDB.Insert(BLName, sdb, False)
                                Catch ex As Exception
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & blockFiles.Item(0) & "')",
                                                                      ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                Finally
                                    If sdb IsNot Nothing Then
                                        sdb.CloseInput(True)
                                        sdb.Dispose()
                                        sdb = Nothing
                                    End If
                                End Try
                                ' Exit For runs after the first matching file whether or not its
                                ' import succeeded, so later directories are not tried for this
                                ' name.
                                Exit For
                            End If
                        End If
                    Next

                End If
            End If

        Else
            ' Nothing or an empty BlockName is reported as a critical error and Null is returned.
            ' A name of only spaces passes this test and goes through the steps with an empty
            ' BLName.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No blockname defined.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False, Nothing)
        End If

        Return retObjectId

    End Function

    ''' <summary>
    ''' Fügt eine BlockReferenz einer angegebenen BlockDefinition in den angegebenen Container (Space) ein.
    ''' Wenn nötig wird nach der BlockDef gesucht und diese als Namen in der currentDWG geladen. (mit allen Settings durchfahren wie in TORTERIO_ShowBlocks)
    ''' </summary>
    ''' <param name="BlockName">Name der gewünschten BlockDefinition</param>
    ''' <param name="Space">Zielcontainer, wo die BlockReferenze eingefügt werden soll</param>
    ''' <param name="InsPnt">Einfügepunkt</param>
    ''' <param name="Rot">Drehwinkel</param>
    ''' <param name="ScaleXYZ">Skalierungsfaktoren</param>
    ''' <param name="LayID">Layer-ObjecktID</param>
    ''' <returns>ObjectID der neu eingefügten Blockreferenz</returns>
    ''' <remarks>Noch weitere Optimierung notwendig. Siehe 'TORTERIOLookupTable.vb' </remarks>
    Public Shared Function insertBlockRef(ByVal BlockName As String,
                                          ByRef Space As BlockTableRecord,
                                          ByVal InsPnt As Point3d,
                                          ByVal Rot As Double, ByVal ScaleXYZ As Scale3d,
                                          ByVal LayID As ObjectId,
                                          ByVal searchInTemplateFile As Boolean,
                                          ByVal searchInBlockPaths As Boolean,
                                          ByVal AcadDocDB As Database, ByVal TrAct As Teigha.DatabaseServices.Transaction) As ObjectId
        ' Resolves the definition with getBlockDefByBlockName, which may import it into AcadDocDB
        ' as a side effect, then delegates to the ObjectId overload. A failed lookup logs
        ' "Blockdefinition not found" here in addition to any message the lookup itself logged.
        Dim retObjID As ObjectId = ObjectId.Null
        Dim blkID As ObjectId = getBlockDefByBlockName(BlockName, searchInTemplateFile, searchInBlockPaths,
                                                       AcadDocDB, TrAct)

        ' An erased definition is treated like a missing one, so no reference to it is created and
        ' Null is returned.
        If blkID.IsValid AndAlso Not blkID.IsErased Then
            retObjID = insertBlockRef(blkID, Space, InsPnt, Rot, ScaleXYZ, LayID,
                                      AcadDocDB, TrAct)
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockdefinition not found",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If

        Return retObjID
    End Function

    ''' <summary>
    ''' Fügt eine BlockReferenz einer angegebenen BlockDefinition in den angegebenen Container (Space) ein.
    ''' </summary>
    ''' <param name="BlockDefID">Name der gewünschten BlockDefinition</param>
    ''' <param name="Space">Zielcontainer, wo die BlockReferenze eingefügt werden soll</param>
    ''' <param name="InsPnt">Einfügepunkt</param>
    ''' <param name="Rot">Drehwinkel</param>
    ''' <param name="ScaleXYZ">Skalierungsfaktoren</param>
    ''' <param name="LayID">Layer-ObjecktID</param>
    ''' <returns>ObjectID der neu eingefügten Blockreferenz</returns>
    ''' <remarks>Noch weitere Optimierung notwendig. Siehe 'TORTERIO_LookupTable.vb' </remarks>
    Public Shared Function insertBlockRef(ByRef BlockDefID As ObjectId,
                                          ByRef Space As BlockTableRecord,
                                          ByVal InsPnt As Point3d,
                                          ByVal Rot As Double, ByVal ScaleXYZ As Scale3d,
                                          ByVal LayID As ObjectId,
                                          ByVal AcadDocDB As Database, ByVal TrAct As Transaction) As ObjectId
        ' Null is returned when the definition is missing or erased, or when any step inside the
        ' Try fails; in the failure case the exception is logged as a critical error.
        Dim retObjID As ObjectId = ObjectId.Null

        If BlockDefID.IsValid AndAlso Not BlockDefID.IsErased Then
            Try
                ' Rotation is in radians and ScaleXYZ sets the X, Y and Z factors, e.g. Rot =
                ' Math.PI / 2 turns the block a quarter turn counterclockwise about its insertion
                ' point.
                Dim NeuerBlock As New BlockReference(InsPnt, BlockDefID)

                ' Set some properties
                NeuerBlock.ScaleFactors = ScaleXYZ
                NeuerBlock.Rotation = Rot
                ' An invalid or erased LayID falls back to the database's current layer (Clayer),
                ' so the reference always gets a layer.
                If LayID.IsValid AndAlso Not LayID.IsErased Then
                    NeuerBlock.LayerId = LayID
                Else
                    NeuerBlock.LayerId = AcadDocDB.Clayer
                End If

                ' Space may arrive open for read only; then it is reopened for write through TrAct
                ' and that write-enabled object receives the entity, while the caller's Space
                ' variable is left as passed.
                Dim tbtr As BlockTableRecord = Space
                'is tbtr for write open ?
                If Not tbtr.IsWriteEnabled Then
                    tbtr = CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, Space.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite), BlockTableRecord)
                End If

                ' Add the new object to the block table record and the transaction
                retObjID = tbtr.AppendEntity(NeuerBlock)

                'add attributdefinitions of  blockdefinition in to the attributecollection of the new blockreference
                Dim acadBlockTableRecord As BlockTableRecord = CType(TrAct.GetObject(BlockDefID, OpenMode.ForRead, True, True), BlockTableRecord)

                ' The reference was appended to the space before this loop because AppendAttribute
                ' needs a block reference that already belongs to a database; moving the loop
                ' above AppendEntity would make attribute creation fail.
                For Each blockTableEntID As ObjectId In acadBlockTableRecord
                    ' openErased and forceOpenOnLockedLayer are both True, so opening an entity of
                    ' the definition does not fail for erased entities or ones on locked layers.
                    Dim blockDefEntity As Entity = CType(TrAct.GetObject(blockTableEntID, OpenMode.ForRead, True, True), Entity)

                    ' The type test compares full type names, so only entities whose exact type is
                    ' AttributeDefinition get a reference attribute; every other entity of the
                    ' definition is skipped.
                    If blockDefEntity.GetType().ToString() = GetType(AttributeDefinition).ToString() Then
                        Dim attDef As AttributeDefinition = CType(blockDefEntity, AttributeDefinition)

                        Dim attRef As New AttributeReference()
                        ' SetAttributeFromBlock copies tag, text and settings from the definition
                        ' and places them with the reference's BlockTransform, so attributes
                        ' follow the insertion point, rotation and scale set above.
                        attRef.SetAttributeFromBlock(attDef, NeuerBlock.BlockTransform)

                        NeuerBlock.AttributeCollection.AppendAttribute(attRef)

                        ' Each new attribute, and after the loop the reference itself, is
                        ' registered with TrAct so they are committed or rolled back together with
                        ' the caller's transaction.
                        TrAct.AddNewlyCreatedDBObject(attRef, True)
                    End If
                Next

                TrAct.AddNewlyCreatedDBObject(NeuerBlock, True)

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting Block",
                                                  ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False, Nothing)
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockdefinition not found",
                                              Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If

        Return retObjID
    End Function

    ''' <summary>
    ''' Findet LayerName in Vorlagendatei (TemplateDrawing) vorhanden
    ''' </summary>
    ''' <param name="LayerName">der Name des gesuchten Layers</param>
    ''' <returns>True ... wenn in Vorlage gefunden, sonst False.</returns>
    ''' <remarks></remarks>
    Public Shared Function findLayerByNameInTemplate(ByVal LayerName As String) As Boolean
        ' True when the cached template holds the layer; names are compared after trimming and
        ' upper-casing, e.g. " wall " finds a layer named "Wall". A missing or unreadable template
        ' gives False.
        Return CBoxToolsCAD.TemplateDrawingInfo.findLayerNameInTemplate(Settings_TemplateDrawing, LayerName).ToString <> "0"
    End Function

    ''' <summary>
    ''' Findet Linetypename in Vorlagendatei (TemplateDrawing) vorhanden
    ''' </summary>
    ''' <param name="LinetypeName">der Name des gesuchten Layers</param>
    ''' <returns>True ... wenn in Vorlage gefunden, sonst False.</returns>
    ''' <remarks></remarks>
    Public Shared Function findLinetypeByNameInTemplate(ByVal LinetypeName As String) As Boolean
        ' Same cached test for the linetype table; a missing or unreadable template gives False.
        Return CBoxToolsCAD.TemplateDrawingInfo.findLinetypeNameInTemplate(Settings_TemplateDrawing, LinetypeName).ToString <> "0"
    End Function

    ''' <summary>
    ''' Findet Textstylename in Vorlagendatei (TemplateDrawing) vorhanden
    ''' </summary>
    ''' <param name="TextstyleName">der Name des gesuchten Textstyles</param>
    ''' <returns>True ... wenn in Vorlage gefunden, sonst False.</returns>
    ''' <remarks></remarks>
    Public Shared Function findTextstyleByNameInTemplate(ByVal TextstyleName As String) As Boolean
        ' Same cached test for the text style table; a missing or unreadable template gives False.
        Return CBoxToolsCAD.TemplateDrawingInfo.findTextstyleNameInTemplate(Settings_TemplateDrawing, TextstyleName).ToString <> "0"
    End Function

    ''' <summary>
    ''' Findet Dimensionstylename in Vorlagendatei (TemplateDrawing) vorhanden
    ''' </summary>
    ''' <param name="DimstyleName">der Name des gesuchten Dimensionstyles</param>
    ''' <returns>True ... wenn in Vorlage gefunden, sonst False.</returns>
    ''' <remarks></remarks>
    Public Shared Function findDimstyleByNameInTemplate(ByVal DimstyleName As String) As Boolean
        ' Same cached test for the dimension style table; a missing or unreadable template gives
        ' False.
        Return CBoxToolsCAD.TemplateDrawingInfo.findDimensionstyleNameInTemplate(Settings_TemplateDrawing, DimstyleName).ToString <> "0"
    End Function

    ''' <summary>
    ''' Returns the entry DictionaryItemKey inside the dictionary whose id the Database property
    ''' DictionaryIDPropName holds, e.g. "NamedObjectsDictionaryId", importing the entry from the
    ''' template when the destination lacks it. Steps run in sequence while NoErrorAbortFunction
    ''' stays True; a failed check logs with ErrMsgType and skips the rest. The destination
    ''' dictionary must already exist, because only the entry is copied into it.
    ''' </summary>
    Public Shared Function importDictionaryFromTemplate(ByVal DictionaryIDPropName As String, ByVal DictionaryItemKey As String,
                                                        ByVal DestDB As Database, ByRef DestDbTrAct As Transaction,
                                                        ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectId
        Dim retObjectID As ObjectId = ObjectId.Null
        Dim DictID As ObjectId = ObjectId.Null
        Dim DictItem As ObjectId = ObjectId.Null
        ' Despite the name, False means stop: it turns False both on a failed check and once the
        ' result has been found, so every later block is skipped.
        Dim NoErrorAbortFunction As Boolean = True

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not DictionaryIDPropName Is Nothing AndAlso DictionaryIDPropName.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DictionaryIDPropName not specified for DictionaryID to select/import / Name des DictionaryID nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not DictionaryItemKey Is Nothing AndAlso DictionaryItemKey.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DictionaryItemKey not specified for DictionaryID to select/import / Key des DictionaryItem nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = Not DestDB Is Nothing
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DestinationDB is not specified for Dictionary to select/import / Zieldatenbank für Dictionary nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            ' getDictionaryID reads the property by reflection and returns Null for unknown names
            ' or erased dictionaries, which ends the function with a message.
            Dim oDictID As ObjectId = getDictionaryID(DestDB, DictionaryIDPropName)
            If oDictID.IsValid AndAlso Not oDictID.IsErased Then
                DictID = oDictID
            Else
                NoErrorAbortFunction = False
            End If
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DestinationDB does not contain the Dictionary to select/import / Zieldatenbank enthält das gesuchte Dictionary nicht." & vbCrLf & DictionaryIDPropName,
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        ' The key is matched case-insensitively; an existing entry is returned directly and the
        ' template is never opened.
        If NoErrorAbortFunction = True Then
            'getDictItem on maybe new dict
            Dim oDictItem As ObjectId = getDictionaryItem(DestDB, DictID, DictionaryItemKey)
            If oDictItem.IsValid AndAlso Not oDictItem.IsErased Then
                DictItem = oDictItem
                retObjectID = oDictItem
                NoErrorAbortFunction = False ' if no errors then stop and leave with return of pDictID
            End If
        End If

        If NoErrorAbortFunction = True Then
            'import dictionary and dictionary item from templatefile
            If Not Settings_TemplateDrawing Is Nothing AndAlso
                My.Computer.FileSystem.FileExists(Settings_TemplateDrawing) Then

                'open the template file for reader
                Dim TmpDB As Database = Nothing
                Dim TmpDbTrAct As Transaction = Nothing
                Try
                    ' The template is read into a side database opened for read with sharing
                    ' allowed; CloseInput(True) closes the file before any object is opened, so
                    ' only the in-memory copy is used afterwards.
                    TmpDB = New Database(False, True)
                    TmpDB.ReadDwgFile(Settings_TemplateDrawing, FileOpenMode.OpenForReadAndAllShare, True, Nothing)
                    TmpDB.CloseInput(True)
                    ' An open/close transaction suffices because the template is only read; it is
                    ' disposed in Finally before the side database.
                    TmpDbTrAct = TmpDB.TransactionManager.StartOpenCloseTransaction()

                    'get DictionaryItem as Object in template
                    Dim TmpDictID As ObjectId = getDictionaryID(TmpDB, DictionaryIDPropName)
                    If TmpDictID.IsValid AndAlso Not TmpDictID.IsErased Then
                        Dim oDictItem As ObjectId = getDictionaryItem(TmpDB, TmpDictID, DictionaryItemKey)
                        ' The template entry is cloned into the destination dictionary DictID;
                        ' DuplicateRecordCloning.Ignore keeps any entry with the same key already
                        ' there instead of replacing it.
                        If oDictItem.IsValid Then
                            'copy the dictionary item from template to the right drawing dictionary
                            Dim OIDMap As New IdMapping
                            Dim ObjectIDsToClone As New ObjectIdCollection
                            ObjectIDsToClone.Add(oDictItem)

                            DestDB.WblockCloneObjects(ObjectIDsToClone, DictID, OIDMap,
                                                      DuplicateRecordCloning.Ignore, False)

                            ' The clone's id is found by reading the destination dictionary again
                            ' by key rather than through OIDMap, so the returned id always belongs
                            ' to DestDB.
                            Dim nDictItem As ObjectId = getDictionaryItem(DestDB, DictID, DictionaryItemKey)
                            If nDictItem.IsValid Then
                                retObjectID = nDictItem
                                NoErrorAbortFunction = False ' if no errors then stop and leave with return of pDictID
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Any exception while reading or cloning is logged and Null is returned;
                    ' Finally disposes the transaction first, then the side database.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error accessing template drawing for SymbTableRecord to select/import",
                                                      ex, ErrMsgType, False, Nothing)
                Finally
                    If TmpDbTrAct IsNot Nothing Then
                        TmpDbTrAct.Dispose()
                        TmpDbTrAct = Nothing
                    End If
                    If TmpDB IsNot Nothing Then
                        If TmpDB.IsDisposed = False Then
                            TmpDB.Dispose()
                        End If
                        TmpDB = Nothing
                    End If
                End Try

            End If 'templatefile exists end
        End If

        Return retObjectID
    End Function

    ''' <summary>
    ''' Findet Blocknamen im Vorlagen-DWG des akuellen Benutzers und importiert diesen von dort in die Current-DWG und liefert die ObjectID
    ''' </summary>
    ''' <param name="Name">der Name des gesuchten Layers/Linetyp/Textstyles etc.</param>
    ''' <param name="SymbTableID_PropName">Name der Property, in der die entsprechende Tabellen-ObjectId geführt wird.</param>
    ''' <param name="DestDB">die Existing- oder Saveas-Datenbank, in die zu speichernde Datenbank, nämlich wird hinein importiert</param>
    ''' <returns>ObjectID der SymbTableRecord oder Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function importSymbTableFromTemplate(ByVal Name As String, ByVal SymbTableID_PropName As String,
                                                       ByVal DestDB As Database, ByRef DestDbTrAct As Transaction,
                                                       ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectId
        ' Returns the record Name from the symbol table whose id the Database property
        ' SymbTableID_PropName names, e.g. "LayerTableId" or "BlockTableID" in any letter case.
        ' The destination is searched first, and only a miss leads to opening
        ' Settings_TemplateDrawing and cloning the record across. Null comes back when the table
        ' property is unknown, the template is missing or does not contain Name; checks use the
        ' same NoErrorAbortFunction chain as importDictionaryFromTemplate.
        Dim retObjectID As ObjectId = ObjectId.Null
        Dim NoErrorAbortFunction As Boolean = True

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not Name Is Nothing AndAlso Name.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Name not specified for SymbTableRecord to select/import / Name des SymbTableRecords nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not SymbTableID_PropName Is Nothing AndAlso SymbTableID_PropName.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("ObjectID for Symboltable is not specified for SymbTableRecord to select/import / ObjectID für SymbTable nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = Not DestDB Is Nothing
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DestinationDB is not specified for SymbTableRecord to select/import / Zieldatenbank für SymbTabRecord nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'get SymbTableRecord in current drawing
            Dim DestSymbTableID As ObjectId = getSymbTableID(DestDB, SymbTableID_PropName)
            ' A record found in the destination is returned as is, so a destination record shadows
            ' a template record of the same name.
            If DestSymbTableID.IsValid AndAlso Not DestSymbTableID.IsErased Then
                Dim acadDocSymbTabRec As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(DestDbTrAct, DestDB, DestSymbTableID, Name, OpenMode.ForRead)
                If Not acadDocSymbTabRec Is Nothing AndAlso
                    acadDocSymbTabRec.ObjectId.IsValid AndAlso
                    Not acadDocSymbTabRec.ObjectId.IsErased Then
                    'found record in current drawing
                    retObjectID = acadDocSymbTabRec.ObjectId

                    'stop function
                    NoErrorAbortFunction = False
                End If
            End If
        End If

        If NoErrorAbortFunction = True Then
            'import SymbTableRecord from ReferenceFile
            If Not Settings_TemplateDrawing Is Nothing AndAlso
                My.Computer.FileSystem.FileExists(Settings_TemplateDrawing) Then
                ' Only existence of the template file is checked here; unlike the cached finders,
                ' no .DWG/.DWT extension test is made.
                Dim DestSymbTableID As ObjectId = getSymbTableID(DestDB, SymbTableID_PropName)
                If DestSymbTableID.IsValid AndAlso Not DestSymbTableID.IsErased Then
                    'open the template file for reader
                    Dim TmpDB As Database = Nothing
                    Dim TmpDbTrAct As Transaction = Nothing
                    Try
                        TmpDB = New Database(False, True)
                        ' Side database opened for read with sharing allowed; CloseInput(True)
                        ' then closes the file so the in-memory copy is read from here on.
                        TmpDB.ReadDwgFile(Settings_TemplateDrawing, FileOpenMode.OpenForReadAndAllShare, True, Nothing)
                        TmpDB.CloseInput(True)
                        TmpDbTrAct = TmpDB.TransactionManager.StartOpenCloseTransaction()

                        'get SymbTableRecord in template
                        Dim TmpSymbTableID As ObjectId = getSymbTableID(TmpDB, SymbTableID_PropName)
                        If TmpSymbTableID.IsValid AndAlso
                            Not TmpSymbTableID.IsErased Then

                            ' The record is looked up in the template by the same property name,
                            ' so source and destination tables are always of the same kind.
                            Dim TmpSymbTabRecord As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(TmpDbTrAct, TmpDB, TmpSymbTableID, Name, OpenMode.ForRead)

                            If Not TmpSymbTabRecord Is Nothing AndAlso
                               TmpSymbTabRecord.ObjectId.IsValid AndAlso
                               Not TmpSymbTabRecord.ObjectId.IsErased Then

                                'copy the SymbTableRecord from template to the right drawing SymbTable
                                Dim OIDMap As New IdMapping
                                Dim ObjectIDsToClone As New ObjectIdCollection
                                ObjectIDsToClone.Add(TmpSymbTabRecord.ObjectId)

                                ' Cloned with owner DestSymbTableID; Ignore leaves a same-named
                                ' record in the destination untouched rather than overwriting it.
                                DestDB.WblockCloneObjects(ObjectIDsToClone, DestSymbTableID, OIDMap,
                                                          DuplicateRecordCloning.Ignore, False)

                                'get the SymBtabRecord moved to the current drawing
                                Dim acadDocSymbTabRec As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(DestDbTrAct, DestDB, DestSymbTableID, Name, OpenMode.ForRead)
                                ' The id is read back by name through DestDbTrAct, so the return
                                ' value is always a destination id, never a template one.
                                If Not acadDocSymbTabRec Is Nothing AndAlso
                                    acadDocSymbTabRec.ObjectId.IsValid AndAlso
                                    Not acadDocSymbTabRec.ObjectId.IsErased Then
                                    'found record in current drawing
                                    retObjectID = acadDocSymbTabRec.ObjectId

                                    'stop function
                                    NoErrorAbortFunction = False
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' Any exception is logged with ErrMsgType and Null returned; Finally
                        ' disposes transaction and side database in that order.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error accessing template drawing for SymbTableRecord to select/import",
                                                          ex, ErrMsgType, False, Nothing)
                    Finally
                        If TmpDbTrAct IsNot Nothing Then
                            TmpDbTrAct.Dispose()
                            TmpDbTrAct = Nothing
                        End If
                        If TmpDB IsNot Nothing Then
                            If TmpDB.IsDisposed = False Then
                                TmpDB.Dispose()
                            End If
                            TmpDB = Nothing
                        End If
                    End Try
                End If
            End If
        End If

        Return retObjectID
    End Function

    ''' <summary>
    ''' Findet Blocknamen in WorkingFile vorhanden und importiert diesen in die Current-DWG und liefert die ObjectID
    ''' </summary>
    ''' <param name="Name">der Name des gesuchten Layers/Linetyp/Textstyles etc.</param>
    ''' <param name="SymbTableID_PropName">Name der Property, in der die entsprechende Tabellen-ObjectId geführt wird</param>
    ''' <param name="DestDB">die Existing- oder Saveas-Datenbank, in die zu speichernde Datenbank, nämlich wird hinein importiert.</param>
    ''' <param name="DestDbTrAct">die Transaktion für die Destinationdatenbank</param>
    ''' <param name="ErrMsgType">type of MsgType used for error messages inside this function.</param>
    ''' <returns>ObjectID der SymbTableRecord oder Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function importSymbTableFromDWG(ByVal Name As String, ByVal SourceFileName As String, ByVal SymbTableID_PropName As String,
                                                  ByVal DestDB As Database, ByRef DestDbTrAct As Transaction,
                                                  ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectId
        ' Same flow as importSymbTableFromTemplate, except that the source is SourceFileName,
        ' which must be given and exist before any database work starts. The destination is still
        ' searched first, so an existing record is returned without reading the file.
        Dim retObjectID As ObjectId = ObjectId.Null
        Dim NoErrorAbortFunction As Boolean = True

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not Name Is Nothing AndAlso Name.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Name not specified for SymbTableRecord to select/import / Name des SymbTableRecords nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not SourceFileName Is Nothing AndAlso SourceFileName.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Filename not specified for SymbTableRecord to select/import / Name des SymbTableRecords nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = My.Computer.FileSystem.FileExists(SourceFileName)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("File '" & SourceFileName & "' does not exist for SymbTableRecord to select/import / Name des SymbTableRecords nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = (Not SymbTableID_PropName Is Nothing AndAlso SymbTableID_PropName.Trim.Length > 0)
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("ObjectID for Symboltable is not specified for SymbTableRecord to select/import / ObjectID für SymbTable nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'check if parameters are set
            NoErrorAbortFunction = Not DestDB Is Nothing
            If NoErrorAbortFunction = False Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("DestinationDB is not specified for SymbTableRecord to select/import / Zieldatenbank für SymbTabRecord nicht angegeben.",
                                                  Nothing, ErrMsgType, False, Nothing)
            End If
        End If

        If NoErrorAbortFunction = True Then
            'get SymbTableRecord in current drawing
            Dim DestSymbTableID As ObjectId = getSymbTableID(DestDB, SymbTableID_PropName)
            If DestSymbTableID.IsValid AndAlso Not DestSymbTableID.IsErased Then
                Dim acadDocSymbTabRec As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(DestDbTrAct, DestDB, DestSymbTableID, Name, OpenMode.ForRead)
                If Not acadDocSymbTabRec Is Nothing AndAlso
                    acadDocSymbTabRec.ObjectId.IsValid AndAlso
                    Not acadDocSymbTabRec.ObjectId.IsErased Then
                    'found record in current drawing
                    retObjectID = acadDocSymbTabRec.ObjectId

                    'stop function
                    NoErrorAbortFunction = False
                End If
            End If
        End If

        If NoErrorAbortFunction = True Then
            'import SymbTableRecord from Source DWG
            Dim DestSymbTableID As ObjectId = getSymbTableID(DestDB, SymbTableID_PropName)
            If DestSymbTableID.IsValid AndAlso Not DestSymbTableID.IsErased Then
                'open the source file for reader
                Dim SourceDB As Database = Nothing
                Dim SourceDbTrAct As Transaction = Nothing
                Try
                    SourceDB = New Database(False, True)
                    SourceDB.ReadDwgFile(SourceFileName, FileOpenMode.OpenForReadAndAllShare, True, Nothing)
                    SourceDB.CloseInput(True)
                    ' Unlike the template variants, the source is read under a regular
                    ' transaction; it is only disposed, never committed, which rolls it back and
                    ' leaves the source untouched.
                    SourceDbTrAct = SourceDB.TransactionManager.StartTransaction()

                    'get SymbTableRecord in source drawing
                    Dim TmpSymbTableID As ObjectId = getSymbTableID(SourceDB, SymbTableID_PropName)
                    If TmpSymbTableID.IsValid AndAlso
                    Not TmpSymbTableID.IsErased Then

                        Dim TmpSymbTabRecord As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(SourceDbTrAct, SourceDB, TmpSymbTableID, Name, OpenMode.ForRead)

                        If Not TmpSymbTabRecord Is Nothing AndAlso
                       TmpSymbTabRecord.ObjectId.IsValid AndAlso
                       Not TmpSymbTabRecord.ObjectId.IsErased Then

                            'copy the SymbTableRecord from source drawing to the right drawing SymbTable
                            Dim OIDMap As New IdMapping
                            Dim ObjectIDsToClone As New ObjectIdCollection
                            ObjectIDsToClone.Add(TmpSymbTabRecord.ObjectId)

                            ' Cloned into DestSymbTableID with Ignore, then re-read by name
                            ' through DestDbTrAct, so the returned id belongs to the destination.
                            DestDB.WblockCloneObjects(ObjectIDsToClone, DestSymbTableID, OIDMap,
                                                              DuplicateRecordCloning.Ignore, False)

                            'get the SymBtabRecord moved to the current drawing
                            Dim acadDocSymbTabRec As SymbolTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getSymbolTabRec(DestDbTrAct, DestDB, DestSymbTableID, Name, OpenMode.ForRead)
                            If Not acadDocSymbTabRec Is Nothing AndAlso
                                    acadDocSymbTabRec.ObjectId.IsValid AndAlso
                                    Not acadDocSymbTabRec.ObjectId.IsErased Then
                                'found record in current drawing
                                retObjectID = acadDocSymbTabRec.ObjectId

                                'stop function
                                NoErrorAbortFunction = False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Any exception is logged with ErrMsgType and Null returned; Finally disposes
                    ' the source transaction before the source database.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error accessing source drawing for SymbTableRecord to select/import",
                                                      ex, ErrMsgType, False, Nothing)
                Finally
                    If SourceDbTrAct IsNot Nothing Then
                        SourceDbTrAct.Dispose()
                        SourceDbTrAct = Nothing
                    End If
                    If SourceDB IsNot Nothing Then
                        If SourceDB.IsDisposed = False Then
                            SourceDB.Dispose()
                        End If
                        SourceDB = Nothing
                    End If
                End Try

            End If
        End If

        Return retObjectID
    End Function

    ''' <summary>
    ''' Schreibt anhand des Propertenamend die Symboltableid heraus.
    ''' </summary>
    ''' <param name="DB">die Datenbank, aus der die SymbTableID gelesen werden soll, Funktion ist nur extra damit das DB nicht in der Funktion oben 17 mal auftaucht.</param>
    ''' <param name="SymbTableID_PropName">Name der Property, in der die entsprechende Tabellen-ObjectId geführt wird</param>
    ''' <returns>ObjectId der Symboltableid aus der Datenbank oder Nothing</returns>
    ''' <remarks></remarks>
    Private Shared Function getSymbTableID(ByRef DB As Database, ByVal SymbTableID_PropName As String) As ObjectId
        ' Resolves a table id by reflection: the public instance property of Database with this
        ' name, ignoring letter case. Example: "layertableid" reads DB.LayerTableId. Unknown
        ' names, a Nothing DB and any exception give ObjectId.Null; unlike getDictionaryID, an
        ' erased id is returned as is.
        Dim retSymbTableID As ObjectId = ObjectId.Null

        If Not DB Is Nothing Then
            Try
                Dim myPropInfo As Reflection.PropertyInfo = DB.GetType.GetProperty(SymbTableID_PropName,
                                                                                   Reflection.BindingFlags.IgnoreCase Or
                                                                                   Reflection.BindingFlags.Instance Or
                                                                                   Reflection.BindingFlags.Public
                                                                                   )
                If myPropInfo IsNot Nothing Then
                    retSymbTableID = CType(myPropInfo.GetValue(DB, Nothing), ObjectId)
                End If

            Catch ex As Exception

            End Try

        End If
        Return retSymbTableID
    End Function

    ''' <summary>
    ''' Schreibt anhand des Propertenamend die DictionaryID heraus.
    ''' </summary>
    ''' <param name="DB">die Datenbank, aus der die DictionaryID gelesen werden soll, Funktion ist nur extra damit das DB nicht in der Funktion oben 4 mal auftaucht.</param>
    ''' <param name="DictionaryIDPropName">Name der Property, in der die entsprechende DictionaryID geführt wird</param>
    ''' <returns>ObjectId der DictionaryID aus der Datenbank oder Nothing</returns>
    ''' <remarks></remarks>
    Private Shared Function getDictionaryID(ByRef DB As Database, ByVal DictionaryIDPropName As String) As ObjectId
        ' Same reflection lookup as getSymbTableID, but the id is returned only when valid and not
        ' erased, so callers can treat Null as missing.
        Dim retDictID As ObjectId = ObjectId.Null

        If Not DB Is Nothing Then
            Try
                Dim myPropInfo As Reflection.PropertyInfo = DB.GetType.GetProperty(DictionaryIDPropName,
                                                                                   Reflection.BindingFlags.IgnoreCase Or
                                                                                   Reflection.BindingFlags.Instance Or
                                                                                   Reflection.BindingFlags.Public
                                                                                   )
                If myPropInfo IsNot Nothing Then
                    Dim myObjID As ObjectId = CType(myPropInfo.GetValue(DB, Nothing), ObjectId)
                    If myObjID.IsValid AndAlso Not myObjID.IsErased Then
                        retDictID = myObjID
                    End If
                End If

            Catch ex As Exception

            End Try

        End If
        Return retDictID
    End Function

    ''' <summary>
    ''' Scans the dictionary DictID for ItemKey, comparing keys upper-cased so "Layout1" matches
    ''' "LAYOUT1", and returns the first match's id or Null. It starts its own transaction on DB and
    ''' disposes it without Commit, so it only reads; any exception ends the scan with Null.
    ''' </summary>
    Private Shared Function getDictionaryItem(ByRef DB As Database, ByRef DictID As ObjectId, ByVal ItemKey As String) As ObjectId

        Dim retDictItemID As ObjectId = ObjectId.Null

        If Not DB Is Nothing Then
            If DictID.IsValid AndAlso Not DictID.IsErased Then
                Dim myTransAct As Transaction = Nothing
                Try
                    myTransAct = DB.TransactionManager.StartTransaction

                    'get the DBdictionary for readonly
                    Dim DictBTR As DBDictionary = CType(myTransAct.GetObject(DictID, OpenMode.ForRead), DBDictionary)

                    ' A linear scan is used instead of a keyed lookup so that the comparison can
                    ' ignore letter case.
                    For Each dictItem As DBDictionaryEntry In DictBTR
                        If dictItem.Key.ToUpper = ItemKey.ToUpper Then
                            retDictItemID = dictItem.Value
                            Exit For
                        End If
                    Next

                Catch ex As Exception

                Finally
                    If myTransAct IsNot Nothing Then
                        myTransAct.Dispose()
                        myTransAct = Nothing
                    End If
                End Try

            End If
        End If

        Return retDictItemID
    End Function

    ''' <summary>
    ''' Gets a layer id for LayerName in up to three tries: the createLayer helper directly, then
    ''' again after copying the layer from the template when the template has it, then a last call
    ''' with its ninth argument set to True. A Nothing transaction, Nothing database or empty name
    ''' is reported and Null returned; exceptions inside are logged in German or English.
    ''' </summary>
    Public Shared Function createLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                       ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                       ByVal LayerName As String,
                                       ByVal sendErrMsgAsCritical As Boolean) As ObjectId
        Dim retLayerID As ObjectId = ObjectId.Null
        ' sendErrMsgAsCritical only picks the message level, CriticalError when True and Error
        ' when False; the same level goes on to transferObjectFromTemplateDWG.
        Dim msgType As TORTERIOTools.TORTERIOMessaging.MsgTypes =
             TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError
        If sendErrMsgAsCritical = False Then
            msgType = TORTERIOTools.TORTERIOMessaging.MsgTypes.Error
        End If

        If Not TrAct Is Nothing AndAlso
         Not AcadDocDB Is Nothing AndAlso
         Not String.IsNullOrEmpty(LayerName) Then
            Try
                retLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, LayerName, 7, -1, 0, "", True, False, 0)
                ' A valid id from the first try ends the work; the template and the fallback call
                ' are used only when it failed.
                If retLayerID.IsValid Then
                    'Lay is fine, we can return retLayerID

                Else
                    'if CreateLayer not worked, then try importing from template drawing
                    If findLayerByNameInTemplate(LayerName) = True Then
                        'get Layer from TemplateDrawing
                        If transferObjectFromTemplateDWG(LayerName,
                                                         GetType(LayerTableRecord).Name,
                                                         AcadDocDB, msgType) = True Then
                            'Layer from TmpDBwas transfered to AcadDocDB

                            'createLayer wieder versuchen
                            Dim txt As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, LayerName, 7, -1, 0, "", True, False, 0)
                            ' The retry result is taken only when valid, so a failed retry leaves
                            ' retLayerID invalid and the last attempt below still runs.
                            If txt.IsValid Then
                                retLayerID = txt
                            End If
                        Else
                            'transfer wasn't ok, so don't try createLayer again
                        End If

                    End If

                    ' Also reached when the template lacks the layer or the transfer failed, so
                    ' every failure of the earlier tries ends in this call.
                    If Not retLayerID.IsValid Then
                        'try ultimately to get default layer 0 in current drawing
                        retLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, LayerName, 7, -1, 0, "", True, True, 0)

                    End If
                End If

            Catch ex As Exception
                ' Message language follows CBoxBase.LanguageCodeShort: German when it starts with
                ' "DE" in any case, English otherwise.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines Layers aufgetreten",
                                                      ex, msgType, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while creating new layer",
                                                      ex, msgType, False, Nothing)
                End If
            End Try
        Else
            ' The branches test the inputs in the same order as the condition above, so only the
            ' first missing input is reported.
            If TrAct Is Nothing Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines Layers aufgetreten, keine Transaction angegeben",
                                                      Nothing, msgType, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while creating new layer, no transaction defined",
                                                      Nothing, msgType, False, Nothing)
                End If
            ElseIf AcadDocDB Is Nothing Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines Layers aufgetreten, keine Acad-Database angegeben",
                                                      Nothing, msgType, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while creating new layer, no acad-database defined",
                                                      Nothing, msgType, False, Nothing)
                End If
            ElseIf String.IsNullOrEmpty(LayerName) Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung eines Layers aufgetreten, keine Layername angegeben",
                                                      Nothing, msgType, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while creating new layer, no layername defined",
                                                      Nothing, msgType, False, Nothing)
                End If

            End If

        End If

        Return retLayerID
    End Function

    ''' <summary>
    ''' Copies one named symbol table record from the template, or from DifferentSourceFileName when
    ''' that is not blank, into the matching table of DestDB and returns True on success.
    ''' ObjectTypeName must be the type name of LayerTableRecord, BlockTableRecord,
    ''' LinetypeTableRecord, TextStyleTableRecord or DimStyleTableRecord; any other value returns
    ''' False without a message. It does not look in the destination first, and a record already
    ''' there is kept because of DuplicateRecordCloning.Ignore.
    ''' </summary>
    Public Shared Function transferObjectFromTemplateDWG(ByVal Name As String, ByVal ObjectTypeName As String,
                                                         ByRef DestDB As Teigha.DatabaseServices.Database,
                                                         ByVal ErrorMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes,
                                                         Optional ByVal DifferentSourceFileName As String = "") As Boolean
        ' retval is both the result and the go-on flag: each check runs only while it is still
        ' True, and a failed check logs a message in the current language.
        Dim retval As Boolean = True
        Try
            'check given properties / parameters
            If retval = True Then
                retval = (Not Name Is Nothing AndAlso Name.Length > 0)
                If retval = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren von Objekten aus Quellzeichnung in aktuelle Zeichnung, kein Name angegeben.",
                                                           Nothing, ErrorMsgType, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying objects from source drawing to current drawing, no Name defined.",
                                                           Nothing, ErrorMsgType, False, Nothing)
                    End If
                End If
            End If
            If retval = True Then
                retval = (Not ObjectTypeName Is Nothing AndAlso ObjectTypeName.Length > 0)
                If retval = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren von Objekten aus Quellzeichnung in aktuelle Zeichnung, kein ObjectTyp angegeben.",
                                                          Nothing, ErrorMsgType, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying objects from template drawing to current drawing, no ObjectTypeName defined.",
                                                          Nothing, ErrorMsgType, False, Nothing)
                    End If
                End If
            End If
            If retval = True Then
                retval = Not DestDB Is Nothing
                If retval = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren von Objekten aus Quellzeichnung in aktuelle Zeichnung, keine Ziel-DWG vorhanden/definiert.",
                                                          Nothing, ErrorMsgType, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying objects from template drawing to current drawing, no DestDB defined.",
                                                          Nothing, ErrorMsgType, False, Nothing)
                    End If
                End If

            End If

            ' The source is chosen regardless of the earlier checks; DifferentSourceFileName wins
            ' when it is not blank after trimming. A Nothing value raises here and the outer Catch
            ' turns it into False.
            Dim CurSourceFileName As String = Settings_TemplateDrawing.Trim
            If Not String.IsNullOrEmpty(DifferentSourceFileName.Trim) Then
                CurSourceFileName = DifferentSourceFileName.Trim
            End If
            If retval = True Then
                'check source file
                retval = (Not CurSourceFileName Is Nothing AndAlso My.Computer.FileSystem.FileExists(CurSourceFileName))
                If retval = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren von Objekten aus Quellzeichnung in aktuelle Zeichnung, Quelldatei nicht zugreifbar ('" & CurSourceFileName & "').",
                                                           Nothing, ErrorMsgType, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying objects from source drawing to current drawing, template file not accessable ('" & CurSourceFileName & "').",
                                                           Nothing, ErrorMsgType, False, Nothing)
                    End If

                End If
            End If

            ' retval is reset to False here and set True only after the clone, so every early way
            ' out of this block means failure.
            If retval = True Then
                'set false for retval, if overall processing ok then reset to true.
                retval = False
                'templatefile bereits bekannt
                Dim TmpDB As New Database(False, True)
                Dim TmpTrAct As Teigha.DatabaseServices.Transaction = Nothing
                Try
                    'Open the template drawing as SourceDoc in readerMode
                    TmpDB.ReadDwgFile(CurSourceFileName, FileOpenMode.OpenForReadAndAllShare, True, Nothing)
                    ' CloseInput(True) finishes reading and closes the file before the tables are
                    ' opened.
                    TmpDB.CloseInput(True)

                    Dim TmpSymbTableID As ObjectId
                    Dim DestSymbTableID As ObjectId
                    ' Each case pairs the same table in source and destination, selected by
                    ' comparing ObjectTypeName with GetType(...).Name, e.g. "LayerTableRecord".
                    Select Case ObjectTypeName
                        Case GetType(LayerTableRecord).Name
                            TmpSymbTableID = TmpDB.LayerTableId
                            DestSymbTableID = DestDB.LayerTableId

                        Case GetType(BlockTableRecord).Name
                            'get from SymbTableRecord in template
                            TmpSymbTableID = TmpDB.BlockTableId
                            DestSymbTableID = DestDB.BlockTableId

                        Case GetType(LinetypeTableRecord).Name
                            'get from SymbTableRecord in template
                            TmpSymbTableID = TmpDB.LinetypeTableId
                            DestSymbTableID = DestDB.LinetypeTableId

                        Case GetType(TextStyleTableRecord).Name

                            TmpSymbTableID = TmpDB.TextStyleTableId
                            DestSymbTableID = DestDB.TextStyleTableId

                        Case GetType(DimStyleTableRecord).Name

                            TmpSymbTableID = TmpDB.DimStyleTableId
                            DestSymbTableID = DestDB.DimStyleTableId

                        Case Else

                    End Select

                    ' Both ids stay Null in the Case Else branch, so an unsupported type skips the
                    ' copy with retval still False.
                    If TmpSymbTableID.IsValid AndAlso
                        DestSymbTableID.IsValid Then

                        'Starte Transaktion (OpenCloseTransaction can produce exception during copying as WBlock)
                        TmpTrAct = TmpDB.TransactionManager.StartTransaction()

                        Dim TmpSymbTable As SymbolTable = TmpTrAct.GetObject(TmpSymbTableID, OpenMode.ForRead)
                        ' Has and Item look up Name in the source table; a missing name logs a
                        ' bilingual message naming type and record and returns False.
                        If TmpSymbTable.Has(Name) = True Then

                            Dim myObjectIDs As New ObjectIdCollection
                            myObjectIDs.Add(TmpSymbTable.Item(Name))

                            ' The source transaction is disposed before cloning and set to Nothing
                            ' so the Finally block does not dispose it a second time; only the
                            ' collected id is needed for WblockCloneObjects.
                            TmpTrAct.Dispose()
                            TmpTrAct = Nothing

                            ' WblockCloneObjects copies the record and what it references into
                            ' DestDB under DestSymbTableID; with Ignore, a record of that name
                            ' already in DestDB is left unchanged and the call still counts as
                            ' success.
                            Dim OIDMap As New IdMapping
                            'perform copy from TemplateDrawing to currentDrawing
                            DestDB.WblockCloneObjects(myObjectIDs, DestSymbTableID, OIDMap,
                                                      DuplicateRecordCloning.Ignore, False)

                            retval = True
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying objects from template drawing to current drawing" & vbCrLf &
                                                              "Fehler beim Kopieren von Vorlage zu aktueller DWG" & vbCrLf &
                                                              ObjectTypeName & ":" & Name & vbCrLf &
                                                              "<Name> does not exist / <Name> existiert nicht.",
                                                              Nothing, ErrorMsgType, False, Nothing)
                            retval = False
                        End If
                    End If

                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error copying objects from template drawing to current drawing" & vbCrLf &
                                                      "Fehler beim Kopieren von Vorlage in aktuelle DWG: " & ObjectTypeName & ":" & Name & ".",
                                                       ex, ErrorMsgType, False, Nothing)

                    retval = False
                Finally
                    ' Cleanup runs on every path: the transaction, if still open, then the side
                    ' database when not yet disposed.
                    If TmpTrAct IsNot Nothing Then
                        TmpTrAct.Dispose()
                        TmpTrAct = Nothing
                    End If
                    If TmpDB IsNot Nothing Then
                        If TmpDB.IsDisposed = False Then
                            TmpDB.Dispose()
                        End If
                        TmpDB = Nothing
                    End If

                End Try
            End If ' insertfile exists end

        Catch ex As Exception
            ' The outer Catch covers the checks above, such as a Nothing DifferentSourceFileName,
            ' and maps them to False with the same message as the inner Catch.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error copying objects from template drawing to current drawing" & vbCrLf &
                                              "Fehler beim Kopieren von Vorlage in aktuelle DWG: " & ObjectTypeName & ":" & Name & ".",
                                               ex, ErrorMsgType, False, Nothing)
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Offsets P by distance d in direction w, in radians from the X axis, within the XY plane, and
    ''' keeps Z. Example: P = (1, 2, 3), w = Math.PI / 2, d = 5 gives about (1, 7, 3).
    ''' </summary>
    Public Shared Function PolarPoint3D(ByVal P As Point3d, ByVal w As Double, ByVal d As Double) As Point3d
        PolarPoint3D = New Point3d(P.X + System.Math.Cos(w) * d, P.Y + System.Math.Sin(w) * d, P.Z)
    End Function
    ''' <summary>
    ''' Same offset in 2D. Example: P = (0, 0), w = 0, d = 2 gives (2, 0); a negative d moves the
    ''' point the opposite way.
    ''' </summary>
    Public Shared Function PolarPoint2D(ByVal P As Point2d, ByVal w As Double, ByVal d As Double) As Point2d
        PolarPoint2D = New Point2d(P.X + System.Math.Cos(w) * d, P.Y + System.Math.Sin(w) * d)
    End Function

    ''' <summary>
    ''' lets you compare and optional use wildcards against one list of values, from given Array
    ''' </summary>
    ''' <param name="Str"></param>
    ''' <param name="FilterArr">strings of list can contain standard wildcard-characters *,?</param>
    ''' <param name="CaseDependent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function isStringPartOfList(ByVal Str As String, ByVal FilterArr As Array, ByVal CaseDependent As Boolean) As Boolean
        ' True as soon as one entry of FilterArr matches Str. An empty or Nothing Str and a
        ' Nothing or empty array give False, and Nothing entries are skipped.
        Dim retYesItIs As Boolean = False

        If Not String.IsNullOrEmpty(Str) AndAlso
            Not FilterArr Is Nothing AndAlso FilterArr.Length > 0 Then
            ' For Each converts every element to String, so FilterArr is expected to hold strings.
            For Each valArr As String In FilterArr
                If Not valArr Is Nothing Then
                    ' An entry containing * or ? is matched with Like, e.g. "WALL*" matches
                    ' "Wall-01" when CaseDependent is False because both sides are upper-cased;
                    ' other entries need an exact match. In Like entries, # and brackets also act
                    ' as pattern characters.
                    If valArr.Contains("*") OrElse valArr.Contains("?") Then
                        'treat it as a wildcard
                        If CaseDependent Then
                            'Case dependent comparison
                            If Str Like valArr Then
                                'Hier steht "LIKE" und nicht "=" im Code!
                                retYesItIs = True
                            End If
                        Else
                            'NOT Case dependent comparison
                            If Str.ToUpper Like valArr.ToUpper Then
                                'Hier steht "LIKE" und nicht "=" im Code!
                                retYesItIs = True
                            End If
                        End If
                    Else
                        'treat it as normal string to compare to
                        If CaseDependent Then
                            'Case dependent comparison
                            If Str = valArr Then
                                retYesItIs = True
                            End If
                        Else
                            'NOT Case dependent comparison
                            If Str.ToUpper = valArr.ToUpper Then
                                retYesItIs = True
                            End If
                        End If
                    End If
                End If
                ' The loop stops at the first match, so the order of FilterArr does not change the
                ' result, only how long the scan takes.
                If retYesItIs = True Then
                    Exit For
                End If
            Next
        End If

        Return retYesItIs
    End Function


    ''' <summary>
    ''' Unlocks every locked layer of AcadDocDB inside the caller's TrAct and returns their names,
    ''' so reLockLayers can restore them after editing. The change becomes permanent only when the
    ''' caller commits TrAct; each layer is reopened for write one at a time while the table stays
    ''' open for read.
    ''' </summary>
    Public Shared Function unLockLayers(ByVal AcadDocDB As Database, ByVal TrAct As Transaction) As StringCollection
        Dim retVal As New StringCollection

        Dim acadLayerTab As LayerTable
        acadLayerTab = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)

        For Each layerID As ObjectId In acadLayerTab
            Dim currLayer As LayerTableRecord
            currLayer = TrAct.GetObject(layerID, OpenMode.ForRead)
            ' The name is taken from the record opened for read; upgrading the same layer to write
            ' through TrAct does not change it.
            If currLayer.IsLocked = True Then
                CType(TrAct.GetObject(layerID, OpenMode.ForWrite), LayerTableRecord).IsLocked = False
                retVal.Add(currLayer.Name)
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Locks again each layer whose name is in LockedLayers, normally the collection unLockLayers
    ''' returned. StringCollection.Contains compares exactly, so a layer renamed in between, or a
    ''' name differing only in case, stays unlocked; layers not in the list are left as they are.
    ''' </summary>
    Public Shared Sub reLockLayers(ByVal AcadDocDB As Database, ByVal TrAct As Transaction, ByVal LockedLayers As StringCollection)
        Dim acadLayerTab As LayerTable
        acadLayerTab = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)

        For Each layerID As ObjectId In acadLayerTab
            Dim currLayer As LayerTableRecord
            currLayer = TrAct.GetObject(layerID, OpenMode.ForRead)
            If LockedLayers.Contains(currLayer.Name) = True Then
                CType(TrAct.GetObject(layerID, OpenMode.ForWrite), LayerTableRecord).IsLocked = True
            End If
        Next
    End Sub

#End Region ' CADStuff

    ''' <summary>
    ''' Klasse für das Caching von Zeichnungsinfos bzw. Objekten einer Vorlagezeichnung wie Layer, Linetypes, Blocks, Textstyles etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TemplateDrawingInfo

        ''' <summary>
        ''' Per-table caches mapping trimmed, upper-cased record names to the record's Handle in the
        ''' template database. fillCacheFromTable fills them and findNameInTable reads them; the
        ''' handles refer to the template, not to any destination drawing.
        ''' </summary>
        Private pLayerTableRecords As SortedList(Of String, Handle) = Nothing
        Private pBlockTableRecords As SortedList(Of String, Handle) = Nothing
        Private pLineTypeTableRecords As SortedList(Of String, Handle) = Nothing
        Private pTextStyleTableRecords As SortedList(Of String, Handle) = Nothing
        Private pDimensionStyleTableRecords As SortedList(Of String, Handle) = Nothing

        ''' <summary>
        ''' Set True only when all five tables were read; isInCache reuses the instance only when
        ''' this is True and name and write time still match.
        ''' </summary>
        Private pTemplateIsCached As Boolean = False
        ''' <summary>
        ''' Cache key: the path as given and its last write time in getFileDateTimeStr's format; a
        ''' different name, letter case aside, or a newer save forces a reload.
        ''' </summary>
        Private pTemplateInCache_FileName As String = ""
        Private pTemplateInCache_SaveDateTime As String = ""

        ''' <summary>
        ''' A new instance starts with five empty lists and no cached file; isInCache creates a
        ''' fresh one before every reload.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'init. object collections
            pLayerTableRecords = New SortedList(Of String, Handle)
            pBlockTableRecords = New SortedList(Of String, Handle)
            pLineTypeTableRecords = New SortedList(Of String, Handle)
            pTextStyleTableRecords = New SortedList(Of String, Handle)
            pDimensionStyleTableRecords = New SortedList(Of String, Handle)

        End Sub

        ''' <summary>
        ''' Single cache shared by the whole process; it holds at most one template at a time, so
        ''' alternating between two drawings reloads the file on each switch.
        ''' </summary>
        Private Shared mySharedInstance As TemplateDrawingInfo

        ''' <summary>
        ''' Returns the block's handle in the cached template, or a default Handle when the name is
        ''' absent or the file cannot be cached; the callers here test the result's ToString against
        ''' "0". Anonymous, xref, overlay and layout blocks are never in the cache.
        ''' </summary>
        Public Shared Function findBlockNameInTemplate(ByVal TemplateDwgName As String, ByVal BlockName As String) As Handle
            Dim retHandle As New Handle

            ' isInCache may read the whole template from disk on this call; once cached, the
            ' lookup is a sorted-list search in memory.
            If isInCache(TemplateDwgName) Then
                If Not mySharedInstance Is Nothing Then
                    retHandle = mySharedInstance.findNameInTable(BlockName, mySharedInstance.pBlockTableRecords)
                End If
            Else
                'error - template file not found
            End If

            Return retHandle
        End Function


        ''' <summary>
        ''' Same pattern as findBlockNameInTemplate, against the cached layer names.
        ''' </summary>
        Public Shared Function findLayerNameInTemplate(ByVal TemplateDwgName As String, ByVal LayerName As String) As Handle
            Dim retHandle As New Handle

            If isInCache(TemplateDwgName) Then
                If Not mySharedInstance Is Nothing Then
                    retHandle = mySharedInstance.findNameInTable(LayerName, mySharedInstance.pLayerTableRecords)
                End If
            Else
                'error - template file not found
            End If

            Return retHandle
        End Function

        ''' <summary>
        ''' Same pattern, against the cached linetype names.
        ''' </summary>
        Public Shared Function findLinetypeNameInTemplate(ByVal TemplateDwgName As String, ByVal LinetypeName As String) As Handle
            Dim retHandle As New Handle

            If isInCache(TemplateDwgName) Then
                If Not mySharedInstance Is Nothing Then
                    retHandle = mySharedInstance.findNameInTable(LinetypeName, mySharedInstance.pLineTypeTableRecords)
                End If
            Else
                'error - template file not found
            End If

            Return retHandle
        End Function

        ''' <summary>
        ''' Same pattern, against the cached text style names.
        ''' </summary>
        Public Shared Function findTextstyleNameInTemplate(ByVal TemplateDwgName As String, ByVal TextstyleName As String) As Handle
            Dim retHandle As New Handle

            If isInCache(TemplateDwgName) Then
                If Not mySharedInstance Is Nothing Then
                    retHandle = mySharedInstance.findNameInTable(TextstyleName, mySharedInstance.pTextStyleTableRecords)
                End If
            Else
                'error - template file not found
            End If

            Return retHandle
        End Function

        ''' <summary>
        ''' Same pattern, against the cached dimension style names.
        ''' </summary>
        Public Shared Function findDimensionstyleNameInTemplate(ByVal TemplateDwgName As String, ByVal DimensionstyleName As String) As Handle
            Dim retHandle As New Handle

            If isInCache(TemplateDwgName) Then
                If Not mySharedInstance Is Nothing Then
                    retHandle = mySharedInstance.findNameInTable(DimensionstyleName, mySharedInstance.pDimensionStyleTableRecords)
                End If
            Else
                'error - template file not found
            End If

            Return retHandle
        End Function

        ''' <summary>
        ''' Makes sure mySharedInstance holds TemplateDwgName and reports whether its lists can be
        ''' used. The name must end in .DWG or .DWT in any case and the file must exist; otherwise
        ''' False is returned and the current cache is left alone.
        ''' </summary>
        Private Shared Function isInCache(ByVal TemplateDwgName As String) As Boolean
            Dim retCached As Boolean = False

            'ok Path und Filename sind angegeben
            If Not TemplateDwgName Is Nothing AndAlso TemplateDwgName.Length > 0 Then
                If TemplateDwgName.ToUpper.EndsWith(".DWG") OrElse
                    TemplateDwgName.ToUpper.EndsWith(".DWT") Then
                    If My.Computer.FileSystem.FileExists(TemplateDwgName) Then
                        'Path und File vorhanden, also intelligenter Import möglich

                        'check if shared object initialized 
                        If mySharedInstance Is Nothing Then
                            ' The shared instance is created on first use by a valid file name;
                            ' invalid names never create it.
                            mySharedInstance = New TemplateDrawingInfo
                        End If

                        'check if file is already in cache
                        If mySharedInstance.pTemplateIsCached Then
                            ' File names are compared upper-cased, so "Template.dwt" and
                            ' "TEMPLATE.DWT" hit the same cache, while a different relative
                            ' spelling of the same file causes a reload.
                            If mySharedInstance.pTemplateInCache_FileName.ToUpper = TemplateDwgName.ToUpper Then
                                ' The write time is read from disk on every call, so saving the
                                ' template invalidates the cache at the next lookup.
                                If mySharedInstance.pTemplateInCache_SaveDateTime = getFileDateTimeStr(TemplateDwgName) Then
                                    'the cached template file is the same as the new one ergo use it.
                                    'Daher nur Blöcke, Layer, Linetypes etc. welche noch nicht in Aktzeichnung vorhanden sind importieren.
                                    retCached = True
                                End If
                            End If
                        End If

                        'if file not in cache then abgleich /init. vorbereiten/erstellen
                        If Not retCached Then
                            ' A re-read starts from empty lists, so names gone from the file are gone from the cache.
                            mySharedInstance = New TemplateDrawingInfo
                            ' When fillCache fails the new instance keeps pTemplateIsCached False,
                            ' so this call returns False and the next call tries the file again.
                            retCached = mySharedInstance.fillCache(TemplateDwgName)
                        End If

                    End If

                End If
            End If

            Return retCached
        End Function

        ''' <summary>
        ''' Reads TemplateDwgName into a side database and fills the five lists in a fixed order:
        ''' layers, blocks, linetypes, text styles, dimension styles. Each table runs only if the
        ''' previous one succeeded; the side database is disposed in Finally in every case.
        ''' </summary>
        Private Function fillCache(ByVal TemplateDwgName As String) As Boolean
            Dim retOK As Boolean = False

            'ok Path und Filename sind angegeben
            If Not TemplateDwgName Is Nothing AndAlso TemplateDwgName.Length > 0 Then
                If TemplateDwgName.ToUpper.EndsWith(".DWG") OrElse
                    TemplateDwgName.ToUpper.EndsWith(".DWT") Then
                    'Path und File vorhanden, also intelligenter Import möglich

                    'load TemplateFile in cache
                    Dim SourceDB As Database = Nothing
                    Dim SourceDbTrAct As Transaction = Nothing
                    Try
                        SourceDB = New Database(False, True)
                        ' Opened for read with sharing allowed; CloseInput(True) then closes the
                        ' file, so only the in-memory copy is read afterwards.
                        SourceDB.ReadDwgFile(TemplateDwgName, FileOpenMode.OpenForReadAndAllShare, True, Nothing)
                        SourceDB.CloseInput(True)

                        'get btr for copy
                        SourceDbTrAct = SourceDB.TransactionManager.StartOpenCloseTransaction()
                        retOK = True

                        '####### cache layerTable from templatefile
                        If retOK Then
                            retOK = fillCacheFromTable(SourceDB.LayerTableId, SourceDbTrAct, pLayerTableRecords)
                        End If
                        '####### cache BlockTable from templatefile
                        If retOK Then
                            retOK = fillCacheFromTable(SourceDB.BlockTableId, SourceDbTrAct, pBlockTableRecords)
                        End If
                        '####### cache LineTypeTable from templatefile
                        If retOK Then
                            retOK = fillCacheFromTable(SourceDB.LinetypeTableId, SourceDbTrAct, pLineTypeTableRecords)
                        End If
                        '####### cache TextStyleTable from templatefile
                        If retOK Then
                            retOK = fillCacheFromTable(SourceDB.TextStyleTableId, SourceDbTrAct, pTextStyleTableRecords)
                        End If
                        '####### cache DimStyleTable from templatefile
                        If retOK Then
                            retOK = fillCacheFromTable(SourceDB.DimStyleTableId, SourceDbTrAct, pDimensionStyleTableRecords)
                        End If

                        ' Only with all five tables read are the file name and write time stored;
                        ' a partial fill leaves pTemplateIsCached False and the cache is not
                        ' reused.
                        If retOK Then
                            pTemplateIsCached = True
                            pTemplateInCache_FileName = TemplateDwgName
                            pTemplateInCache_SaveDateTime = getFileDateTimeStr(TemplateDwgName)
                        End If
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading template file into cache / Fehler beim Lesen der Vorlage in den Cache: '" & TemplateDwgName & "'",
                                                          ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False, Nothing)
                        ' A read failure is logged as a critical error with the file name and
                        ' makes the whole fill count as failed.
                        retOK = False
                    Finally
                        If SourceDbTrAct IsNot Nothing Then
                            SourceDbTrAct.Dispose()
                            SourceDbTrAct = Nothing
                        End If
                        If SourceDB IsNot Nothing Then
                            SourceDB.Dispose()
                            SourceDB = Nothing
                        End If
                    End Try
                End If
            End If

            Return retOK
        End Function

        ''' <summary>
        ''' Adds every eligible record of the table TableID to DestObjectColl under its trimmed,
        ''' upper-cased name. Proxy records are skipped, and block records count only when they are
        ''' not anonymous, not from an external or overlay reference and not a layout. An invalid or
        ''' erased table id logs a critical message and returns False.
        ''' </summary>
        Private Function fillCacheFromTable(ByRef TableID As ObjectId, ByRef TrAct As Transaction, ByRef DestObjectColl As SortedList(Of String, Handle)) As Boolean
            Dim retOK As Boolean = False

            Dim sourceSymbolTable As SymbolTable = Nothing
            Try

                ' DestObjectColl is ByRef, so a Nothing list is replaced by a new one and the
                ' caller's field receives it.
                If DestObjectColl Is Nothing Then
                    DestObjectColl = New SortedList(Of String, Handle)
                End If

                If TableID.IsValid AndAlso Not TableID.IsErased Then
                    'get Symboltable for copy
                    sourceSymbolTable = TrAct.GetObject(TableID, OpenMode.ForRead)

                    'check if source contains this element
                    For Each sSymDefID As ObjectId In sourceSymbolTable

                        ' Invalid or erased ids are skipped without a message; the table still
                        ' counts as read.
                        If sSymDefID.IsValid AndAlso Not sSymDefID.IsErased Then
                            'only take real block definitions (not anonymous or bricscad-xref-blocks)

                            Using sSymDef As SymbolTableRecord = TrAct.GetObject(sSymDefID, OpenMode.ForRead)

                                'check if the block is a proper dwg block (and not a Proxy)
                                Dim includeObject As Boolean = True

                                If sSymDef.IsAProxy Then
                                    includeObject = False
                                ElseIf TypeOf sSymDef Is BlockTableRecord Then
                                    Dim btr As BlockTableRecord = sSymDef
                                    ' Layout blocks such as the model space block are excluded
                                    ' here, so only insertable named blocks end up in the block
                                    ' cache.
                                    includeObject = (btr.IsAnonymous = False AndAlso
                                                     btr.IsFromExternalReference = False AndAlso
                                                     btr.IsFromOverlayReference = False AndAlso
                                                     btr.IsLayout = False)
                                End If

                                If includeObject Then
                                    'add to cache Obj
                                    If Not DestObjectColl.ContainsKey(getKeyFromName(sSymDef.Name)) Then
                                        ' The ContainsKey test keeps the first record whose key
                                        ' matches, so Add never throws on a repeated key.
                                        DestObjectColl.Add(getKeyFromName(sSymDef.Name), sSymDef.Handle)
                                    End If
                                End If
                            End Using
                        End If
                    Next

                    retOK = True
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading symboltable into cache, symboltableid = invalid / Fehler beim Lesen des Symbtables in den Cache, SymbTableID ungültig.",
                                                      Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False, Nothing)
                    retOK = False
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading symboltable into cache / Fehler beim Lesen des Symbtables in den Cache.",
                                                  ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.CriticalError, False, Nothing)
                retOK = False
            Finally
                'close Symboltable
                If sourceSymbolTable IsNot Nothing Then
                    ' The table object is disposed in Finally whether or not the scan succeeded.
                    If sourceSymbolTable.IsDisposed = False Then
                        sourceSymbolTable.Dispose()
                    End If
                    sourceSymbolTable = Nothing
                End If
            End Try

            Return retOK
        End Function

        ''' <summary>
        ''' Looks up Name under the same key getKeyFromName builds, e.g. " door " finds the entry
        ''' stored for "Door". Nothing, blank names and a Nothing list return a default Handle.
        ''' </summary>
        Private Function findNameInTable(ByVal Name As String, ByRef ObjectColl As SortedList(Of String, Handle)) As Handle
            Dim retHandle As New Handle

            If Not Name Is Nothing AndAlso
                Name.Trim.Length > 0 Then
                If Not ObjectColl Is Nothing Then
                    If ObjectColl.ContainsKey(getKeyFromName(Name)) Then
                        retHandle = ObjectColl.Item(getKeyFromName(Name))
                    End If
                End If
            End If

            Return retHandle
        End Function

        ''' <summary>
        ''' Keys ignore surrounding spaces and letter case; fillCacheFromTable and findNameInTable
        ''' must both use this function for lookups to match.
        ''' </summary>
        Private Shared Function getKeyFromName(ByVal Name As String) As String
            Return Name.Trim.ToUpper
        End Function


        ''' <summary>
        ''' Formats the file's last write time as 16 digits: four-digit year, month, day, 24-hour
        ''' hour, minute, second and hundredths of a second. Equal text means an unchanged file for
        ''' isInCache; a missing file gives an empty string.
        ''' </summary>
        Private Shared Function getFileDateTimeStr(ByVal FileName As String) As String
            'formatierten Datum/ZeitStempel für Vergleich zurückliefern classInstance.pTemplateInCache_FileName
            Dim retTxt As String = ""
            If My.Computer.FileSystem.FileExists(FileName) Then
                Dim fSavetime As Date = My.Computer.FileSystem.GetFileInfo(FileName).LastWriteTime

                retTxt = Format(fSavetime, "yyyyMMddHHmmssff")
            End If
            Return retTxt
        End Function

    End Class


    ''' <summary>
    ''' Klasse für Farbconvertierungen von Color zu String und wieder zurück.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CBoxTypeConverters
        ''' <summary>
        ''' Converts colors of one format to other
        ''' </summary>
        ''' <param name="ColStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ColorStrToColor(ByVal ColStr As String) As Color
            ' Accepts "byLayer" or "byBlock" in any case, a single ACI number such as "1", or an
            ' RGB triple separated by commas or semicolons such as "255;128;0". ColStr must not be
            ' Nothing, since ToUpper is called on it.
            Dim ColString As String = ColStr.ToUpper.Trim.Replace(";", ",")
            Dim retColor As Color = Nothing

            Select Case ColString
                Case "BYLAYER"
                    ' ByLayer is built with index 256 and ByBlock with index 0; ColorToColorStr
                    ' turns them back into "byLayer" and "byBlock".
                    retColor = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                Case "BYBLOCK"
                    retColor = Color.FromColorIndex(ColorMethod.ByBlock, 0)
                Case Else
                    If ColString.IndexOf(",") < 0 Then
                        ' Val reads the leading number and gives 0 for text that starts with none,
                        ' e.g. "7" gives ACI 7 and "red" gives ACI 0; CShort fails for values
                        ' outside the Short range.
                        retColor = Color.FromColorIndex(ColorMethod.ByAci, CShort(Val(ColString)))
                    Else
                        Dim ColorStrArr() As String = Split(ColString, ",")
                        ' Only the first three parts are used; CByte throws for a part that is not
                        ' numeric or lies outside 0 to 255, and indexing fails when fewer than
                        ' three parts exist.
                        retColor = Color.FromRgb(CByte(ColorStrArr(0)), CByte(ColorStrArr(1)), CByte(ColorStrArr(2)))
                    End If
            End Select

            Return retColor
        End Function

        ''' <summary>
        ''' Converts colors of one format to other
        ''' </summary>
        ''' <param name="Col"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ColorToColorStr(ByVal Col As Color) As String
            ' Produces the text ColorStrToColor reads back: "byLayer", "byBlock", the ACI index,
            ' or "R,G,B". Nothing gives "byLayer". Example: RGB 255, 128, 0 gives "255,128,0".
            Dim retColorStr As String = "byLayer"

            If Not Col Is Nothing Then
                If Col.IsByLayer Then
                    retColorStr = "byLayer"
                ElseIf Col.IsByBlock Then
                    retColorStr = "byBlock"
                ElseIf Col.IsByAci Then
                    retColorStr = Col.ColorIndex.ToString
                Else
                    retColorStr = Col.ColorValue.R.ToString &
                                  "," & Col.ColorValue.G.ToString &
                                  "," & Col.ColorValue.B.ToString
                End If
            Else
                retColorStr = "byLayer"
            End If

            Return retColorStr
        End Function


        ''' <summary>
        ''' Klasse für Dialogführung zur Farbauswahl
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcColorConverter
            Inherits UITypeEditor

            ''' <summary>
            ''' Modal style makes the property grid show a button that calls EditValue.
            ''' </summary>
            Public Overloads Overrides Function GetEditStyle(ByVal Context As ITypeDescriptorContext) _
                                                As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function 'GetEditStyle

            ''' <summary>
            ''' Opens the platform colour dialog with the ACI and true colour tabs and the
            ''' ByBlock/ByLayer choices, preset to the current value. OK returns the picked colour;
            ''' Cancel, a missing editor service or an exception returns the value passed in.
            ''' </summary>
            Public Overloads Overrides Function EditValue(ByVal Context As ITypeDescriptorContext,
                                                          ByVal Provider As IServiceProvider,
                                                          ByVal Value As Object) As Object
                Dim cVal As Color = CType(Value, Color)

                Try
                    ' The editor service is only tested for presence; the dialog itself is shown
                    ' on its own with ShowDialog.
                    Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(Provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

                    If Not editorService Is Nothing Then
                        'set color
                        Dim colorDialog As New ColorDialog
                        colorDialog.SetDialogTabs(ColorDialog.ColorTabs.ACITab Or ColorDialog.ColorTabs.TrueColorTab)
                        colorDialog.Color = cVal
                        colorDialog.IncludeByBlockByLayer = True

                        If colorDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                            cVal = colorDialog.Color
                        End If
                    End If
                Catch ex As Exception
                    cVal = TryCast(Value, Color)
                End Try

                Return cVal
            End Function 'EditValue
        End Class 'AcColorConverter

        ''' <summary>
        ''' Klasse für Dialogführung zur Strichstärkenauswahl
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcLineweightConverter
            Inherits StringConverter

            ''' <summary>
            ''' Parallel arrays: pLineWeightsToUse(i) is shown as pLineWeightsToShow(i), so both
            ''' must keep the same length, 26, and the same order, e.g. index 9 pairs LineWeight025
            ''' with "0.25".
            ''' </summary>
            Private pLineWeightsToUse() As LineWeight = {LineWeight.ByLayer, LineWeight.ByBlock, LineWeight.LineWeight000,
                                                         LineWeight.LineWeight005, LineWeight.LineWeight009,
                                                         LineWeight.LineWeight013, LineWeight.LineWeight015,
                                                         LineWeight.LineWeight018, LineWeight.LineWeight020,
                                                         LineWeight.LineWeight025, LineWeight.LineWeight030,
                                                         LineWeight.LineWeight035, LineWeight.LineWeight040,
                                                         LineWeight.LineWeight050, LineWeight.LineWeight053,
                                                         LineWeight.LineWeight060, LineWeight.LineWeight070,
                                                         LineWeight.LineWeight080, LineWeight.LineWeight090,
                                                         LineWeight.LineWeight100, LineWeight.LineWeight106,
                                                         LineWeight.LineWeight120, LineWeight.LineWeight140,
                                                         LineWeight.LineWeight158, LineWeight.LineWeight200,
                                                         LineWeight.LineWeight211
                                                         }
            ''' <summary>
            ''' Labels are millimetres with two decimals, while the LineWeight members count
            ''' hundredths of a millimetre, so "0.25" stands for LineWeight025.
            ''' </summary>
            Private pLineWeightsToShow() As String = {"ByLayer", "ByBlock", "0.00", "0.05", "0.09", "0.13", "0.15", "0.18", "0.20", "0.25",
                                                      "0.30", "0.35", "0.40", "0.50", "0.53", "0.60", "0.70", "0.80", "0.90", "1.00",
                                                      "1.06", "1.20", "1.40", "1.58", "2.00", "2.11"
                                                      }

            'Combobox is not editable, just pick-list.
            Public Overloads Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                ' Supported and exclusive together make the grid offer a drop-down list of the
                ' standard values only.
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            'Return the collection containing the values to display.
            Public Overloads Overrides Function GetStandardValues(context As ITypeDescriptorContext) _
                                                As StandardValuesCollection
                ' The grid receives LineWeight values; ConvertTo below turns each into its label
                ' for display.
                Return New StandardValuesCollection(pLineWeightsToUse)
            End Function

            Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                                            culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object
                Dim retLineWght As LineWeight = LineWeight.ByLayer

                ' Maps a label back to its LineWeight by position; a label not in the list, e.g.
                ' "0.33", gives ByLayer.
                For ictr As Integer = pLineWeightsToUse.GetLowerBound(0) To pLineWeightsToUse.GetUpperBound(0)
                    If pLineWeightsToShow(ictr) = CType(value, String) Then
                        retLineWght = pLineWeightsToUse(ictr)
                        Exit For
                    End If
                Next

                Return retLineWght

            End Function

            Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                                          culture As System.Globalization.CultureInfo,
                                                          value As Object, destinationType As Type) As Object
                Dim retLineWghtSTR As String = "ByLayer"

                For ictr As Integer = pLineWeightsToUse.GetLowerBound(0) To pLineWeightsToUse.GetUpperBound(0)
                    ' Compares Val(value) with each member's numeric value, e.g. 25 gives "0.25";
                    ' with no match the label is "ByLayer".
                    If pLineWeightsToUse(ictr) = Val(value) Then
                        retLineWghtSTR = pLineWeightsToShow(ictr)
                        Exit For
                    End If
                Next

                Return retLineWghtSTR

            End Function

        End Class 'AcLineweightConverter

        ''' <summary>
        ''' Klasse für das Anzeigen der AutoCAD-Versionen und FileFormate (als Pick-list anzeigen)
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcFileVersionConverter
            Inherits StringConverter

            ''' <summary>
            ''' Parallel to pDwgVersionsToShow: "Neueste" stands for AC1032 and the year labels for
            ''' the other formats, in the same order.
            ''' </summary>
            Private pDwgVersionsToUse() As DwgVersion = {DwgVersion.AC1032,
                                                         DwgVersion.AC1027,
                                                         DwgVersion.AC1024,
                                                         DwgVersion.AC1021,
                                                         DwgVersion.AC1015
                                                         }
            Private pDwgVersionsToShow() As String = {"Neueste", "2013-dwg", "2010-dwg", "2007-dwg", "2000-dwg"}

            'Combobox is not editable, just pick-list.
            Public Overloads Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            'Return the collection containing the values to display.
            Public Overloads Overrides Function GetStandardValues(context As ITypeDescriptorContext) _
                                                As StandardValuesCollection
                Return New StandardValuesCollection(pDwgVersionsToUse)
            End Function

            Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                                            culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object

                ' A label not in the list falls back to AC1032, the first entry.
                Dim retFileFormat As DwgVersion = DwgVersion.AC1032

                For ictr As Integer = pDwgVersionsToUse.GetLowerBound(0) To pDwgVersionsToUse.GetUpperBound(0)
                    If pDwgVersionsToShow(ictr) = CType(value, String) Then
                        retFileFormat = pDwgVersionsToUse(ictr)
                        Exit For
                    End If
                Next

                Return retFileFormat

            End Function

            Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                                          culture As System.Globalization.CultureInfo,
                                                          value As Object, destinationType As Type) As Object

                Dim retFileFormatSTR As String = "ByLayer"

                For ictr As Integer = pDwgVersionsToUse.GetLowerBound(0) To pDwgVersionsToUse.GetUpperBound(0)
                    ' Compares Val(value) with each DwgVersion's numeric value and returns the
                    ' label at the matching position.
                    If pDwgVersionsToUse(ictr) = Val(value) Then
                        retFileFormatSTR = pDwgVersionsToShow(ictr)
                        Exit For
                    End If
                Next

                Return retFileFormatSTR

            End Function

        End Class 'AcFileVersionConverter

        ''' <summary>
        ''' Klasse für das Anzeigen des ByLayer-Values (als Pick-list anzeigen)
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcXrefPathtypeConverter
            Inherits StringConverter

            ''' <summary>
            ''' Two parallel arrays: "absolut" maps to AbsolutePath and "relativ" to RelativePath.
            ''' </summary>
            Private pOptionsToUse() As PathOption = {PathOption.AbsolutePath, PathOption.RelativePath}
            Private pOptionsToShow() As String = {"absolut", "relativ"}

            'Combobox is not editable, just pick-list.
            Public Overloads Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            'Return the collection containing the values to display.
            Public Overloads Overrides Function GetStandardValues(context As ITypeDescriptorContext) _
                                                As StandardValuesCollection
                Return New StandardValuesCollection(pOptionsToUse)
            End Function

            Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                                            culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object
                ' A label not in the list gives AbsolutePath.
                Dim retPathOption As PathOption = PathOption.AbsolutePath

                For ictr As Integer = pOptionsToUse.GetLowerBound(0) To pOptionsToUse.GetUpperBound(0)
                    If pOptionsToShow(ictr) = CType(value, String) Then
                        retPathOption = pOptionsToUse(ictr)
                        Exit For
                    End If
                Next

                Return retPathOption

            End Function

            Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                                          culture As System.Globalization.CultureInfo,
                                                          value As Object, destinationType As Type) As Object

                Dim retPathOptionSTR As String = "ByLayer"

                For ictr As Integer = pOptionsToUse.GetLowerBound(0) To pOptionsToUse.GetUpperBound(0)
                    ' Compares Val(value) with each PathOption's numeric value and returns the
                    ' label at the same position.
                    If pOptionsToUse(ictr) = Val(value) Then
                        retPathOptionSTR = pOptionsToShow(ictr)
                        Exit For
                    End If
                Next

                Return retPathOptionSTR

            End Function

        End Class 'AcXrefPathtypeConverter

        ''' <summary>
        ''' Klasse für das Anzeigen der ByLayer-Values (als Pick-list anzeigen)
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcTextAlignmentConverter
            Inherits StringConverter

            ''' <summary>
            ''' Two-letter codes, vertical then horizontal: L, M or U for lower, middle or upper and
            ''' L, C or R for left, centre or right, e.g. "MC" is shown as "Middle-Centered". Both
            ''' label arrays share this order.
            ''' </summary>
            Private pAlignmentsToUse() As String = {"LL", "LC", "LR", "ML", "MC", "MR", "UL", "UC", "UR"}
            Private pAlignmentsToShowDE() As String = {"Unten-Links", "Unten-Zentriert", "Unten-Rechts",
                                                       "Mitte-Links", "Mitte-Zentriert", "Mitte-Rechts",
                                                       "Oben-Links", "Oben-Zentriert", "Oben-Rechts"}
            Private pAlignmentsToShowEN() As String = {"Lower-Left", "Lower-Centered", "Lower-Right",
                                                       "Middle-Left", "Middle-Centered", "Middle-Right",
                                                       "Upper-Left", "Upper-Centered", "Upper-Right"}

            'Combobox is not editable, just pick-list.
            Public Overloads Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            'Return the collection containing the values to display.
            Public Overloads Overrides Function GetStandardValues(context As ITypeDescriptorContext) _
                                                As StandardValuesCollection
                Return New StandardValuesCollection(pAlignmentsToUse)
            End Function

            Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                                            culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object
                Dim retAlignment As String = ""

                ' The label set follows the current language, so a German label while English is
                ' active does not match and ConvertFrom returns an empty string.
                Dim ShowArr() As String = pAlignmentsToShowEN
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ShowArr = pAlignmentsToShowDE
                End If

                For ictr As Integer = pAlignmentsToUse.GetLowerBound(0) To pAlignmentsToUse.GetUpperBound(0)
                    If ShowArr(ictr) = CType(value, String) Then
                        retAlignment = pAlignmentsToUse(ictr)
                        Exit For
                    End If
                Next

                Return retAlignment

            End Function

            Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                                          culture As System.Globalization.CultureInfo,
                                                          value As Object, destinationType As Type) As Object

                ' Unknown codes fall back to "LL", the code itself rather than a label.
                Dim retAlignmentSTR As String = "LL"

                For ictr As Integer = pAlignmentsToUse.GetLowerBound(0) To pAlignmentsToUse.GetUpperBound(0)
                    If pAlignmentsToUse(ictr) = CType(value, String) Then
                        ' The label is chosen per call, so switching the language changes what the
                        ' grid shows without recreating the converter.
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            retAlignmentSTR = pAlignmentsToShowDE(ictr)
                        Else
                            retAlignmentSTR = pAlignmentsToShowEN(ictr)
                        End If
                        Exit For
                    End If
                Next

                Return retAlignmentSTR

            End Function

        End Class 'AcTextAlignmentConverter

        ''' <summary>
        ''' Klasse für das Anzeigen der ByLayer-Values (als Pick-list anzeigen)
        ''' </summary>
        ''' <remarks></remarks>
        Public Class AcSymbolTableConverter
            Inherits StringConverter

            ''' <summary>
            ''' Thirteen internal table names; pValuesToShowDE and pValuesToShowEN give the labels
            ''' at the same positions, e.g. "Blocks" shows as "Blöcke" in German.
            ''' </summary>
            Private pValuesToUse() As String = {"Layer", "Blocks", "Linetypes", "Textstyles", "Dimensionstyles", "Reg-Apps",
                                                "Views", "UCS", "Groups", "Layouts", "Materials", "MLeaderStyles", "MLStyles"}
            Private pValuesToShowDE() As String = {"Layer", "Blöcke", "Linientypen", "Textstile", "Bemaßungsstile", "Reg-Apps",
                                                   "Ansichten", "BKS", "Gruppen", "Layouts", "Materialien", "MLeaderstile", "Multilinienstile"}
            Private pValuesToShowEN() As String = {"Layer", "Blocks", "Linetypes", "Textstyles", "Dimensionstyles", "Reg-Apps",
                                                   "Views", "UCS", "Groups", "Layouts", "Materials", "MLeaderStyles", "Multiline-Styles"}

            'Combobox is not editable, just pick-list.
            Public Overloads Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
                Return True
            End Function

            'Return the collection containing the values to display.
            Public Overloads Overrides Function GetStandardValues(context As ITypeDescriptorContext) _
                                                As StandardValuesCollection
                Return New StandardValuesCollection(pValuesToUse)
            End Function

            Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext,
                                                            culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object
                Dim retSymbolTable As String = ""

                ' Labels are matched in the current language only; an unmatched label gives an
                ' empty string.
                Dim ShowArr() As String = pValuesToShowEN
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ShowArr = pValuesToShowDE
                End If

                For ictr As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                    If ShowArr(ictr) = CType(value, String) Then
                        retSymbolTable = pValuesToUse(ictr)
                        Exit For
                    End If
                Next

                Return retSymbolTable

            End Function

            Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext,
                                                          culture As System.Globalization.CultureInfo,
                                                          value As Object, destinationType As Type) As Object

                ' An unknown value shows as an empty label.
                Dim retSymbolTableSTR As String = ""

                For ictr As Integer = pValuesToUse.GetLowerBound(0) To pValuesToUse.GetUpperBound(0)
                    If pValuesToUse(ictr) = CType(value, String) Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            retSymbolTableSTR = pValuesToShowDE(ictr)
                        Else
                            retSymbolTableSTR = pValuesToShowEN(ictr)
                        End If
                        Exit For
                    End If
                Next

                Return retSymbolTableSTR

            End Function

        End Class 'AcSymbolTableConverter

        ''' <summary>
        ''' Reports a modal edit style only; EditValue is inherited from UITypeEditor, which returns
        ''' the value it is given.
        ''' </summary>
        Public Class AcLineTypeConverter
            Inherits UITypeEditor

            Public Overrides Function GetEditStyle(ByVal Context As ITypeDescriptorContext) _
                                                                As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function

        End Class 'AcLineTypeConverter

        ''' <summary>
        ''' Klasse für Selektion von DWG- und/oder DWT-Dateien vorhandener (OpenFileDialog).
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_DWGDWT_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Sets the filter before the dialog opens: .dwg and .dwt as separate entries, with
            ''' German labels when the language starts with "DE". CheckFileExists requires an
            ''' existing file and Multiselect is off, so exactly one path comes back.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "DWG-Dateien (*.dwg)|*.dwg|VorlageDateien (*.dwt)|*.dwt"
                Else
                    openFileDialog.Filter = "DWG-Files (*.dwg)|*.dwg|Template-Files (*.dwt)|*.dwt"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_DWGDWT_OPEN


        ''' <summary>
        ''' Klasse für Selektion von DWG-Dateien vorhandener (OpenFileDialog).
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_DWG_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Like the DWG/DWT editor, but offering .dwg files only.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "DWG-Dateien (*.dwg)|*.dwg"
                Else
                    openFileDialog.Filter = "DWG-Files (*.dwg)|*.dwg"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False

            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_DWG_OPEN

        ''' <summary>
        ''' Klasse für Selektion von IFC-Dateien vorhandener (OpenFileDialog).
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_IFC_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .ifc and .ifczip as separate filter entries; one existing file must be
            ''' picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "IFC-Dateien (*.ifc)|*.ifc|IFC Zip-Dateien (*.ifczip)|*.ifczip"
                Else
                    openFileDialog.Filter = "IFC-Files (*.ifc)|*.ifc|IFC Zip-Files (*.ifczip)|*.ifczip"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False

            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_IFC_OPEN

        ''' <summary>
        ''' Klasse für Selektion von DWG-DateiSpeicherpfaden (OpenFileDialog).
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_DWG_CREATE
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' For a path still to be written: CheckPathExists keeps the folder real while
            ''' CheckFileExists is False, so a new file name is accepted.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "DWG-Dateien (*.dwg)|*.dwg"
                Else
                    openFileDialog.Filter = "DWG-Files (*.dwg)|*.dwg"
                End If
                openFileDialog.CheckPathExists = True
                openFileDialog.CheckFileExists = False
                openFileDialog.Multiselect = False

            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_DWG_CREATE

        ''' <summary>
        ''' Klasse für Selektion von CFG, TXT und/oder CSV-Dateipfade.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_CFG_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .cfg, .txt and .csv as three filter entries; one existing file must be
            ''' picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "CFG-Dateien (*.cfg)|*.cfg|TXT-Dateien (*.txt)|*.txt|CSV-Dateien (*.csv)|*.csv"
                Else
                    openFileDialog.Filter = "CFG-Files (*.cfg)|*.cfg|TXT-Files (*.txt)|*.txt|CSV-Files (*.csv)|*.csv"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_CFG_OPEN

        ''' <summary>
        ''' Klasse für Selektion von CSV-Dateipfade.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_CSV_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .csv files only; one existing file must be picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "CSV-Dateien (*.csv)|*.csv"
                Else
                    openFileDialog.Filter = "CSV-Files (*.csv)|*.csv"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_CSV_OPEN


        ''' <summary>
        ''' Klasse für Selektion von XLSX-Dateipfade.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_XLSX_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .xlsx files only; one existing file must be picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "Excel Datei|*.xlsx"
                Else
                    openFileDialog.Filter = "Excel File|*.xlsx"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_XLSX_OPEN

        ''' <summary>
        ''' Like the XLSX open editor, but CheckFileExists is False so a new file name in an
        ''' existing folder is accepted.
        ''' </summary>
        Public Class FileSelectTypeEditor_XLSX_CREATE
            Inherits Windows.Forms.Design.FileNameEditor

            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "Excel Datei|*.xlsx"
                Else
                    openFileDialog.Filter = "Excel File|*.xlsx"
                End If
                openFileDialog.CheckPathExists = True
                openFileDialog.CheckFileExists = False
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_XLSX_CREATE

        ''' <summary>
        ''' Klasse für Selektion von DOCX-Dateipfade.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_DOCX_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .docx files only; one existing file must be picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "Word Datei|*.docx"
                Else
                    openFileDialog.Filter = "Word File|*.docx"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_DOCX_OPEN

        ''' <summary>
        ''' Like the DOCX open editor, but a new file name in an existing folder is accepted.
        ''' </summary>
        Public Class FileSelectTypeEditor_DOCX_CREATE
            Inherits Windows.Forms.Design.FileNameEditor

            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "Word Datei|*.docx"
                Else
                    openFileDialog.Filter = "Word File|*.docx"
                End If
                openFileDialog.CheckPathExists = True
                openFileDialog.CheckFileExists = False
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_DOCX_CREATE

        ''' <summary>
        ''' Klasse für Selektion von SHP-Dateipfade.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FileSelectTypeEditor_SHP_OPEN
            Inherits Windows.Forms.Design.FileNameEditor

            ''' <summary>
            ''' Offers .shp files only; one existing file must be picked.
            ''' </summary>
            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "SHP Datei|*.shp"
                Else
                    openFileDialog.Filter = "SHP File|*.shp"
                End If
                openFileDialog.CheckFileExists = True
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_SHP_OPEN

        ''' <summary>
        ''' Like the SHP open editor, but a new file name in an existing folder is accepted.
        ''' </summary>
        Public Class FileSelectTypeEditor_SHP_CREATE
            Inherits Windows.Forms.Design.FileNameEditor

            Protected Overrides Sub InitializeDialog(openFileDialog As System.Windows.Forms.OpenFileDialog)

                MyBase.InitializeDialog(openFileDialog)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    openFileDialog.Filter = "SHP Datei|*.shp"
                Else
                    openFileDialog.Filter = "SHP File|*.shp"
                End If
                openFileDialog.CheckPathExists = True
                openFileDialog.CheckFileExists = False
                openFileDialog.Multiselect = False
            End Sub 'InitializeDialog

        End Class 'FileSelectTypeEditor_SHP_CREATE

        ''' <summary>
        ''' Klasse für Texteditor.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FTextEditor 'Editor mit Zeilenumbrüche anzeigen
            Inherits UITypeEditor

            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function

            ''' <summary>
            ''' Shows F_TextEditor modally with value.ToString as its text and returns the edited
            ''' text on OK. On any other result, and when the form cannot be created, the base
            ''' EditValue returns value unchanged; the creation failure also shows a message box.
            ''' value must not be Nothing, since ToString is called on it.
            ''' </summary>
            Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Dim Res As Object = Nothing
                Dim objEd As F_TextEditor = Nothing

                ' A constructor exception is swallowed so objEd stays Nothing and the message
                ' branch below runs.
                Try
                    objEd = New F_TextEditor
                Catch ex As Exception
                End Try

                If Not objEd Is Nothing Then
                    objEd.TextContent = value.ToString

                    Dim ReturnVal As System.Windows.Forms.DialogResult = objEd.ShowDialog
                    If ReturnVal <> System.Windows.Forms.DialogResult.OK Then
                    Else
                        Res = objEd.TextContent

                        ' OK returns at once; only the other dialog results fall through to the
                        ' base EditValue.
                        Return Res
                    End If
                    Res = MyBase.EditValue(context, provider, value)
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Fehler beim Öffnen des Texteditors (Neustart scheint erforderlich)")
                    Else
                        MsgBox("Error opening text-editor (restart seems to be necessary)")
                    End If
                    Res = MyBase.EditValue(context, provider, value)
                End If

                Return Res
            End Function

        End Class 'FTextEditor

        ''' <summary>
        ''' Klasse für Texteditor, 
        ''' </summary>
        ''' <remarks></remarks>
        Public Class FTextEditor_Separator1 'Editor mit Zeilenumbrüche anzeigen bei ";"
            Inherits UITypeEditor

            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function

            ''' <summary>
            ''' Edits a list stored as text separated by ";" or ",", one item per line. Example:
            ''' "A;B,C" opens as three lines A, B, C, and on OK the lines are joined back as
            ''' "A;B;C".
            ''' </summary>
            Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Dim Res As Object = Nothing
                Dim objEd As F_TextEditor = Nothing

                Try
                    objEd = New F_TextEditor
                Catch ex As Exception
                End Try

                If Not objEd Is Nothing Then
                    ' Semicolons become commas first and then every comma a line break, so both
                    ' separators end up as separate lines.
                    objEd.TextContent = value.ToString.Replace(";", ",").Replace(",", vbCrLf)

                    Dim ReturnVal As System.Windows.Forms.DialogResult = objEd.ShowDialog
                    If ReturnVal <> System.Windows.Forms.DialogResult.OK Then
                    Else
                        ' CR and LF each turn into ";", so a Windows line break gives ";;", which
                        ' the loop below shrinks; empty lines vanish the same way, e.g.
                        ' "A\r\nB\r\n" ends as "A;B;" with one trailing ";".
                        Res = objEd.TextContent.Replace(vbCr, ";").Replace(vbLf, ";")
                        'REPLACE ";;" durch einzelnes ";"!
                        Do While Res.ToString.Contains(";;")
                            ' Replace runs until no ";;" is left, e.g. ";;;" becomes ";;" and then
                            ' ";".
                            Res = Res.ToString.Replace(";;", ";")
                        Loop


                        Return Res
                    End If
                    ' Cancel or any result other than OK returns the original value through the
                    ' base EditValue.
                    Res = MyBase.EditValue(context, provider, value)
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Fehler beim Öffnen des Texteditors (Neustart scheint erforderlich)")
                    Else
                        MsgBox("Error opening text-editor (restart seems to be necessary)")
                    End If
                    Res = MyBase.EditValue(context, provider, value)
                End If

                Return Res
            End Function

        End Class 'FTextEditor_Separator1

    End Class 'CBoxTypeConverters

    ''' <summary>
    ''' Klasse zur Konstanten-Definition für CAD.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CBoxConstants
        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAD-Allgemein'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CADDIV() As String = {"CAD-General", "CAD-Allgemein"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'Ereignisse'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CADEVENTS() As String = {"Event handling", "Ereignisse"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAD-Blöcke'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_BLOCK() As String = {"CAD-Blocks", "CAD-Blöcke"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAD-Blocks/Attributes'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_BLOCKATT() As String = {"CAD-Blocks/Attributes", "CAD-Blöcke/Attribute"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAD-XRef'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CADXREF() As String = {"CAD-XRef", "CAD-XRef"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CIVIL'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CIVIL() As String = {"CIVIL", "CIVIL"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'DWG-Analysis Reports'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_DWGSTRUCTURE() As String = {"DWG-Analysis Reports", "DWG-Prüfungen Berichte"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAD-GeomCleanup'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_GEOMCLEANUP() As String = {"CAD-GeomCleanup", "CAD-Geometriebereinigung"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'PLOT'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_PLOT() As String = {"PLOT", "PLOT"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPEC() As String = {"USER-Specific", "USER-Spezifisch"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CBOX-Process'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CBOXPROC() As String = {"CBOX-Process", "CBox-Verlauf"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-TORTERIO'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECISH() As String = {"USER-Specific-TORTERIO", "USER-Spezifisch-TORTERIO"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-PRILEVEX'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECPRILEVEX() As String = {"USER-Specific-PRILEVEX", "USER-Spezifisch-PRILEVEX"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-CARPET'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECCARPET() As String = {"USER-Specific-CARPET", "USER-Spezifisch-CARPET"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-EVLEVIO'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECLISTGC() As String = {"USER-Specific-EVLEVIO", "USER-Spezifisch-EVLEVIO"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-ELVONIA'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECOMV() As String = {"USER-Specific-ELVONIA", "USER-Spezifisch-ELVONIA"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-DALVOVO'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECDALVOVO() As String = {"USER-Specific-DALVOVO", "USER-Spezifisch-DALVOVO"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'USER-Specific-ALROLIN'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_USERSPECSENDL() As String = {"USER-Specific-ALROLIN", "USER-Spezifisch-ALROLIN"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'CAFM-Allgemein'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_CAFMDIV() As String = {"CAFM-General", "CAFM-Allgemein"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'GIS-Allgemein'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_GISDIV() As String = {"GIS-General", "GIS-Allgemein"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'ARCH-Allgemein'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_ARCHDIV() As String = {"ARCH-General", "ARCH-Allgemein"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'BIM-Allgemein'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_BIMDIV() As String = {"BIM-General", "BIM-Allgemein"}

        ''' <summary>
        ''' Konstante für die Einrückung des CBox-Panels 'TORTERIO-Weldeza'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBoxGroupName_ISHWELDEZA() As String = {"TORTERIO-Weldeza", "TORTERIO-Weldeza"}

        ''' <summary>
        ''' Konstante für alle nicht erlaubten Zeichen in sog. NAMEN
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared DisallowedCharForNAMES As String = "\/|:;"",'=*?<>"

        ''' <summary>
        ''' Konstante für die Register-email
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared TORTERIOActivationEMail As String = "register@alsavex.at"

        ''' <summary>
        ''' Konstante für die Hotline-email
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared TORTERIOHotlineEMail As String = "hotline@alsavex.at"

        ''' <summary>
        ''' Konstante für die Dateiendung 'Programm'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBox_FileExtensionDescription As String = "CBox-DrawFunctions"

        ''' <summary>
        ''' Konstante für die Dateiendung 'Programm'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBox_FileExtension As String = "drf"

        ''' <summary>
        ''' Konstante für die Dateiendung 'BackupFiles'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBox_FileExtensionBAK As String = "drk"

        ''' <summary>
        ''' Konstante für die Node-Text 'Ribbon'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBox_TreeNodeRibbonName As String = ";RIBBON;MFLEISTE;MF-LEISTE;MULTIFUNKTIONSLEISTE;"

        ''' <summary>
        ''' Konstante für die Node-Text 'Ereignisse'
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared CBox_TreeNodeEventsName As String = ";EVENT;EVENTS;EREIGNIS;EREIGNISSE;"

    End Class 'CBoxConstants


End Class
