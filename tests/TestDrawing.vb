Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' A drawing in the AutoCAD stand-in, with an open transaction, and the configuration rows that the
''' plug-in reads from its configuration database.
''' </summary>
Friend Class TestDrawing
    Implements IDisposable

    Friend ReadOnly Doc As New Document
    ''' <summary>
    ''' The one transaction for this drawing, started in the constructor and ended only in Dispose;
    ''' every helper below reads and writes through it.
    ''' </summary>
    Friend ReadOnly Tr As Transaction
    Friend ReadOnly ModSp As BlockTableRecord
    Private ReadOnly Blocks As BlockTable

    ''' <summary>
    ''' Signs are 10 x 10 around their origin, with TXT1 to TXT19, VZID, BFSTID and BETRID below them,
    ''' each 2.5 high and 2.5 apart. The helper blocks measure one unit.
    ''' </summary>
    Friend Sub New(ByVal ParamArray SignNames() As String)
        ' The transaction must start first, because the block table and model space are opened
        ' through it.
        Tr = Doc.TransactionManager.StartTransaction()
        Blocks = CType(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
        ModSp = CType(Tr.GetObject(Blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
        ' Twenty-two tags in this order: TXT1 to TXT19, then VZID, BFSTID, BETRID. The order
        ' decides where each one sits below the square, so VZID lands in the 20th slot.
        Dim SignTags = Enumerable.Range(1, 19).Select(Function(i) "TXT" & i).Concat({"VZID", "BFSTID", "BETRID"}).ToArray
        For Each Name As String In SignNames
            Define(Name, 10, SignTags)
        Next
        Define("VT_VZ_VZ00_BACKGROUND", 1, "VZHANDLE")
        Define("VT_VZ_VZ00_BACKGROUND_NOHANDLE", 1)
        Define("VT_VZ_VZ00_GROUP", 1, "GROUP")
        Define("VT_VZ_VZ00_GROUP_SW", 1, "GROUP")
        Define("VT_VZ_VZ00_GROUP_ZONEEND", 1)
    End Sub

    ''' <summary>
    ''' Draws a square of side Size centred on the origin, then stacks the attribute definitions
    ''' below its lower left corner. For Size 10, H is 5, the first tag sits at y = -7.5 and the
    ''' second at y = -10. With no tags, the block is only the square.
    ''' </summary>
    Private Sub Define(ByVal Name As String, ByVal Size As Double, ByVal ParamArray Tags() As String)
        Dim Def As New BlockTableRecord With {.Name = Name}
        Blocks.Add(Def)
        Dim H As Double = Size / 2
        Dim Corners() As Point3d = {New Point3d(-H, -H, 0), New Point3d(H, -H, 0), New Point3d(H, H, 0), New Point3d(-H, H, 0)}
        For i As Integer = 0 To 3
            ' Taking (i + 1) Mod 4 closes the square by joining corner 3 back to corner 0.
            Def.AppendEntity(New Line(Corners(i), Corners((i + 1) Mod 4)))
        Next
        For i As Integer = 0 To Tags.Length - 1
            Def.AppendEntity(New AttributeDefinition With {.Tag = Tags(i), .Height = Size / 4, .Position = New Point3d(-H, -H - (i + 1) * Size / 4, 0)})
        Next
    End Sub

    Friend Function Insert(ByVal Name As String, ByVal Position As Point3d, Optional ByVal RotationDegree As Double = 0.0, Optional ByVal Scale As Scale3d = Nothing) As BlockReference
        ' A Scale left at Nothing is the structure's default, with X = 0, so it is replaced by
        ' unit scale. An explicit scale whose X is 0 is replaced as well.
        If Scale.X = 0 Then Scale = New Scale3d(1.0, 1.0, 1.0)
        ' Degrees become radians here, so 90 becomes π/2.
        Dim ID As ObjectId = TORTERIOAcTools.BlockRefInsert(Tr, Doc, ModSp, Name, Position, ObjectId.Null, Scale, RotationDegree / 180.0 * Math.PI, True, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg)
        Return CType(Tr.GetObject(ID, OpenMode.ForRead), BlockReference)
    End Function

    Friend Function Att(ByVal BlRef As BlockReference, ByVal Tag As String) As String
        Return TORTERIOAcTools.BlockRefGetAttValue(Tr, BlRef.AttributeCollection, Tag)
    End Function

    Friend Sub SetAtt(ByVal BlRef As BlockReference, ByVal Tag As String, ByVal Value As String)
        TORTERIOAcTools.BlockRefSetAttValue(Tr, BlRef.AttributeCollection, Tag, Value, False, False)
    End Sub

    ''' <summary>The object drawn on top of model space.</summary>
    Friend Function TopObjectId() As ObjectId
        ' Returns the id enumerated last from model space. On an empty model space, Last throws
        ' InvalidOperationException.
        Return ModSp.Cast(Of ObjectId).Last
    End Function

    Friend Shared Function StateRow(ByVal ID As Object, ByVal LayerSuffix As String, ByVal BlockSuffix As String) As DataRow
        ' Only the id and the two suffixes vary. The short and long names, the editable flag 1 and
        ' the order 0 are the same in every row.
        Return NewRow("STAT_ID,STAT_BezShort,STAT_BezLong,STAT_EntLayerSuffix,STAT_EntBlNameSuffix,STAT_IsEditable,STAT_Order",
                      ID, "K", "Kurz", LayerSuffix, BlockSuffix, 1, 0)
    End Function

    Friend Shared Function SymbRow(ByVal ID As Object, ByVal ObjType As SkatIntType, ByVal Filter As String, Optional ByVal BackGround As String = "",
            Optional ByVal ZoneEnd As Boolean = False, Optional ByVal Rotation As Double = 0.0, Optional ByVal ScaleMult As Double = 1.0,
            Optional ByVal PropsToAtt As String = "", Optional ByVal AttToProps As String = "") As DataRow
        ' Filter fills the description suffix, the block name and the name filter alike. The layer
        ' is always "VZ", both offsets are 0 and the draw function is empty.
        Return NewRow("Symb_SkatID,Symb_SkatObjType,Symb_Description,Symb_DwgBlockName,Symb_DwgBlockNameFilter,Symb_DwgBlocknameBackGround," &
                      "Symb_DwgBlockName_ZoneEndExists,Symb_DwgBlockLayer,Symb_DwgBlockRotation,Symb_DwgBlockScaleMult,Symb_HMapInsOffsetX," &
                      "Symb_HMapInsOffsetY,Symb_DwgDrawFunction,Symb_SkatPropsToAtt,Symb_DwgAttToSkatProps",
                      ID, CInt(ObjType), "Symbol " & Filter, Filter, Filter, BackGround, ZoneEnd, "VZ", Rotation, ScaleMult, 0.0, 0.0, "", PropsToAtt, AttToProps)
    End Function

    ''' <summary>
    ''' Every row gets its own new table with Object-typed columns. Values are matched to the
    ''' comma-separated column names by position, and Rows.Add throws if there are more values than
    ''' columns.
    ''' </summary>
    Private Shared Function NewRow(ByVal Columns As String, ByVal ParamArray Values() As Object) As DataRow
        Dim Table As New DataTable
        For Each Col As String In Columns.Split(","c)
            Table.Columns.Add(Col, GetType(Object))
        Next
        Return Table.Rows.Add(Values)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Commit is never called, so the transaction ends by Dispose alone.
        Tr.Dispose()
    End Sub
End Class
