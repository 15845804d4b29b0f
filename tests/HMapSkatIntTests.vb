Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMap.HMapVerkDB.HMapSkatInt
Imports TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The jobs of HMapSkatInt as the plug-in calls them, on the AutoCAD and SKAT stand-ins. The caches are
''' shared, so the tests of this one class run one after the other, each from empty caches.
''' </summary>
Public Class HMapSkatIntTests
    ''' <summary>
    ''' Pipe-separated TAG=Property pairs that map block attribute tags to SKAT sign properties,
    ''' which gives the seven entries counted in SymbolRows_FillCacheAndSearchLists_UntilCleared.
    ''' BFSTID, BETRID and VZID name no Vsch property. In
    ''' FillAttributes_WritesPropertiesAndPositiveIds they are filled from the id arguments of
    ''' fillAttributes instead.
    ''' </summary>
    Const VzProps As String = "TXT1=Vsch_Text|TXT2=Vsch_Groesse|TXT3=Vsch_Hoehe|TXT4=Vsch_AnordDatum|BFSTID=BfstID|BETRID=BetrID|VZID=VschID"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each one. It empties the
    ''' state and symbol caches and the message log, and puts the drawing scale back to 1000, which
    ''' GetScaleAndRotation changes to 500.
    ''' </summary>
    Public Sub New()
        SkatStates.clear()
        BlInsDefItem.clear()
        TORTERIOMessaging.Messages.Clear()
        HMapVerkDBMain.CurrentDwgScale = 1000
    End Sub

    ''' <summary>
    ''' Fails the test when the row is rejected. The item is then fetched back by its Symb_SkatID,
    ''' so for a duplicate id the cached first item is returned, not one built from this row.
    ''' </summary>
    Private Shared Function AddItem(ByVal Row As DataRow) As BlInsDefItem
        Assert.True(BlInsDefItem.addSymbItem(Row))
        Return BlInsDefItem.findSymbItem(CInt(Row("Symb_SkatID")))
    End Function

    ''' <summary>
    ''' Six decimal places absorb the rounding left by sine, cosine and matrix products in the
    ''' transform checks.
    ''' </summary>
    Private Shared Sub AssertPoint(ByVal Expected As Point3d, ByVal Actual As Point3d)
        Assert.Equal(Expected.X, Actual.X, 6)
        Assert.Equal(Expected.Y, Actual.Y, 6)
        Assert.Equal(Expected.Z, Actual.Z, 6)
    End Sub

    Private Shared Sub AssertScale(ByVal Expected As Scale3d, ByVal Actual As Scale3d)
        AssertPoint(New Point3d(Expected.X, Expected.Y, Expected.Z), New Point3d(Actual.X, Actual.Y, Actual.Z))
    End Sub

#Region "1 sign states"
    <Fact>
    Public Sub States_AddSuffixesToLayerAndBlockNames()
        ' The second argument of StateRow is the layer suffix and the third the block suffix.
        ' State 0 with empty suffixes leaves both names as they are.
        Assert.True(SkatStates.addStateItem(TestDrawing.StateRow(0, "", "")))
        Assert.True(SkatStates.addStateItem(TestDrawing.StateRow(1, "_PLAN", "_SW")))
        Assert.Equal("VZ", SkatStates.getLayerName("VZ", 0))
        Assert.Equal("VZ_PLAN", SkatStates.getLayerName("VZ", 1))
        Assert.Equal("VT_VZ_A_SW", SkatStates.getBlockName("VT_VZ_A", 1))
        ' After clear, States is Nothing, not an empty collection.
        SkatStates.clear()
        Assert.Null(SkatStates.States)
    End Sub

    <Fact>
    Public Sub States_KeepFirstOfAnIdSkipNegativeAndNullRows_AndLogUnknownStates()
        ' A second row with id 1 is still accepted (True), but the first row's "_A" suffix stays
        ' in use.
        Assert.True(SkatStates.addStateItem(TestDrawing.StateRow(1, "_A", "_A")))
        Assert.True(SkatStates.addStateItem(TestDrawing.StateRow(1, "_B", "_B")))
        ' A negative id is accepted but not stored, so getLayerName for -1 falls back to the bare
        ' name and logs it as unknown.
        Assert.True(SkatStates.addStateItem(TestDrawing.StateRow(-1, "_N", "_N")))
        ' A DBNull id and a missing row are both rejected. Of the three messages expected below,
        ' only the first one, naming T_SymbStatus, comes from these two rows.
        Assert.False(SkatStates.addStateItem(TestDrawing.StateRow(DBNull.Value, "_X", "_X")))
        Assert.False(SkatStates.addStateItem(Nothing))
        Assert.Equal("VZ_A", SkatStates.getLayerName("VZ", 1))
        Assert.Equal("VZ", SkatStates.getLayerName("VZ", -1))
        ' An unknown state returns the block name unchanged and adds a message.
        Assert.Equal("VT", SkatStates.getBlockName("VT", 7))
        Assert.Equal(3, TORTERIOMessaging.Messages.Count)
        Assert.Contains("T_SymbStatus", TORTERIOMessaging.Messages(0))
        Assert.Contains("Unbekannter Skat-SymbolStatus (-1)", TORTERIOMessaging.Messages(1))
        Assert.Contains("Unbekannter Skat-SymbolStatus (7)", TORTERIOMessaging.Messages(2))
    End Sub
#End Region

#Region "2 symbol rows"
    <Fact>
    Public Sub SymbolRows_FillCacheAndSearchLists_UntilCleared()
        ' The positional arguments here are the id, the type, the block filter, the background
        ' block, ZoneEnd, a rotation of 90 degrees and a scale multiplier of 1.5.
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "vt_vz_a", "vt_vz_vz00_background", True, 90.0, 1.5, VzProps))
        AddItem(TestDrawing.SymbRow(20, SkatIntType.BMPoint, "VT_BM_P"))
        ' The filter is kept as written, lower case included. The search lists below are
        ' upper-cased.
        Assert.Equal("vt_vz_a", Item.DwgBlockNameFilter)
        Assert.Equal(Math.PI / 2, Item.DwgBlockRotRad, 6)
        Assert.Equal(7, Item.SkatPropsToAtt.Count)
        ' With ZoneEnd set, each filter appears with _SW, _ZONEEND and _ZONEEND_SW variants.
        Assert.Equal("VT_VZ_A,VT_VZ_A_SW,VT_VZ_A_ZONEEND,VT_VZ_A_ZONEEND_SW", BlInsDefItem.BlSearchNames.Vz)
        Assert.Equal("VT_VZ_VZ00_BACKGROUND,VT_VZ_VZ00_BACKGROUND_SW", BlInsDefItem.BlSearchNames.VzBackGround)
        ' The rotation list holds the ROTLEFT and ROTRIGHT blocks and their _SW forms, although
        ' the row names neither of them.
        Assert.Equal("VT_VZ_VZ00_ROTLEFT,VT_VZ_VZ00_ROTLEFT_SW,VT_VZ_VZ00_ROTRIGHT,VT_VZ_VZ00_ROTRIGHT_SW", BlInsDefItem.BlSearchNames.VzRotation)
        Assert.StartsWith("VT_BM_P,VT_BM_P_SW", BlInsDefItem.BlSearchNames.BMAll)
        BlInsDefItem.clear()
        Assert.Null(BlInsDefItem.findSymbItem(10))
        ' After clear, every search list is an empty string, not Nothing, so the concatenation is
        ' "".
        Assert.Equal("", BlInsDefItem.BlSearchNames.Vz & BlInsDefItem.BlSearchNames.VzRotation & BlInsDefItem.BlSearchNames.BMAll)
    End Sub

    <Fact>
    Public Sub SearchLists_TakeEachFilterOnce()
        ' Two rows per type share one filter. Each list below still names it only once, and the Vz
        ' list has no _ZONEEND variants because ZoneEnd is not set.
        For Each ID As Integer In {1, 2}
            BlInsDefItem.addSymbItem(TestDrawing.SymbRow(ID, SkatIntType.Bfst, "BF"))
            BlInsDefItem.addSymbItem(TestDrawing.SymbRow(10 + ID, SkatIntType.Betr, "BE"))
            BlInsDefItem.addSymbItem(TestDrawing.SymbRow(20 + ID, SkatIntType.Vz, "VZ", "BG"))
            BlInsDefItem.addSymbItem(TestDrawing.SymbRow(30 + ID, SkatIntType.BMPoint, "BM"))
        Next
        Assert.Equal("BF,BF_SW", BlInsDefItem.BlSearchNames.Bfst)
        Assert.Equal("BE,BE_SW", BlInsDefItem.BlSearchNames.Betr)
        Assert.Equal("VZ,VZ_SW", BlInsDefItem.BlSearchNames.Vz)
        Assert.Equal("BG,BG_SW", BlInsDefItem.BlSearchNames.VzBackGround)
        Assert.Equal("BM,BM_SW", BlInsDefItem.BlSearchNames.BMPoint)
    End Sub

    <Fact>
    Public Sub SymbolRows_KeepFirstOfAnIdSkipNegativeAndNullRows()
        AddItem(TestDrawing.SymbRow(5, SkatIntType.Vz, "FIRST"))
        ' A duplicate id returns True but leaves the first item in place, as the FIRST filter
        ' checked below shows.
        Assert.True(BlInsDefItem.addSymbItem(TestDrawing.SymbRow(5, SkatIntType.Vz, "SECOND")))
        Assert.True(BlInsDefItem.addSymbItem(TestDrawing.SymbRow(-3, SkatIntType.Vz, "NEGATIVE")))
        Assert.False(BlInsDefItem.addSymbItem(TestDrawing.SymbRow(DBNull.Value, SkatIntType.Vz, "NULL")))
        Assert.False(BlInsDefItem.addSymbItem(Nothing))
        Assert.Equal("FIRST", BlInsDefItem.findSymbItem(5).DwgBlockNameFilter)
        Assert.Null(BlInsDefItem.findSymbItem(-3))
        ' Only the row with id 5 reached BlInsNames. Exactly one message is logged for all the
        ' rows above, and it comes from BlInsNameItem.AddItem.
        Assert.Equal(1, BlNames.BlInsNames.Count)
        Assert.Contains("BlInsNameItem.AddItem", Assert.Single(TORTERIOMessaging.Messages))
    End Sub
#End Region

#Region "3 find a symbol definition"
    <Fact>
    Public Sub FindSymbItem_BySkatIdReferenceAndRoadMarkingId()
        Dim Vz As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A"))
        ' For a BMLine row the filter is a list of road-marking ids, here 12 and 13, instead of a
        ' block name.
        Dim Bm As BlInsDefItem = AddItem(TestDrawing.SymbRow(40, SkatIntType.BMLine, "12;13"))
        Assert.Same(Vz, BlInsDefItem.findSymbItem(10))
        Assert.Null(BlInsDefItem.findSymbItem(11))
        Using Dwg As New TestDrawing("vt_vz_a", "VT_VZ_B")
            ' The drawing defines "vt_vz_a" in lower case, and the insert of "VT_VZ_A" still
            ' resolves to the item whose filter is "VT_VZ_A".
            Assert.Same(Vz, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_A", Point3d.Origin)))
            Assert.Null(BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_B", Point3d.Origin)))
            Assert.Same(Bm, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, 13))
        End Using
    End Sub

    <Fact>
    Public Sub FindSymbItem_MatchesWildcardsSwAndZoneEnd_WholeIdsOnly_AndLogsAnEmptyCache()
        Using Dwg As New TestDrawing("VT_BM_K12_X", "VT_VZ_A_SW", "VT_VZ_A_ZONEEND_SW", "VT_VZ_B_ZONEEND")
            ' With nothing cached yet, the lookup gives Nothing and logs a single message naming
            ' findSymbItem.
            Assert.Null(BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_A_SW", Point3d.Origin)))
            Assert.Contains("findSymbItem", Assert.Single(TORTERIOMessaging.Messages))
            ' In this filter, ? stands for one character and * for any run, so "VT_BM_K12_X"
            ' matches it regardless of case.
            Dim Bm As BlInsDefItem = AddItem(TestDrawing.SymbRow(30, SkatIntType.BMPoint, "vt_bm_k??_*"))
            Dim VzA As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A", ZoneEnd:=True))
            AddItem(TestDrawing.SymbRow(20, SkatIntType.Vz, "VT_VZ_B", ZoneEnd:=False))
            AddItem(TestDrawing.SymbRow(40, SkatIntType.BMLine, "112,7"))
            Assert.Same(Bm, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_BM_K12_X", Point3d.Origin)))
            ' The row for VT_VZ_A has ZoneEnd set, so the _SW and _ZONEEND_SW blocks both resolve
            ' to it. VT_VZ_B has no ZoneEnd, so its _ZONEEND block matches nothing.
            Assert.Same(VzA, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_A_SW", Point3d.Origin)))
            Assert.Same(VzA, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_A_ZONEEND_SW", Point3d.Origin)))
            Assert.Null(BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, Dwg.Insert("VT_VZ_B_ZONEEND", Point3d.Origin)))
            ' Ids are compared whole: 12 is not found inside 112, while 7 is. The comma acts as a
            ' separator here, as the semicolon did in
            ' FindSymbItem_BySkatIdReferenceAndRoadMarkingId.
            Assert.Null(BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, 12))
            Assert.Equal(40, BlInsDefItem.findSymbItem(Dwg.Doc, Dwg.Tr, 7).SkatID)
        End Using
    End Sub
#End Region

#Region "4 insert scale and rotation"
    <Fact>
    Public Sub GetScaleAndRotation_FollowDrawingScaleTypeSettingAndRow()
        ' My.Settings.Default is shared by every test, so the value changed below is put back in
        ' the Finally block.
        Dim Settings = Global.TORTERIO.HMap.HMapVerkDB.My.MySettings.Default
        Dim Vz As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VZ", Rotation:=90.0, ScaleMult:=1.5))
        Dim Bm As BlInsDefItem = AddItem(TestDrawing.SymbRow(20, SkatIntType.BMPoint, "BM", ScaleMult:=0.0))
        HMapVerkDBMain.CurrentDwgScale = 500
        Settings.HMapVerk_ScaleVZ = 2.0
        Try
            ' The expected value fits 500 / 1000 × 1.5 (row multiplier) × 2.0 (HMapVerk_ScaleVZ) =
            ' 1.5.
            AssertScale(New Scale3d(1.5, 1.5, 1.5), Vz.getScale)
            ' The sign marking expects 500 / 1000 = 0.5. Its 0.0 multiplier and the Vz setting
            ' both leave that value unchanged.
            AssertScale(New Scale3d(0.5, 0.5, 0.5), Bm.getScale)
        Finally
            Settings.HMapVerk_ScaleVZ = 1.0
        End Try
        ' The 45 degrees passed in add to the row's 90, and the sum of 135 degrees is returned in
        ' radians.
        Assert.Equal(135.0 / 180.0 * Math.PI, Vz.getRotationRad(45.0), 9)
    End Sub
#End Region

#Region "5 SKAT object to block attributes"
    <Fact>
    Public Sub FillAttributes_WritesPropertiesAndPositiveIds()
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A", PropsToAtt:=VzProps))
        Dim Sign As New Skat.Vsch With {.Vsch_Text = "Zone 30", .Vsch_Groesse = 60, .Vsch_Hoehe = 2.5, .Vsch_AnordDatum = #3/1/2026#}
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim BlRef As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            ' The 5 and 0 are the ids that end up in BFSTID and BETRID. Only the positive one is
            ' written.
            Assert.True(Item.fillAttributes(Dwg.Tr, BlRef, Sign, Sign.GetType, 5, 0))
            ' Expected: the integer 60 as "60", the double 2.5 with a decimal comma as "2,5", and
            ' the date as "20260301". BFSTID gets "5", while BETRID and VZID stay empty.
            Assert.Equal("Zone 30|60|2,5|20260301|5||", String.Join("|", {"TXT1", "TXT2", "TXT3", "TXT4", "BFSTID", "BETRID", "VZID"}.Select(Function(T) Dwg.Att(BlRef, T))))
        End Using
    End Sub

    <Fact>
    Public Sub FillAttributes_FormatsNumbersByGrnNixVdzAndNdz()
        ' Each TAG=Property$$FORMAT unit entry names a format and an optional unit text. XYZ is
        ' not a known format.
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A",
                PropsToAtt:="TXT2=Vsch_Groesse$$GRN cm|TXT3=Vsch_Groesse$$NIX St|TXT4=Vsch_Hoehe$$VDZ|TXT5=Vsch_Hoehe$$NDZ m|TXT6=Vsch_Hoehe$$GRN|TXT7=Vsch_Hoehe$$NIX m|TXT8=Vsch_Groesse$$XYZ"))
        Dim Tags() As String = {"TXT2", "TXT3", "TXT4", "TXT5", "TXT6", "TXT7", "TXT8"}
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim Big As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            Assert.True(Item.fillAttributes(Dwg.Tr, Big, New Skat.Vsch With {.Vsch_Groesse = 60, .Vsch_Hoehe = 12.75}, GetType(Skat.Vsch), -1))
            ' For 60 and 12.75: GRN and NIX give the number with its unit, VDZ gives only the
            ' whole part "12", and NDZ gives the fraction ",75" with the unit. The unknown XYZ
            ' writes nothing.
            Assert.Equal("60 cm|60 St|12|,75 m|12,75|12,75 m|", String.Join("|", Tags.Select(Function(T) Dwg.Att(Big, T))))
            Dim Small As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            Assert.True(Item.fillAttributes(Dwg.Tr, Small, New Skat.Vsch With {.Vsch_Groesse = 0, .Vsch_Hoehe = 0.5}, GetType(Skat.Vsch), -1))
            ' For 0 and 0.5: GRN writes nothing for either value, while NIX still writes "0 St"
            ' and "0,5 m". VDZ gives "0" and NDZ gives ",5 m".
            Assert.Equal("|0 St|0|,5 m||0,5 m|", String.Join("|", Tags.Select(Function(T) Dwg.Att(Small, T))))
        End Using
    End Sub

    <Fact>
    Public Sub FillAttributes_ReportsMissingTag_AndStopsAtUnknownProperty()
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A", PropsToAtt:="NOTAG=Vsch_Text|TXT2=Vsch_Text|TXT3=Unbekannt|TXT4=Vsch_Text"))
        Dim Sign As New Skat.Vsch With {.Vsch_Text = "A"}
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim BlRef As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            ' NOTAG has no attribute in the block. It is reported, and the loop goes on to TXT2.
            ' The unknown property on TXT3 stops the loop, so TXT4 stays empty and the call
            ' returns False.
            Assert.False(Item.fillAttributes(Dwg.Tr, BlRef, Sign, Sign.GetType, -1))
            Assert.Equal("A", Dwg.Att(BlRef, "TXT2"))
            Assert.Equal("", Dwg.Att(BlRef, "TXT4"))
            Assert.Equal(2, TORTERIOMessaging.Messages.Count)
            Assert.Contains("'NOTAG'", TORTERIOMessaging.Messages(0))
            Assert.Contains("Unbekannter Fehler beim Ausfüllen der Attribute", TORTERIOMessaging.Messages(1))
        End Using
    End Sub
#End Region

#Region "6 block attributes back to the SKAT object"
    <Fact>
    Public Sub FillSkatProperties_EvaluatesFormulasIntoProperties()
        ' Each Property=formula pair replaces <<TAG>> with that attribute's text before the value
        ' is set.
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A",
                AttToProps:="Vsch_Text=<<TXT2>> m|Vsch_Groesse=<<TXT3>>|Vsch_Hoehe=<<TXT4>>|Vsch_AnordDatum=<<TXT5>>|Unbekannt=<<TXT2>>"))
        Dim Sign As New Skat.Vsch With {.Vsch_AnordDatum = #3/1/2026#}
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim BlRef As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            Dwg.SetAtt(BlRef, "TXT2", "12")
            Dwg.SetAtt(BlRef, "TXT3", "60 cm")
            Dwg.SetAtt(BlRef, "TXT4", "1,5")
            Dwg.SetAtt(BlRef, "TXT5", "20270101")
            ' Returns True even though the Unbekannt property does not exist. No message is logged
            ' for it, unlike fillAttributes.
            Assert.True(Item.fillSkatProperties(Dwg.Tr, BlRef, Sign, Sign.GetType, -1))
            Assert.Equal("12 m", Sign.Vsch_Text)
            ' "60 cm" going into an Integer property yields the leading number 60, and "1,5" is
            ' read with a decimal comma as 1.5.
            Assert.Equal(60, Sign.Vsch_Groesse)
            Assert.Equal(1.5, Sign.Vsch_Hoehe)
            ' "20270101" is not taken into the Date property. The old date stays, and the one
            ' message names 'DATE'.
            Assert.Equal(#3/1/2026#, Sign.Vsch_AnordDatum)
            Assert.Contains("'DATE'", Assert.Single(TORTERIOMessaging.Messages))
        End Using
    End Sub

    <Fact>
    Public Sub Txt1_IsSpreadOverTxt10ToTxt19_AndJoinedBack()
        Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(10, SkatIntType.Vz, "VT_VZ_A", PropsToAtt:="TXT1=Vsch_Text", AttToProps:="Vsch_Text=<<TXT1-TXT19>>"))
        Dim Lines = Enumerable.Range(0, 12).Select(Function(i) "L" & i).ToArray
        ' Twelve lines, L0 to L11, joined by line feeds.
        Dim Sign As New Skat.Vsch With {.Vsch_Text = String.Join(vbLf, Lines)}
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim BlRef As BlockReference = Dwg.Insert("VT_VZ_A", Point3d.Origin)
            Item.fillAttributes(Dwg.Tr, BlRef, Sign, Sign.GetType, -1)
            ' L0 goes to TXT1 and L1 to L10 go to TXT10 to TXT19. There is no slot for L11, so it
            ' is dropped.
            Assert.Equal(Lines.Take(11), {"TXT1", "TXT10", "TXT11", "TXT12", "TXT13", "TXT14", "TXT15", "TXT16", "TXT17", "TXT18", "TXT19"}.Select(Function(T) Dwg.Att(BlRef, T)))
            ' What is left is TXT1 = L0, TXT10 = L1, TXT11 = "" and TXT12 = L3, with TXT13 to
            ' TXT19 emptied.
            Dwg.SetAtt(BlRef, "TXT11", "")
            For Each Tag As String In {"TXT13", "TXT14", "TXT15", "TXT16", "TXT17", "TXT18", "TXT19"}
                Dwg.SetAtt(BlRef, Tag, "")
            Next
            Item.fillSkatProperties(Dwg.Tr, BlRef, Sign, Sign.GetType, -1)
            ' The <<TXT1-TXT19>> range joins the attributes with line feeds. The empty TXT11
            ' inside the text is kept and the trailing empty tags are dropped, giving L0, L1, an
            ' empty line, then L3.
            Assert.Equal("L0" & vbLf & "L1" & vbLf & vbLf & "L3", Sign.Vsch_Text)
        End Using
    End Sub

    <Fact>
    Public Sub Formulas_TakeBlockNamePartsAndConditionalValues_AndDropAnUnclosedBracket()
        Dim Sign As New Skat.Vsch
        Using Dwg As New TestDrawing("VT_BM_K12_X")
            Dim BlRef As BlockReference = Dwg.Insert("VT_BM_K12_X", Point3d.Origin)
            Dwg.SetAtt(BlRef, "TXT2", "60 cm")
            Dim Cases As New Dictionary(Of String, String) From {
                {"<<$BLNAME$VT_BM_$_X>>", "K12"}, {"<<$BLNAME$VT_VZ_>>", "$BLNAME$VT_VZ_>>"},
                {"<<TXT2$IFEND$CM>>", "60 cm"}, {"<<TXT2$IFEND$MM>>", "TXT2$IFEND$MM>>"},
                {"<<TXT2$IFNOTEND$MM>>", "60 cm"}, {"<<TXT2$IFNOTEND$CM>>", "TXT2$IFNOTEND$CM>>"},
                {"a<<b", "ab"}}
            For Each FormulaCase In Cases
                ' All cases reuse id 30. Without clearing, the cache would keep the first case's
                ' row and ignore the new formula.
                BlInsDefItem.clear()
                Dim Item As BlInsDefItem = AddItem(TestDrawing.SymbRow(30, SkatIntType.BMPoint, "VT_BM_*", AttToProps:="Vsch_Text=" & FormulaCase.Key))
                Item.fillSkatProperties(Dwg.Tr, BlRef, Sign, Sign.GetType, -1)
                Assert.Equal(FormulaCase.Value, Sign.Vsch_Text)
            Next
            ' Across all seven cases, exactly one message is logged.
            Assert.Contains("Kreuzungs-/Pfeilcode", Assert.Single(TORTERIOMessaging.Messages))
        End Using
    End Sub
#End Region

#Region "7 background block"
    <Fact>
    Public Sub DrawExtentsBlRef_PutsBackgroundBehindSignAndText()
        Using Dwg As New TestDrawing("VT_VZ_A")
            ' The rotation is given in degrees (30), as
            ' DrawGroupBlRef2_RestoresSignAfterAnException confirms, and the scale is 0.5. The
            ' sign's own definition is 10 by 10 around its base point.
            Dim Sign As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(50, 20, 0), 30.0, New Scale3d(0.5, 0.5, 0.5))
            Dwg.SetAtt(Sign, "TXT1", "AB")
            Dim Transform As Matrix3d = Sign.BlockTransform
            Dim Bg As BlockReference = BlInsDefItem.drawExtentsBlRef(Dwg.Doc, Dwg.Tr, Dwg.ModSp, Sign, "VT_VZ_VZ00_BACKGROUND", Sign.LayerId, False)
            ' Sign (-5,-5)-(5,5) and TXT1 at (-5,-7.5), 2.5 high: (-5,-8.75)-(5,5), centre raised by 0.25.
            AssertPoint(New Point3d(0, -1.875 + 0.25, 0).TransformBy(Transform), Bg.Position)
            ' The extents are 10 by 13.75. Each side gets 0.05 added (10.05 and 13.8), then
            ' everything is multiplied by 1.01 and by the sign's scale of 0.5. Z is only 1.01 ×
            ' 0.5.
            AssertScale(New Scale3d(10.05 * 1.01 * 0.5, 13.8 * 1.01 * 0.5, 1.01 * 0.5), Bg.ScaleFactors)
            Assert.Equal(Sign.Rotation, Bg.Rotation, 9)
            ' The background records its sign's handle, in hex, in its VZHANDLE attribute.
            Assert.Equal(Hex(Sign.Handle.Value), Dwg.Att(Bg, "VZHANDLE"))
            ' The sign ends where it started, and it stays on top of the draw order, so the
            ' background lies behind it.
            AssertPoint(New Point3d(50, 20, 0), Sign.Position)
            Assert.Equal(Sign.ObjectId, Dwg.TopObjectId)
        End Using
    End Sub

    <Fact>
    Public Sub DrawExtentsBlRef_LeavesNoBackgroundWithoutNameOrVzHandle()
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim Sign As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(50, 20, 0))
            ' An empty block name gives Nothing and adds nothing to model space.
            Assert.Null(BlInsDefItem.drawExtentsBlRef(Dwg.Doc, Dwg.Tr, Dwg.ModSp, Sign, "", Sign.LayerId, True))
            Assert.Single(Dwg.ModSp.Cast(Of ObjectId))
            Assert.Null(BlInsDefItem.drawExtentsBlRef(Dwg.Doc, Dwg.Tr, Dwg.ModSp, Sign, "VT_VZ_VZ00_BACKGROUND_NOHANDLE", Sign.LayerId, True))
            ' With this block name, Nothing is returned and model space again holds only the sign,
            ' so no background reference is left behind. One message names the sign's handle as
            ' "&h" plus hex.
            Assert.Equal(Sign.ObjectId, Assert.Single(Dwg.ModSp.Cast(Of ObjectId)))
            Assert.Contains("VZ-Handle: &h" & Hex(Sign.Handle.Value), Assert.Single(TORTERIOMessaging.Messages))
            AssertPoint(New Point3d(50, 20, 0), Sign.Position)
        End Using
    End Sub
#End Region

#Region "8 group frame"
    <Fact>
    Public Sub DrawGroupBlRef2_CreatesGroupWithStatusAndZoneEnd_ThenEnlargesIt()
        ' State 1 with block suffix "_SW" makes the group block below take "_SW" from the
        ' Vsch_status of 1.
        SkatStates.addStateItem(TestDrawing.StateRow(1, "", "_SW"))
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim SignA As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(0, 0, 0))
            Dim SignB As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(30, 0, 0))
            Dim ZoneEnd As BlockReference = Nothing
            ' ZoneEnd is passed by reference. It starts as Nothing and comes back holding a new
            ' block on top of the draw order.
            Dim Group As BlockReference = BlInsDefItem.drawGroupBlRef2(Dwg.Doc, Dwg.Tr, Dwg.ModSp, "VT_VZ_VZ00_GROUP", SignA, Nothing, ZoneEnd, New Skat.Vsch With {.Vsch_status = 1}, -1, True)
            Assert.Equal("VT_VZ_VZ00_GROUP_SW", TORTERIOAcTools.getBlockName(Dwg.Tr, Group, False))
            AssertPoint(Point3d.Origin, Group.Position)
            ' One 10-unit sign gives 10 × 1.01 = 10.1 in X and Y, and 1.01 in Z.
            AssertScale(New Scale3d(10.1, 10.1, 1.01), Group.ScaleFactors)
            ' The id -1 leaves the GROUP attribute empty.
            Assert.Equal("", Dwg.Att(Group, "GROUP"))
            Assert.Equal(ZoneEnd.ObjectId, Dwg.TopObjectId)

            ' Passing the existing group enlarges and returns that same reference. No sign object
            ' is given this time.
            Assert.Same(Group, BlInsDefItem.drawGroupBlRef2(Dwg.Doc, Dwg.Tr, Dwg.ModSp, "VT_VZ_VZ00_GROUP", SignB, Group, ZoneEnd, Nothing, 3, True))
            ' In B's frame: the old group (-35.05,-5.05)-(-24.95,5.05) and B (-5,-5)-(5,5).
            AssertPoint(New Point3d(14.975, 0, 0), Group.Position)
            ' The union is 40.05 by 10.1. The expected size is 0.1 more in each direction, times
            ' 1.01.
            AssertScale(New Scale3d(40.15 * 1.01, 10.2 * 1.01, 1.01), Group.ScaleFactors)
            Assert.Equal("3", Dwg.Att(Group, "GROUP"))
            ' The zone-end block follows the enlarged group's position and scale. Id 3 is written
            ' to GROUP.
            AssertPoint(Group.Position, ZoneEnd.Position)
            AssertScale(Group.ScaleFactors, ZoneEnd.ScaleFactors)
            Assert.Empty(TORTERIOMessaging.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub DrawGroupBlRef2_RestoresSignAfterAnException()
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim Sign As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(7, 8, 0), 30.0, New Scale3d(2.0, 1.0, 1.0))
            ' A plain Object in place of a SKAT sign makes the call fail, and it returns Nothing.
            Assert.Null(BlInsDefItem.drawGroupBlRef2(Dwg.Doc, Dwg.Tr, Dwg.ModSp, "VT_VZ_VZ00_GROUP", Sign, Nothing, Nothing, New Object, 1, True))
            ' The sign's position, rotation and scale are all back to their values from before the
            ' call, and no group is left in model space.
            AssertPoint(New Point3d(7, 8, 0), Sign.Position)
            Assert.Equal(30.0 / 180.0 * Math.PI, Sign.Rotation, 9)
            AssertScale(New Scale3d(2.0, 1.0, 1.0), Sign.ScaleFactors)
            Assert.Contains("Gruppierungsblocks", Assert.Single(TORTERIOMessaging.Messages))
            Assert.Single(Dwg.ModSp.Cast(Of ObjectId))
        End Using
    End Sub

    <Fact>
    Public Sub DrawGroupBlRef_PassesSetZoneEndOn()
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim Sign As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(7, 8, 0))
            Dim ZoneEnd As BlockReference = Nothing
            ' This overload takes no sign object, so no status suffix is added. The ZoneEnd
            ' reference is still filled and placed at the group.
            Dim Group As BlockReference = BlInsDefItem.drawGroupBlRef(Dwg.Doc, Dwg.Tr, Dwg.ModSp, "VT_VZ_VZ00_GROUP", Sign, Nothing, ZoneEnd, 2, True)
            Assert.Equal("VT_VZ_VZ00_GROUP", TORTERIOAcTools.getBlockName(Dwg.Tr, Group, False))
            Assert.NotNull(ZoneEnd)
            AssertPoint(Group.Position, ZoneEnd.Position)
        End Using
    End Sub
#End Region

#Region "9 block size"
    <Fact>
    Public Sub GetBlSizeUnscaled_MeasuresTheDefinition()
        Using Dwg As New TestDrawing("VT_VZ_A")
            Dim Sign As BlockReference = Dwg.Insert("VT_VZ_A", New Point3d(7, 8, 0), 30.0, New Scale3d(3.0, 3.0, 3.0))
            ' The size is taken from the block definition, 10 by 10, whatever the insert's scale
            ' of 3 and rotation.
            Dim Size As Vector3d = BlInsDefItem.getBlSizeUnscaled(Sign)
            AssertPoint(New Point3d(10, 10, 0), New Point3d(Size.X, Size.Y, Size.Z))
            ' A Nothing reference gives a zero size instead of an error.
            Assert.Equal(0.0, BlInsDefItem.getBlSizeUnscaled(Nothing).X)
        End Using
    End Sub
#End Region

#Region "10 SKAT login lifecycle"
    <Fact>
    Public Sub BlNames_HasNoLogin_AndLogsOutTwice()
        ' No login is made here. Logout and myFinalize are called on an object that never logged
        ' in, and neither call is expected to throw.
        Dim Names As New BlNames("skat", "", "SKAT", 0, "", 1.0)
        Assert.False(Names.DllLoginIsActive)
        Names.Logout()
        Names.myFinalize(True)
        Assert.False(Names.DllLoginIsActive)
        Assert.False(BlNames.DllIsEnabled(True))
    End Sub
#End Region

End Class
