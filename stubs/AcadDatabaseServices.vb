' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), not AutoCAD itself: only the
' members that the plug-in calls. A drawing holds its objects in memory; transactions open objects
' for write and close them again, but undo nothing. Reading .dwg files is AutoCAD's own work and
' is not rebuilt.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Friend Sub New(ByVal value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    Public Structure Extents3d
        Private pMin As Point3d, pMax As Point3d
        Public Sub New(ByVal min As Point3d, ByVal max As Point3d)
            pMin = min : pMax = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return pMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return pMax
            End Get
        End Property
        Public Sub AddPoint(ByVal point As Point3d)
            pMin = New Point3d(Math.Min(pMin.X, point.X), Math.Min(pMin.Y, point.Y), Math.Min(pMin.Z, point.Z))
            pMax = New Point3d(Math.Max(pMax.X, point.X), Math.Max(pMax.Y, point.Y), Math.Max(pMax.Z, point.Z))
        End Sub
        ''' <summary>Like AutoCAD, an object without geometry has no valid extents.</summary>
        Friend Shared Function FromPoints(ByVal points As IEnumerable(Of Point3d)) As Extents3d
            If Not points.Any Then Throw New InvalidOperationException("eInvalidExtents")
            Dim ret As New Extents3d(points.First, points.First)
            For Each p As Point3d In points
                ret.AddPoint(p)
            Next
            Return ret
        End Function
        Public Overrides Function ToString() As String
            Return "(" & pMin.ToString & "," & pMax.ToString & ")"
        End Function
    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend pId As ObjectId, pHandle As Handle, pDatabase As Database, pOwnerId As ObjectId
        Friend pIsWriteEnabled As Boolean = False, pIsErased As Boolean = False

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return pId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return pHandle
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwnerId
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pIsWriteEnabled
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pIsErased
            End Get
        End Property
        Public Sub [Erase]()
            ' This stub marks the object erased even when it is not open for write; AutoCAD throws
            ' in that case.
            pIsErased = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Database
        Implements IDisposable
        Private pLastHandle As Long = &H1F
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager

        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            Dim Blocks As New BlockTable, Layers As New LayerTable
            BlockTableId = AddObject(Blocks, Nothing)
            LayerTableId = AddObject(Layers, Nothing)
            ' With buildDefaultDrawing, this stub creates only model space and layer "0", while
            ' AutoCAD also builds paper space and the other default tables and records.
            If buildDefaultDrawing Then
                Blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
                Layers.Add(New LayerTableRecord With {.Name = "0"})
            End If
        End Sub

        ''' <summary>Gives the object its id and a handle that no other object of the drawing has.</summary>
        Friend Function AddObject(ByVal obj As DBObject, ByVal owner As DBObject) As ObjectId
            pLastHandle += 1
            obj.pHandle = New Handle(pLastHandle)
            obj.pId = New ObjectId(obj)
            obj.pDatabase = Me
            If owner IsNot Nothing Then obj.pOwnerId = owner.ObjectId
            Return obj.pId
        End Function

        Public Sub ReadDwgFile(ByVal fileName As String, ByVal fileSharing As IO.FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            ' This stub always throws NotSupportedException, whereas AutoCAD reads the file into
            ' the database.
            Throw New NotSupportedException("Reading .dwg files is AutoCAD's own work: " & fileName)
        End Sub
        Public Function Insert(ByVal blockName As String, ByVal dataBase As Database, ByVal preserveSourceDatabase As Boolean) As ObjectId
            ' This stub always throws NotSupportedException instead of copying the source drawing
            ' into a new block as AutoCAD does, so BlockRefInsert reports any .dwg path not yet
            ' defined as an error.
            Throw New NotSupportedException("Inserting a .dwg file is AutoCAD's own work: " & blockName)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pOpenedForWrite As New List(Of DBObject)

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New ArgumentException("eNullObjectId")
            ' This stub returns erased objects as well, where AutoCAD throws unless it is asked to
            ' open erased objects.
            If mode = OpenMode.ForWrite Then AddNewlyCreatedDBObject(id.Target, True)
            Return id.Target
        End Function
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
            If add AndAlso Not obj.pIsWriteEnabled Then
                obj.pIsWriteEnabled = True
                pOpenedForWrite.Add(obj)
            End If
        End Sub
        ''' <summary>Closes what this transaction opened for write.</summary>
        Public Sub Commit()
            For Each Obj As DBObject In pOpenedForWrite
                Obj.pIsWriteEnabled = False
            Next
            pOpenedForWrite.Clear()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Here Dispose commits, so an uncommitted transaction keeps its changes; AutoCAD
            ' aborts such a transaction and undoes them.
            Commit()
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    ''' <summary>Record names match whatever their case, as in AutoCAD.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Private ReadOnly pRecords As New Dictionary(Of String, SymbolTableRecord)(StringComparer.OrdinalIgnoreCase)
        Public Function Has(ByVal key As String) As Boolean
            Return pRecords.ContainsKey(key)
        End Function
        Default Public ReadOnly Property Item(ByVal key As String) As ObjectId
            Get
                Return pRecords(key).ObjectId
            End Get
        End Property
        Public Function Add(ByVal value As SymbolTableRecord) As ObjectId
            ' This stub does not check that the table is open for write, which AutoCAD requires
            ' before Add.
            pRecords.Add(value.Name, value)
            Return Database.AddObject(value, Me)
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    ''' <summary>Its entities in draw order: the last one is drawn on top.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Friend ReadOnly Entities As New List(Of Entity)
        Private pDrawOrder As DrawOrderTable = Nothing

        Public Function AppendEntity(ByVal entity As Entity) As ObjectId
            ' This stub accepts the entity even when the record is not open for write, where
            ' AutoCAD throws.
            Entities.Add(entity)
            Return Database.AddObject(entity, Me)
        End Function
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Entities.OfType(Of AttributeDefinition).Any
            End Get
        End Property
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If pDrawOrder Is Nothing Then
                    pDrawOrder = New DrawOrderTable(Me)
                    Database.AddObject(pDrawOrder, Me)
                End If
                Return pDrawOrder.ObjectId
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' This stub enumerates entities in draw order, so DrawOrderTable moves change the
            ' order; AutoCAD keeps the database order when enumerating and keeps draw order apart
            ' from it.
            Return Entities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function
    End Class

    Public Class DrawOrderTable
        Inherits DBObject
        Private ReadOnly pOwner As BlockTableRecord
        Friend Sub New(ByVal owner As BlockTableRecord)
            pOwner = owner
        End Sub
        Public Sub MoveToTop(ByVal objectIds As ObjectIdCollection)
            For Each Id As ObjectId In objectIds
                pOwner.Entities.Remove(CType(Id.Target, Entity))
                pOwner.Entities.Add(CType(Id.Target, Entity))
            Next
        End Sub
        Public Sub MoveToBottom(ByVal objectIds As ObjectIdCollection)
            For Each Id As ObjectId In objectIds
                pOwner.Entities.Remove(CType(Id.Target, Entity))
                pOwner.Entities.Insert(0, CType(Id.Target, Entity))
            Next
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public MustOverride ReadOnly Property GeometricExtents As Extents3d
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Public Sub New(ByVal pointer1 As Point3d, ByVal pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.FromPoints({StartPoint, EndPoint})
            End Get
        End Property
    End Class

    Public Enum AttachmentPoint
        BaseLeft
        MiddleCenter
    End Enum

    ''' <summary>
    ''' A text's extents are a plain estimate: each character 0.8 of the height wide. A left-aligned
    ''' text starts at Position, any other at AlignmentPoint.
    ''' </summary>
    Public MustInherit Class DBText
        Inherits Entity
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property TextString As String = ""
        Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim W As Double = TextString.Length * Height * 0.8
                Dim Place As Matrix3d
                If Justify = AttachmentPoint.BaseLeft Then
                    Place = Matrix3d.FromPlacement(Position, Rotation, New Scale3d(1.0, 1.0, 1.0))
                Else
                    Place = Matrix3d.FromPlacement(AlignmentPoint, Rotation, New Scale3d(1.0, 1.0, 1.0)) _
                          * Matrix3d.FromPlacement(New Point3d(-W / 2, -Height / 2, 0.0), 0.0, New Scale3d(1.0, 1.0, 1.0))
                End If
                Return Extents3d.FromPoints({Place.Apply(New Point3d(0.0, 0.0, 0.0)), Place.Apply(New Point3d(W, 0.0, 0.0)),
                                             Place.Apply(New Point3d(0.0, Height, 0.0)), Place.Apply(New Point3d(W, Height, 0.0))})
            End Get
        End Property

        Public Sub TransformBy(ByVal transform As Matrix3d)
            Position = transform.Apply(Position)
            AlignmentPoint = transform.Apply(AlignmentPoint)
            Dim YAxis As Vector3d = transform.YAxis
            Height *= Math.Sqrt(YAxis.X * YAxis.X + YAxis.Y * YAxis.Y + YAxis.Z * YAxis.Z)
            Rotation += Math.Atan2(transform.XAxis.Y, transform.XAxis.X)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Public Sub SetAttributeFromBlock(ByVal attDef As AttributeDefinition, ByVal blockTransform As Matrix3d)
            Tag = attDef.Tag : TextString = attDef.TextString : Height = attDef.Height : Rotation = attDef.Rotation
            Position = attDef.Position : AlignmentPoint = attDef.AlignmentPoint : Justify = attDef.Justify
            TransformBy(blockTransform)
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly pOwner As BlockReference
        Friend ReadOnly Items As New List(Of AttributeReference)
        Friend Sub New(ByVal owner As BlockReference)
            pOwner = owner
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function AppendAttribute(ByVal attributeToAdd As AttributeReference) As ObjectId
            If pOwner.Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            Items.Add(attributeToAdd)
            Return pOwner.Database.AddObject(attributeToAdd, pOwner)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.Select(Function(a) a.ObjectId).ToList.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' Its transform is made of Position, Rotation and ScaleFactors; setting BlockTransform sets them.
    ''' Only TransformBy carries the attribute references along.
    ''' </summary>
    Public Class BlockReference
        Inherits Entity
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1.0, 1.0, 1.0)
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.FromPlacement(Position, Rotation, ScaleFactors)
            End Get
            Set(ByVal value As Matrix3d)
                Dim XAxis As Vector3d = value.XAxis, YAxis As Vector3d = value.YAxis
                Dim ScaleY As Double = Math.Sqrt(YAxis.X * YAxis.X + YAxis.Y * YAxis.Y)
                If XAxis.X * YAxis.Y - XAxis.Y * YAxis.X < 0 Then ScaleY = -ScaleY
                Position = value.Apply(Point3d.Origin)
                Rotation = Math.Atan2(XAxis.Y, XAxis.X)
                ScaleFactors = New Scale3d(Math.Sqrt(XAxis.X * XAxis.X + XAxis.Y * XAxis.Y), ScaleY, value.M(10))
            End Set
        End Property

        Public Sub TransformBy(ByVal transform As Matrix3d)
            BlockTransform = transform * BlockTransform
            For Each Att As AttributeReference In AttributeCollection.Items
                Att.TransformBy(transform)
            Next
        End Sub

        ''' <summary>The definition's geometry through the transform, and the attribute texts.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim Transform As Matrix3d = BlockTransform
                Dim Points As New List(Of Point3d)
                For Each Ent As Entity In CType(BlockTableRecord.Target, BlockTableRecord).Entities
                    If Not Ent.IsErased AndAlso Not TypeOf Ent Is AttributeDefinition Then
                        Dim Ext As Extents3d = Ent.GeometricExtents
                        For Each X As Double In {Ext.MinPoint.X, Ext.MaxPoint.X}
                            For Each Y As Double In {Ext.MinPoint.Y, Ext.MaxPoint.Y}
                                Points.Add(Transform.Apply(New Point3d(X, Y, Ext.MinPoint.Z)))
                                Points.Add(Transform.Apply(New Point3d(X, Y, Ext.MaxPoint.Z)))
                            Next
                        Next
                    End If
                Next
                For Each Att As AttributeReference In AttributeCollection.Items
                    If Att.TextString.Length > 0 Then
                        Dim AttExt As Extents3d = Att.GeometricExtents
                        Points.Add(AttExt.MinPoint)
                        Points.Add(AttExt.MaxPoint)
                    End If
                Next
                Return Extents3d.FromPoints(Points)
            End Get
        End Property
    End Class

End Namespace
