' Stand-in for the CAD host's Teigha.DatabaseServices: an in-memory drawing database with its symbol
' tables and dictionaries, transactions, block references with attributes, record copying between
' drawings, and a reader for this stand-in's drawing text format (see README). Not the host's
' code; only what the library, the example and the tests call. Changes take effect at once;
' ending a transaction closes what it opened for write.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Global.Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndAllShare = 3
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum LineWeight
        ByLayer = -1
        ByBlock = -2
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    Public Enum DwgVersion
        AC1015 = 23
        AC1021 = 27
        AC1024 = 29
        AC1027 = 31
        AC1032 = 33
    End Enum

    Public Enum PathOption
        RelativePath = 1
        AbsolutePath = 2
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property

        ''' <summary>Nothing in this stand-in erases an object.</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Unlike the host, whose ObjectId text shows an in-memory number that differs from session
        ''' to session, this stub shows the object's handle in hex, e.g. "(1A)", or "(0)" for the
        ''' null id.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "(" & If(Target Is Nothing, "0", Target.Handle.ToString) & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    ''' <summary>Only handed to WblockCloneObjects; the clones are found again by name.</summary>
    Public Class IdMapping
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable

        Friend Db As Database
        Friend Owner As DBObject
        Friend WriteOpen As Boolean
        Private pHandle As Handle
        Private pDisposed As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return pHandle
            End Get
        End Property

        ''' <summary>An object not yet in a database is open for write, as a new one is.</summary>
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return Db Is Nothing OrElse WriteOpen
            End Get
        End Property

        ''' <summary>Proxies come from applications that this stand-in never loads.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed
            End Get
        End Property

        ''' <summary>An object in a database is only closed; its data stays there.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Db Is Nothing Then pDisposed = True Else WriteOpen = False
        End Sub

        Friend Sub CheckWrite()
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
        End Sub

        Friend Overridable Sub Attach(database As Database, ownerObject As DBObject)
            Db = database
            Owner = ownerObject
            pHandle = database.NextHandle()
        End Sub

        ''' <summary>A copy that belongs to no database yet.</summary>
        Friend Overridable Function CloneDetached() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            c.Db = Nothing
            c.Owner = Nothing
            c.WriteOpen = False
            c.pHandle = New Handle
            Return c
        End Function
    End Class

    ''' <summary>A plain data object, the kind of item that the dictionaries hold here.</summary>
    Public Class Xrecord
        Inherits DBObject
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Private ReadOnly pEntries As New SortedDictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(key As String, item As DBObject)
            item.Attach(Db, Me)
            pEntries(key) = item
        End Sub

        Friend Function Find(key As String) As DBObject
            Dim item As DBObject = Nothing
            pEntries.TryGetValue(key, item)
            Return item
        End Function

        Friend Function KeyOf(item As DBObject) As String
            Return pEntries.First(Function(e) e.Value Is item).Key
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntries.Select(Function(e) New DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList().GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Private ReadOnly pRecords As New List(Of SymbolTableRecord)

        Friend Function Find(name As String) As SymbolTableRecord
            Return pRecords.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r As SymbolTableRecord = Find(name)
                If r Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound: " & name)
                Return r.ObjectId
            End Get
        End Property

        Public Function Add(value As SymbolTableRecord) As ObjectId
            CheckWrite()
            AddRecord(value)
            value.WriteOpen = True
            Return value.ObjectId
        End Function

        Friend Sub AddRecord(value As SymbolTableRecord)
            If String.IsNullOrEmpty(value.Name) Then Throw New ArgumentException("eInvalidInput: a record needs a name")
            If Has(value.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & value.Name)
            value.Attach(Db, Me)
            pRecords.Add(value)
        End Sub

        Friend Sub Remove(value As SymbolTableRecord)
            pRecords.Remove(value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pRecords.Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable : Inherits SymbolTable : End Class
    Public Class LayerTable : Inherits SymbolTable : End Class
    Public Class LinetypeTable : Inherits SymbolTable : End Class
    Public Class TextStyleTable : Inherits SymbolTable : End Class
    Public Class DimStyleTable : Inherits SymbolTable : End Class
    Public Class RegAppTable : Inherits SymbolTable : End Class
    Public Class ViewTable : Inherits SymbolTable : End Class
    Public Class UcsTable : Inherits SymbolTable : End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        ''' <summary>The characters that a drawing's names can't hold.</summary>
        Private Const DisallowedChars As String = "\/|:;"",'=*?<>"
        Private pName As String = ""

        ''' <summary>Refuses a name that a drawing can't hold, as the host does.</summary>
        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                CheckWrite()
                Dim rest As String = If(AllowsLeadingStar AndAlso value?.StartsWith("*"), value.Substring(1), value)
                If String.IsNullOrWhiteSpace(rest) OrElse rest.IndexOfAny(DisallowedChars.ToCharArray) >= 0 Then
                    Throw New ArgumentException("eInvalidInput: invalid symbol name '" & value & "'")
                End If
                pName = value
            End Set
        End Property

        ''' <summary>Block names such as *Model_Space or *U1 start with a star.</summary>
        Protected Overridable ReadOnly Property AllowsLeadingStar As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Private pIsLocked As Boolean
        Private pColor As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)

        Public Property IsLocked As Boolean
            Get
                Return pIsLocked
            End Get
            Set(value As Boolean)
                CheckWrite()
                pIsLocked = value
            End Set
        End Property

        Public Property Color As Color
            Get
                Return pColor
            End Get
            Set(value As Color)
                CheckWrite()
                pColor = value
            End Set
        End Property
    End Class

    Public Class LinetypeTableRecord : Inherits SymbolTableRecord : End Class
    Public Class TextStyleTableRecord : Inherits SymbolTableRecord : End Class
    Public Class DimStyleTableRecord : Inherits SymbolTableRecord : End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Private pEntities As New List(Of Entity)
        Friend XrefKind As String = ""

        Protected Overrides ReadOnly Property AllowsLeadingStar As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.Equals(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>An overlay is an external reference too.</summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return XrefKind <> ""
            End Get
        End Property

        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return XrefKind = "OVERLAY"
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            CheckWrite()
            AddEntity(entity)
            entity.WriteOpen = True
            Return entity.ObjectId
        End Function

        Friend Sub AddEntity(entity As Entity)
            If Db IsNot Nothing Then entity.Attach(Db, Me)
            pEntities.Add(entity)
        End Sub

        Friend ReadOnly Property Entities As List(Of Entity)
            Get
                Return pEntities
            End Get
        End Property

        Friend Overrides Sub Attach(database As Database, ownerObject As DBObject)
            MyBase.Attach(database, ownerObject)
            For Each e As Entity In pEntities
                e.Attach(database, Me)
            Next
        End Sub

        Friend Overrides Function CloneDetached() As DBObject
            Dim c As BlockTableRecord = CType(MyBase.CloneDetached(), BlockTableRecord)
            c.pEntities = pEntities.Select(Function(e) CType(e.CloneDetached(), Entity)).ToList()
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pEntities.Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        ''' <summary>
        ''' Unlike the host, which throws eNotOpenForWrite when this is set on an entity opened only
        ''' for read, this stub sets it regardless; the same holds for the other entity properties
        ''' here.
        ''' </summary>
        Public Property LayerId As ObjectId
    End Class

    Public Class AttributeDefinition
        Inherits Entity

        Public Property Tag As String = ""
        Public Property Position As Point3d
    End Class

    Public Class AttributeReference
        Inherits Entity

        Public Property Tag As String = ""
        Public Property Position As Point3d

        ''' <summary>Takes the definition's tag and places its position by the block transform.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            Tag = attDef.Tag
            Position = attDef.Position.TransformBy(blockTransform)
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity

        Public Property Position As Point3d
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public Property ScaleFactors As New Scale3d(1)
        Public Property Rotation As Double
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position, Rotation, ScaleFactors)
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly pOwner As BlockReference
        Private ReadOnly pItems As New List(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub

        ''' <summary>The block reference must already be in a drawing and open for write.</summary>
        Public Function AppendAttribute(attributeToAdd As AttributeReference) As ObjectId
            If pOwner.Db Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            pOwner.CheckWrite()
            attributeToAdd.Attach(pOwner.Db, pOwner)
            attributeToAdd.WriteOpen = True
            pItems.Add(attributeToAdd)
            Return attributeToAdd.ObjectId
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pItems.Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly pOpened As New List(Of DBObject)

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        ''' <summary>
        ''' This stub ignores openErased and forceOpenOnLockedLayer: an entity on a locked layer
        ''' opens for write without complaint, where the host refuses it with eOnLockedLayer unless
        ''' forceOpenOnLockedLayer is True.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If Not id.IsValid Then Throw New ArgumentException("eNullObjectId")
            If id.Target.Db.IsDisposed Then Throw New ObjectDisposedException("Database")
            If mode = OpenMode.ForWrite Then
                id.Target.WriteOpen = True
                pOpened.Add(id.Target)
            End If
            Return id.Target
        End Function

        ''' <summary>The object is already in the drawing; the transaction closes it at its end.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj.Db Is Nothing Then Throw New InvalidOperationException("eNotInDatabase")
            pOpened.Add(obj)
        End Sub

        Public Sub Commit()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each o As DBObject In pOpened
                o.WriteOpen = False
            Next
            pOpened.Clear()
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function

        Public Function StartOpenCloseTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Implements IDisposable

        Private pNextHandle As Long = 1
        Public ReadOnly Property IsDisposed As Boolean
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public Property Clayer As ObjectId

        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId
        Public ReadOnly Property DimStyleTableId As ObjectId
        Public ReadOnly Property RegAppTableId As ObjectId
        Public ReadOnly Property ViewTableId As ObjectId
        Public ReadOnly Property UcsTableId As ObjectId
        Public ReadOnly Property GroupDictionaryId As ObjectId
        Public ReadOnly Property LayoutDictionaryId As ObjectId
        Public ReadOnly Property MaterialDictionaryId As ObjectId
        Public ReadOnly Property MLeaderStyleDictionaryId As ObjectId
        Public ReadOnly Property MLStyleDictionaryId As ObjectId

        ''' <summary>Without a default drawing the tables stay empty until ReadDwgFile.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            BlockTableId = Own(New BlockTable)
            LayerTableId = Own(New LayerTable)
            LinetypeTableId = Own(New LinetypeTable)
            TextStyleTableId = Own(New TextStyleTable)
            DimStyleTableId = Own(New DimStyleTable)
            RegAppTableId = Own(New RegAppTable)
            ViewTableId = Own(New ViewTable)
            UcsTableId = Own(New UcsTable)
            GroupDictionaryId = Own(New DBDictionary)
            LayoutDictionaryId = Own(New DBDictionary)
            MaterialDictionaryId = Own(New DBDictionary)
            MLeaderStyleDictionaryId = Own(New DBDictionary)
            MLStyleDictionaryId = Own(New DBDictionary)
            If buildDefaultDrawing Then AddDefaults()
        End Sub

        Private Function Own(o As DBObject) As ObjectId
            o.Attach(Me, Nothing)
            Return o.ObjectId
        End Function

        Friend Function NextHandle() As Handle
            pNextHandle += 1
            Return New Handle(pNextHandle)
        End Function

        Private Function Table(id As ObjectId) As SymbolTable
            Return CType(id.Target, SymbolTable)
        End Function

        Private Shared Function Named(Of T As {SymbolTableRecord, New})(name As String) As T
            Dim r As New T
            r.Name = name
            Return r
        End Function

        Private Sub AddDefaults()
            If Table(LayerTableId).Has("0") Then Return
            Table(LayerTableId).AddRecord(Named(Of LayerTableRecord)("0"))
            Table(BlockTableId).AddRecord(Named(Of BlockTableRecord)(BlockTableRecord.ModelSpace))
            Table(BlockTableId).AddRecord(Named(Of BlockTableRecord)("*Paper_Space"))
            Table(LinetypeTableId).AddRecord(Named(Of LinetypeTableRecord)("Continuous"))
            Table(TextStyleTableId).AddRecord(Named(Of TextStyleTableRecord)("Standard"))
            Table(DimStyleTableId).AddRecord(Named(Of DimStyleTableRecord)("Standard"))
            Clayer = Table(LayerTableId)("0")
        End Sub

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ReadDwgFile(fileName, IO.FileShare.Read, allowCPConversion, password)
        End Sub

        ''' <summary>
        ''' Reads the stand-in's drawing text format, one record a line with "|" between fields.
        ''' A missing file or a line it can't read throws, as an unreadable drawing does.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, shareOption As IO.FileShare, allowCPConversion As Boolean, password As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("eFileNotFound", fileName)
            AddDefaults()
            Dim lineNo As Integer = 0
            For Each line As String In IO.File.ReadAllLines(fileName)
                lineNo += 1
                If line.Trim = "" Then Continue For
                Dim f() As String = line.Split("|"c)
                Try
                    Select Case f(0).Trim.ToUpperInvariant
                        Case "LAYER"
                            Dim layer As LayerTableRecord = Named(Of LayerTableRecord)(f(1))
                            If f.Length > 2 Then layer.Color = Color.FromColorIndex(ColorMethod.ByAci, Short.Parse(f(2)))
                            layer.IsLocked = f.Length > 3 AndAlso f(3).Trim.ToUpperInvariant = "LOCKED"
                            Table(LayerTableId).AddRecord(layer)
                        Case "LTYPE"
                            Table(LinetypeTableId).AddRecord(Named(Of LinetypeTableRecord)(f(1)))
                        Case "STYLE"
                            Table(TextStyleTableId).AddRecord(Named(Of TextStyleTableRecord)(f(1)))
                        Case "DIMSTYLE"
                            Table(DimStyleTableId).AddRecord(Named(Of DimStyleTableRecord)(f(1)))
                        Case "BLOCK"
                            Dim block As BlockTableRecord = Named(Of BlockTableRecord)(f(1))
                            If f.Length > 2 Then block.XrefKind = f(2).Trim.ToUpperInvariant
                            If block.XrefKind <> "" AndAlso block.XrefKind <> "XREF" AndAlso block.XrefKind <> "OVERLAY" Then Throw New FormatException(f(2))
                            Table(BlockTableId).AddRecord(block)
                        Case "ATTDEF"
                            Dim xyz() As Double = f(3).Split(","c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
                            CType(Table(BlockTableId).Find(f(1)), BlockTableRecord).AddEntity(
                                New AttributeDefinition With {.Tag = f(2), .Position = New Point3d(xyz(0), xyz(1), xyz(2))})
                        Case "DICT"
                            CType(CType(CallByName(Me, f(1), CallType.Get), ObjectId).Target, DBDictionary).Add(f(2), New Xrecord)
                        Case Else
                            Throw New FormatException(f(0))
                    End Select
                Catch ex As Exception
                    Throw New IO.InvalidDataException("eBadDwgFile: " & fileName & " line " & lineNo & ": " & line, ex)
                End Try
            Next
        End Sub

        ''' <summary>The whole file was read by ReadDwgFile already.</summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>Makes the source's model space into the block blockName, redefining one that exists.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim blocks As SymbolTable = Table(BlockTableId)
            Dim block As BlockTableRecord = CType(blocks.Find(blockName), BlockTableRecord)
            If block Is Nothing Then
                block = Named(Of BlockTableRecord)(blockName)
                blocks.AddRecord(block)
            End If
            block.Entities.Clear()
            For Each e As Entity In CType(dataBase.Table(dataBase.BlockTableId).Find(BlockTableRecord.ModelSpace), BlockTableRecord).Entities
                block.AddEntity(CType(e.CloneDetached(), Entity))
            Next
            Return block.ObjectId
        End Function

        ''' <summary>
        ''' Copies table records or dictionary items of another drawing into the owner, a table or a
        ''' dictionary of this one. Ignore keeps a record of the same name that is there already.
        ''' </summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping,
                                      cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' Unlike the host, which also brings along the objects a copied record depends on,
            ' such as the layers of a block's entities, this stub copies only the listed records
            ' or items. A cloned block's entities keep LayerId values that point into the source
            ' drawing.
            Dim owner As DBObject = id.Target
            For Each source As ObjectId In identifiers
                Dim record As SymbolTableRecord = TryCast(source.Target, SymbolTableRecord)
                If TypeOf owner Is SymbolTable AndAlso record IsNot Nothing Then
                    Dim ownerTable As SymbolTable = CType(owner, SymbolTable)
                    Dim existing As SymbolTableRecord = ownerTable.Find(record.Name)
                    If existing IsNot Nothing AndAlso cloning = DuplicateRecordCloning.Ignore Then Continue For
                    If existing IsNot Nothing Then ownerTable.Remove(existing)
                    ownerTable.AddRecord(CType(record.CloneDetached(), SymbolTableRecord))
                ElseIf TypeOf owner Is DBDictionary AndAlso TypeOf source.Target.Owner Is DBDictionary Then
                    Dim key As String = CType(source.Target.Owner, DBDictionary).KeyOf(source.Target)
                    If CType(owner, DBDictionary).Find(key) IsNot Nothing AndAlso cloning = DuplicateRecordCloning.Ignore Then Continue For
                    CType(owner, DBDictionary).Add(key, source.Target.CloneDetached())
                Else
                    Throw New ArgumentException("eWrongObjectType: the owner can't hold this object")
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub
    End Class

End Namespace
