' The start: does AutoCAD's and SKAT's part on the stand-ins in stubs/ and runs each job of HMapSkatInt
' as the plug-in calls it.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMap.HMapVerkDB
Imports TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

Module Program

    ''' <summary>
    ''' Splits Columns at each comma and adds one column of type Object per name; each row array
    ''' then fills those columns in order, so a row with more values than there are names makes
    ''' Rows.Add throw.
    ''' </summary>
    Function NewTable(ByVal Columns As String, ByVal ParamArray Rows()() As Object) As DataTable
        Dim Table As New DataTable
        For Each Col As String In Columns.Split(","c)
            Table.Columns.Add(Col, GetType(Object))
        Next
        For Each Row() As Object In Rows
            Table.Rows.Add(Row)
        Next
        Return Table
    End Function

    ''' <summary>A block of Width x Height centred on its origin, with attribute definitions below it.</summary>
    Sub DefineBlock(ByVal Blocks As BlockTable, ByVal Name As String, ByVal Width As Double, ByVal Height As Double, ByVal ParamArray Tags() As String)
        Dim Def As New BlockTableRecord With {.Name = Name}
        ' The record is added to the block table before any entity is appended to it, because
        ' AppendEntity gives each entity its id through the record's database, which the record
        ' only has once it is in the table.
        Blocks.Add(Def)
        Dim Corners() As Point3d = {New Point3d(-Width / 2, -Height / 2, 0), New Point3d(Width / 2, -Height / 2, 0), New Point3d(Width / 2, Height / 2, 0), New Point3d(-Width / 2, Height / 2, 0)}
        For i As Integer = 0 To 3
            ' Corner i is joined to corner (i + 1) Mod 4, so the fourth line runs from the last
            ' corner back to the first and the outline is closed.
            Def.AppendEntity(New Line(Corners(i), Corners((i + 1) Mod 4)))
        Next
        For i As Integer = 0 To Tags.Length - 1
            ' Each attribute definition sits a quarter of the block height below the one before,
            ' with that same text height: in a 10 x 10 block the first tag stands at y = -5 - 2.5
            ' = -7.5, the second at -10, the third at -12.5.
            Def.AppendEntity(New AttributeDefinition With {.Tag = Tags(i), .Height = Height / 4, .Position = New Point3d(-Width / 2, -Height / 2 - (i + 1) * Height / 4, 0)})
        Next
    End Sub

    ''' <summary>
    ''' Lists only attributes that hold text, each as " TAG=value" with a leading space. Line feeds
    ''' are written as \n so that a two-line sign text stays on one console line.
    ''' </summary>
    Function Attributes(ByVal Tr As Transaction, ByVal BlRef As BlockReference) As String
        Dim ret As String = ""
        For Each AttID As ObjectId In BlRef.AttributeCollection
            Dim Att As AttributeReference = CType(Tr.GetObject(AttID, OpenMode.ForRead), AttributeReference)
            If Att.TextString.Length > 0 Then ret &= " " & Att.Tag & "=" & Att.TextString.Replace(vbLf, "\n")
        Next
        Return ret
    End Function

    Function Placement(ByVal BlRef As BlockReference) As String
        ' Rotation is held in radians and printed in degrees, so pi/4 prints as 45.
        Return "Position " & BlRef.Position.ToString & ", Drehung " & Format(BlRef.Rotation * 180 / Math.PI, "0.##") & "°, Skalierung " & BlRef.ScaleFactors.ToString & ", Ausdehnung " & BlRef.GeometricExtents.ToString
    End Function

    Function SkatProps(ByVal Sign As Skat.Vsch) As String
        Return "Text '" & Sign.Vsch_Text.Replace(vbLf, "\n") & "', Größe " & Sign.Vsch_Groesse & ", Höhe " & Sign.Vsch_Hoehe & ", Anordnung " & Format(Sign.Vsch_AnordDatum, "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' The configuration rows are loaded before the loop asks findSymbItem for 274. All drawing
    ''' work runs in one transaction, which is committed only after fillSkatProperties, the last
    ''' step that reads or writes the drawing.
    ''' </summary>
    Sub Main()
        ' SKAT's part: the configuration rows as MdbIsEnabled reads them from T_SymbolStatus and T_SymbolSkatToDwg.
        For Each Row As DataRow In NewTable("STAT_ID,STAT_BezShort,STAT_BezLong,STAT_EntLayerSuffix,STAT_EntBlNameSuffix,STAT_IsEditable,STAT_Order",
                {0, "B", "Bestand", "", "", 1, 0}, {1, "G", "Geplant", "_PLAN", "_SW", 1, 1}).Rows
            ' Two states are registered. State 0 has empty layer and block suffixes; state 1 has
            ' the suffixes _PLAN and _SW. The drawing below defines both VT_VZ_274 and
            ' VT_VZ_274_SW to match them.
            HMapSkatInt.SkatStates.addStateItem(Row)
        Next
        For Each Row As DataRow In NewTable("Symb_SkatID,Symb_SkatObjType,Symb_Description,Symb_DwgBlockName,Symb_DwgBlockNameFilter,Symb_DwgBlocknameBackGround," &
                "Symb_DwgBlockName_ZoneEndExists,Symb_DwgBlockLayer,Symb_DwgBlockRotation,Symb_DwgBlockScaleMult,Symb_HMapInsOffsetX,Symb_HMapInsOffsetY,Symb_DwgDrawFunction,Symb_SkatPropsToAtt,Symb_DwgAttToSkatProps",
                {274, SkatIntType.Vz, "Zulässige Höchstgeschwindigkeit", "VT_VZ_274", "VT_VZ_274", "VT_VZ_VZ00_BACKGROUND", True, "VZ", 90.0, 1.5, 0.0, 0.0, "",
                 "TXT1=Vsch_Text|TXT2=Vsch_Groesse$$GRN cm|TXT3=Vsch_Hoehe$$VDZ|TXT4=Vsch_Hoehe$$NDZ m|TXT5=Vsch_AnordDatum|VZID=VschID",
                 "Vsch_Text=<<TXT1-TXT19>>|Vsch_Groesse=<<TXT2>>|Vsch_Hoehe=<<TXT3>><<TXT4>>|Vsch_AnordDatum=<<TXT5>>"},
                {1202, SkatIntType.BMPoint, "Pfeil geradeaus", "VT_BM_K12_X", "1201;1202", "", False, "BM", 0.0, 0.0, 0.0, 0.0, "", "", ""}).Rows
            ' Row 274 carries both attribute maps: SKAT properties to TXT1–TXT5 and VZID, and tags
            ' back to properties, with TXT1 to TXT19 read for Vsch_Text. Row 1202 is a
            ' ground-marking point with the filter text 1201;1202 and no maps.
            BlInsDefItem.addSymbItem(Row)
        Next

        ' AutoCAD's part: a drawing with the blocks that the rows name, at scale 1:500.
        HMapVerkDBMain.CurrentDwgScale = 500
        ' The new drawing starts with only model space and layer "0". The block and layer tables
        ' are therefore opened for write below, since blocks and layers are added to them.
        Dim Doc As New Document
        Using Tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = CType(Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
            ' TXT10 to TXT19 are defined besides TXT1 to TXT5 and VZID, so the range TXT1-TXT19
            ' that row 274 reads for Vsch_Text finds tags. TXT6 to TXT9 are not defined.
            Dim SignTags() As String = {"TXT1", "TXT10", "TXT11", "TXT12", "TXT13", "TXT14", "TXT15", "TXT16", "TXT17", "TXT18", "TXT19", "TXT2", "TXT3", "TXT4", "TXT5", "VZID"}
            DefineBlock(Blocks, "VT_VZ_274", 10, 10, SignTags)
            DefineBlock(Blocks, "VT_VZ_274_SW", 10, 10, SignTags)
            ' The background block and both group blocks are 1 x 1 and carry one attribute each,
            ' VZHANDLE or GROUP; the zone-end block carries none.
            DefineBlock(Blocks, "VT_VZ_VZ00_BACKGROUND", 1, 1, "VZHANDLE")
            DefineBlock(Blocks, "VT_VZ_VZ00_GROUP", 1, 1, "GROUP")
            DefineBlock(Blocks, "VT_VZ_VZ00_GROUP_SW", 1, 1, "GROUP")
            DefineBlock(Blocks, "VT_VZ_VZ00_GROUP_ZONEEND", 1, 1)
            Dim ModSp As BlockTableRecord = CType(Tr.GetObject(Blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            Dim Layers As LayerTable = CType(Tr.GetObject(Doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)

            ' Sign 1 has status 1 and a two-line text; sign 2 has status 0. The two signs
            ' therefore go through different rows of the state table.
            Dim Signs() As Skat.Vsch = {
                New Skat.Vsch With {.Vsch_status = 1, .Vsch_Text = "Zone" & vbLf & "30", .Vsch_Groesse = 60, .Vsch_Hoehe = 2.75, .Vsch_AnordDatum = #3/1/2026#},
                New Skat.Vsch With {.Vsch_status = 0, .Vsch_Text = "30", .Vsch_Groesse = 0, .Vsch_Hoehe = 2.5, .Vsch_AnordDatum = #4/15/2026#}}
            Dim Directions() As Double = {0.0, 45.0}
            ' These variables are kept outside the loop so that the second call to drawGroupBlRef2
            ' receives the group and zone end that the first call left. After the loop, SignBlRef
            ' still holds sign 2.
            Dim GroupBlRef As BlockReference = Nothing, ZoneEndBlRef As BlockReference = Nothing
            Dim SignBlRef As BlockReference = Nothing
            For i As Integer = 0 To 1
                Dim Sign As Skat.Vsch = Signs(i)
                Dim Item As BlInsDefItem = BlInsDefItem.findSymbItem(274)
                Dim LayerName As String = HMapSkatInt.SkatStates.getLayerName(Item.DwgBlockLayer, Sign.Vsch_status)
                ' A layer is added only the first time its name comes up, because adding a name
                ' the table already has throws.
                If Not Layers.Has(LayerName) Then Layers.Add(New LayerTableRecord With {.Name = LayerName})
                Dim BlockName As String = HMapSkatInt.SkatStates.getBlockName(Item.DwgBlockName, Sign.Vsch_status)
                ' The signs are placed 30 units apart along x, at (100,200) and (130,200), with
                ' directions 0 and 45. InsertAttRefs True gives each reference the attributes of
                ' its definition, which fillAttributes fills next.
                Dim SignID As ObjectId = TORTERIOAcTools.BlockRefInsert(Tr, Doc, ModSp, BlockName, New Point3d(100 + 30 * i, 200, 0), Layers(LayerName),
                        Item.getScale, Item.getRotationRad(Directions(i)), True, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg)
                SignBlRef = CType(Tr.GetObject(SignID, OpenMode.ForWrite), BlockReference)
                Console.WriteLine("Schild " & (i + 1) & ": '" & Item.SkatDescription & "', Block " & BlockName & " auf Layer " & LayerName & ", " & Placement(SignBlRef))
                ' The result of fillAttributes is printed first, then every attribute of the sign
                ' that now holds text.
                Console.WriteLine("  fillAttributes: " & Item.fillAttributes(Tr, SignBlRef, Sign, Sign.GetType, -1, -1, 4711 + i) & Attributes(Tr, SignBlRef))

                Dim BgBlRef As BlockReference = BlInsDefItem.drawExtentsBlRef(Doc, Tr, ModSp, SignBlRef, Item.DwgBlocknameBackGround, SignBlRef.LayerId, True)
                Console.WriteLine("  Hintergrund: " & Placement(BgBlRef) & "," & Attributes(Tr, BgBlRef))

                ' GroupBlRef is replaced by what the call returns; for the first sign, the
                ' previous group passed in is still Nothing.
                GroupBlRef = BlInsDefItem.drawGroupBlRef2(Doc, Tr, ModSp, "VT_VZ_VZ00_GROUP", SignBlRef, GroupBlRef, ZoneEndBlRef, Sign, 1, True)
                Console.WriteLine("  Gruppe " & TORTERIOAcTools.getBlockName(Tr, GroupBlRef, False) & ": " & Placement(GroupBlRef) & "," & Attributes(Tr, GroupBlRef))
                Console.WriteLine("  ZoneEnd " & TORTERIOAcTools.getBlockName(Tr, ZoneEndBlRef, False) & ": " & Placement(ZoneEndBlRef))
                ' The sign's placement is printed again after the group step, so any move the
                ' group step made to the sign shows up.
                Console.WriteLine("  Schild danach: " & Placement(SignBlRef))
            Next

            Console.WriteLine("findSymbItem über die Blockreferenz: '" & BlInsDefItem.findSymbItem(Doc, Tr, SignBlRef).SkatDescription & "'")
            Console.WriteLine("findSymbItem über Bodenmarkierung 1202: '" & BlInsDefItem.findSymbItem(Doc, Tr, 1202).SkatDescription & "'")
            Console.WriteLine("getBlSizeUnscaled: " & BlInsDefItem.getBlSizeUnscaled(SignBlRef).ToString)

            ' TXT10 of sign 2 is set to "Ende" so that the TXT1-TXT19 range of row 274 has a
            ' further line to read back into Vsch_Text.
            TORTERIOAcTools.BlockRefSetAttValue(Tr, SignBlRef.AttributeCollection, "TXT10", "Ende", False, False)
            ' Signs(1) is sign 2, the sign whose reference SignBlRef holds, so the before and
            ' after lines show what fillSkatProperties wrote from its attributes.
            Console.WriteLine("SKAT-Objekt vorher: " & SkatProps(Signs(1)))
            Console.WriteLine("fillSkatProperties: " & BlInsDefItem.findSymbItem(274).fillSkatProperties(Tr, SignBlRef, Signs(1), Signs(1).GetType, -1))
            Console.WriteLine("SKAT-Objekt nachher: " & SkatProps(Signs(1)))
            Tr.Commit()
        End Using

        Console.WriteLine("Suchlisten: Vz '" & BlInsDefItem.BlSearchNames.Vz & "', VzBackGround '" & BlInsDefItem.BlSearchNames.VzBackGround &
                "', VzRotation '" & BlInsDefItem.BlSearchNames.VzRotation & "', BMAll '" & BlInsDefItem.BlSearchNames.BMAll & "'")

        Dim Names As New HMapSkatInt.BlNames("skat", "", "SKAT", 0, "", 1.0)
        Console.WriteLine("DllLoginIsActive: " & Names.DllLoginIsActive & ", DllIsEnabled: " & HMapSkatInt.BlNames.DllIsEnabled())
        Names.myFinalize(True)
        Console.WriteLine("nach myFinalize: DllLoginIsActive " & Names.DllLoginIsActive)

        Console.WriteLine("Meldungen:")
        ' Every message passed to MessageAdd during the run is printed here, including failed
        ' insertions and failed attribute reads.
        For Each Msg As String In TORTERIOMessaging.Messages
            Console.WriteLine("  " & Msg)
        Next
    End Sub

End Module
