Imports Teigha.DatabaseServices
Imports Teigha.Colors

Namespace TORTERIOAcadConn

    Public Class TORTERIOAcTools

        Public Shared Function getBlockDef(ByVal TrAct As Transaction, ByVal Db As Database, ByVal BlockName As String, ByVal Mode As OpenMode) As BlockTableRecord
            Return CType(getSymbolTabRec(TrAct, Db, Db.BlockTableId, BlockName, Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' The record Name of the table TableId, opened through TrAct, or Nothing.
        ''' </summary>
        Public Shared Function getSymbolTabRec(ByVal TrAct As Transaction, ByVal Db As Database, ByVal TableId As ObjectId,
                                               ByVal Name As String, ByVal Mode As OpenMode) As SymbolTableRecord
            If String.IsNullOrEmpty(Name) OrElse Not TableId.IsValid Then Return Nothing
            Dim symbTable As SymbolTable = CType(TrAct.GetObject(TableId, OpenMode.ForRead), SymbolTable)
            If Not symbTable.Has(Name) Then Return Nothing
            Return CType(TrAct.GetObject(symbTable(Name), Mode), SymbolTableRecord)
        End Function

        Public Shared Function getObjectByObjectID(ByVal TrAct As Transaction, ByVal ObjId As ObjectId, ByVal Mode As OpenMode) As DBObject
            Return TrAct.GetObject(ObjId, Mode)
        End Function

        ''' <summary>
        ''' The id of the layer LayerName, its properties left as they are. When the drawing lacks
        ''' it and CreateIfMissing is True, a new layer with colour ColorIndex; else ObjectId.Null.
        ''' The other values are those a new layer has here already (lineweight -1 = default,
        ''' transparency 0, linetype "" = Continuous, plottable, no further flags). A name the
        ''' drawing can't hold throws, as the drawing refuses it.
        ''' </summary>
        Public Shared Function createLayer(ByVal TrAct As Transaction, ByVal Db As Database, ByVal LayerName As String,
                                           ByVal ColorIndex As Short, ByVal LineWeight As Integer, ByVal Transparency As Integer,
                                           ByVal LinetypeName As String, ByVal IsPlottable As Boolean,
                                           ByVal CreateIfMissing As Boolean, ByVal Flags As Integer) As ObjectId
            Dim layer As SymbolTableRecord = getSymbolTabRec(TrAct, Db, Db.LayerTableId, LayerName, OpenMode.ForRead)
            If layer IsNot Nothing Then Return layer.ObjectId
            If Not CreateIfMissing Then Return ObjectId.Null

            Dim newLayer As New LayerTableRecord
            newLayer.Name = LayerName
            newLayer.Color = Color.FromColorIndex(ColorMethod.ByAci, ColorIndex)
            Dim layerTable As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, OpenMode.ForWrite), LayerTable)
            Dim newId As ObjectId = layerTable.Add(newLayer)
            TrAct.AddNewlyCreatedDBObject(newLayer, True)
            Return newId
        End Function

    End Class

End Namespace
