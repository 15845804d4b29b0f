' The maker's AutoCAD library TORTERIO.TORTERIOAcadConn, as far as this plug-in calls it.
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Only process-level checks live here; the drawing helpers are in TORTERIOAcTools below.
    ''' </summary>
    Public Class TORTERIOAcConn
        ''' <summary>
        ''' True only in a 32-bit process.
        ''' </summary>
        Public Shared Function running32BIT(ByVal SendErrMsg As Boolean) As Boolean
            ' IntPtr.Size is 4 bytes in a 32-bit process and 8 in a 64-bit one. The message is
            ' only a Log entry, sent when the check fails and SendErrMsg asks for it.
            Dim ret As Boolean = (IntPtr.Size = 4)
            If Not ret AndAlso SendErrMsg Then
                TORTERIOMessaging.MessageAdd("AutoCAD läuft nicht als 32-Bit-Prozess", "TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.running32BIT", Nothing, TORTERIOMessaging.MsgTypes.Log, False, Nothing)
            End If
            Return ret
        End Function
    End Class

    ''' <summary>
    ''' These helpers work inside the caller's transaction, except setObjectDrawOrder. Failures are
    ''' not thrown to the caller: they go to TORTERIOMessaging, and the caller sees Nothing, "",
    ''' ObjectId.Null or False instead.
    ''' </summary>
    Public Class TORTERIOAcTools
        ''' <summary>
        ''' Opens the object in the transaction in the mode asked; Nothing when that fails.
        ''' </summary>
        Public Shared Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As DBObject
            Dim ret As DBObject = Nothing
            Try
                ' Any failure to open, such as a null id, is reported as an error and gives
                ' Nothing; there is no switch to silence this message.
                ret = TrAct.GetObject(ObjID, Mode)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Öffnen eines Zeichnungsobjekts", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Sets the attribute with that tag, whatever its case, or with SetAllMatches every such
        ''' attribute. False where the reference has none.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByVal AttCol As AttributeCollection, ByVal AttTag As String, _
                ByVal AttValue As String, ByVal SetAllMatches As Boolean, ByVal SendErrMsg As Boolean) As Boolean
            Dim ret As Boolean = False
            Try
                For Each AttID As ObjectId In AttCol
                    ' Both tags are upper-cased, so "txt1" matches "TXT1". Each attribute is
                    ' opened for read first and reopened for write only on a match, so attributes
                    ' that don't match are never opened for write.
                    If CType(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference).Tag.ToUpper = AttTag.ToUpper Then
                        CType(TrAct.GetObject(AttID, OpenMode.ForWrite), AttributeReference).TextString = AttValue
                        ret = True
                        ' Without SetAllMatches, only the first matching attribute is set. With
                        ' it, the loop runs to the end, and ret is already True after the first
                        ' match.
                        If Not SetAllMatches Then Exit For
                    End If
                Next
                ' The "not found" message needs SendErrMsg. An exception, however, is always
                ' reported and gives False, even when some attributes were already set before it.
                If Not ret AndAlso SendErrMsg Then
                    TORTERIOMessaging.MessageAdd("Attribut '" & AttTag & "' nicht gefunden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Setzen des Attributs '" & AttTag & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                ret = False
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The value of the first attribute with that tag, whatever its case; "" where there is none.
        ''' </summary>
        Public Shared Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByVal AttCol As AttributeCollection, ByVal AttTag As String) As String
            Dim ret As String = ""
            Try
                For Each AttID As ObjectId In AttCol
                    Dim AttRef As AttributeReference = CType(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference)
                    ' A missing tag and an attribute with empty text both give "", so a caller
                    ' cannot tell them apart.
                    If AttRef.Tag.ToUpper = AttTag.ToUpper Then
                        ret = AttRef.TextString
                        Exit For
                    End If
                Next
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Lesen des Attributs '" & AttTag & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' The name of the reference's block; "" when it can't be read.
        ''' </summary>
        Public Shared Function getBlockName(ByRef TrAct As Transaction, ByVal BlRef As BlockReference, ByVal SendErrMsg As Boolean) As String
            Dim ret As String = ""
            Try
                ' A BlRef of Nothing, or a definition that can't be opened, throws here; that is
                ' caught and gives "". The message is sent only with SendErrMsg.
                ret = CType(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            Catch ex As Exception
                If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Ermitteln des Blocknamens", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockName", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End Try
            Return ret
        End Function

        Public Shared Function getAcadOrigExtents3D(ByVal Ent As Entity) As Extents3d
            ' No Try here, unlike the other helpers: an entity without valid extents throws to the
            ' caller.
            Return Ent.GeometricExtents
        End Function

        ''' <summary>
        ''' A text's insertion point when it is left-aligned, else its alignment point.
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByVal Txt As DBText) As Point3d
            ' For a left-aligned text the insertion point is Position; every other justification
            ' is placed by AlignmentPoint, which is why that point is returned.
            If Txt.Justify = AttachmentPoint.BaseLeft Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        ''' <summary>
        ''' The name of a block that the drawing defines, else the path of "&lt;name&gt;.dwg" in the
        ''' first symbol folder that holds it, else the name as it was.
        ''' </summary>
        Public Shared Function BlockNameToFullName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockName As String, _
                ByVal SymbPaths() As String, ByVal SendErrMsg As Boolean) As String
            Dim ret As String = BlockName
            Try
                ' A definition already in the drawing wins over any file. In that case the plain
                ' name is returned and no folder is searched.
                If Not CType(TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable).Has(BlockName) Then
                    ' Folders are tried in their order, and the first existing file wins: with
                    ' folders A and B and both holding VT_VZ_274.dwg, A's file is returned. An
                    ' empty array gives Nothing.
                    Dim FileName As String = SymbPaths.Select(Function(SymbPath) IO.Path.Combine(SymbPath, BlockName & ".dwg")).FirstOrDefault(Function(F) IO.File.Exists(F))
                    If FileName IsNot Nothing Then
                        ret = FileName
                    ElseIf SendErrMsg Then
                        ' Without a file, the name is returned unchanged, so BlockRefInsert later
                        ' reports the block as not found with its own message type.
                        TORTERIOMessaging.MessageAdd("Block '" & BlockName & "' weder in der Zeichnung noch in den Symbolpfaden gefunden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                ' A failure here, such as SymbPaths being Nothing, leaves ret at the name given.
                TORTERIOMessaging.MessageAdd("Fehler beim Suchen des Blocks '" & BlockName & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Inserts a reference to the block, given by name or by the path of its .dwg file, into Space
        ''' at the point, layer, scale and rotation given; with InsertAttRefs its attribute references
        ''' come from the definition's attribute definitions. ObjectId.Null when it fails.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, _
                ByVal BlockFullName As String, ByVal InsPoint As Point3d, ByVal LayerID As ObjectId, ByVal BlScale As Scale3d, _
                ByVal Rotation As Double, ByVal InsertAttRefs As Boolean, ByVal ErrMsgType As TORTERIOMessaging.MsgTypes) As ObjectId
            Dim ret As ObjectId = ObjectId.Null
            Try
                Dim BlTable As BlockTable = CType(TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim BlockName As String = BlockFullName
                ' The .dwg test ignores case. The block takes the file's base name, and the file
                ' is read only when the drawing lacks a block of that name, so an existing
                ' definition is reused and never replaced from the file.
                If BlockFullName.ToUpper.EndsWith(".DWG") Then
                    BlockName = IO.Path.GetFileNameWithoutExtension(BlockFullName)
                    If Not BlTable.Has(BlockName) Then
                        ' The source drawing is built empty, without a document, and disposed
                        ' after Insert has copied its contents into a block of BlockName;
                        ' preserveSourceDatabase True leaves that source unchanged.
                        Using SourceDb As New Database(False, True)
                            SourceDb.ReadDwgFile(BlockFullName, IO.FileShare.Read, True, "")
                            AcadDoc.Database.Insert(BlockName, SourceDb, True)
                        End Using
                    End If
                End If
                ' A name that neither ends in .dwg nor is defined in the drawing gets the "not
                ' found" message with the caller's ErrMsgType and returns ObjectId.Null.
                If BlTable.Has(BlockName) Then
                    Dim BlDef As BlockTableRecord = CType(TrAct.GetObject(BlTable(BlockName), OpenMode.ForRead), BlockTableRecord)
                    Dim BlRef As New BlockReference(InsPoint, BlDef.ObjectId)
                    ' Scale and rotation are set before the attributes are made, because
                    ' SetAttributeFromBlock reads BlockTransform, which is built from them. Set
                    ' later, the attributes would sit at the definition's unscaled, unrotated
                    ' places.
                    BlRef.ScaleFactors = BlScale
                    BlRef.Rotation = Rotation
                    BlRef.LayerId = LayerID
                    ' The reference is appended to the space and added to the transaction before
                    ' any attribute is attached to it.
                    ret = Space.AppendEntity(BlRef)
                    TrAct.AddNewlyCreatedDBObject(BlRef, True)
                    ' With InsertAttRefs False, or a definition without attribute definitions, the
                    ' reference gets no attributes at all.
                    If InsertAttRefs AndAlso BlDef.HasAttributeDefinitions Then
                        For Each EntID As ObjectId In BlDef
                            ' TryCast skips every entity of the definition that is not an
                            ' attribute definition; each attribute definition yields one attribute
                            ' reference, in the definition's order.
                            Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntID, OpenMode.ForRead), AttributeDefinition)
                            If AttDef IsNot Nothing Then
                                Dim AttRef As New AttributeReference
                                AttRef.SetAttributeFromBlock(AttDef, BlRef.BlockTransform)
                                BlRef.AttributeCollection.AppendAttribute(AttRef)
                                TrAct.AddNewlyCreatedDBObject(AttRef, True)
                            End If
                        Next
                    End If
                Else
                    TORTERIOMessaging.MessageAdd("Block '" & BlockFullName & "' nicht gefunden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", Nothing, ErrMsgType, False, Nothing)
                End If
            Catch ex As Exception
                ' Any exception, including one from reading the file, is reported with the
                ' caller's ErrMsgType and gives ObjectId.Null.
                TORTERIOMessaging.MessageAdd("Fehler beim Einfügen des Blocks '" & BlockFullName & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, ErrMsgType, False, Nothing)
                ret = ObjectId.Null
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Moves the object to the bottom or to the top of its space's draw order, in a transaction
        ''' of its own.
        ''' </summary>
        Public Shared Function setObjectDrawOrder(ByRef AcadDoc As Document, ByVal ObjID As ObjectId, ByVal MoveToBottom As Boolean, _
                ByVal MoveToTop As Boolean, ByVal SendErrMsg As Boolean) As Boolean
            Dim ret As Boolean = True
            Try
                ' This method runs its own transaction and commits it, so it needs no transaction
                ' from the caller.
                Using TrAct As Transaction = AcadDoc.TransactionManager.StartTransaction()
                    Dim Ent As Entity = CType(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity)
                    ' The draw order belongs to the space that owns the entity, found through its
                    ' OwnerId.
                    Dim Space As BlockTableRecord = CType(TrAct.GetObject(Ent.OwnerId, OpenMode.ForRead), BlockTableRecord)
                    Dim DrawOrder As DrawOrderTable = CType(TrAct.GetObject(Space.DrawOrderTableId, OpenMode.ForWrite), DrawOrderTable)
                    Dim ObjIDs As New ObjectIdCollection
                    ObjIDs.Add(ObjID)
                    ' Both moves can run: with both flags True, the object goes to the bottom and
                    ' then to the top, so it ends on top. With neither flag, nothing moves and the
                    ' method still returns True.
                    If MoveToBottom Then DrawOrder.MoveToBottom(ObjIDs)
                    If MoveToTop Then DrawOrder.MoveToTop(ObjIDs)
                    TrAct.Commit()
                End Using
            Catch ex As Exception
                If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Ändern der Zeichenreihenfolge", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setObjectDrawOrder", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                ' Any failure gives False; the message is sent only with SendErrMsg.
                ret = False
            End Try
            Return ret
        End Function
    End Class

End Namespace
