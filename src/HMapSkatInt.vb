' Caches two tables from a configuration database and uses them to convert between external symbol
' records and AutoCAD block references. MdbIsEnabled loads the symbol table and the symbol-status
' table into shared fields of HMapSkatInt, and DllIsEnabled decides whether that load is
' attempted. Each status row becomes a SkatStates.StateItem, which supplies layer and block name
' suffixes. Each symbol row becomes a BlInsDefItem through BlInsDefItem.addSymbItem; its
' constructor also fills the shared BlSearchNames lists as a side effect. Those items then scale
' and rotate blocks, move values between object properties and block attributes by reflection, and
' draw background and group frame blocks around sign blocks. Logout releases the late-bound COM
' handles and disposes the shared tables, and BlInsDefItem.clear and SkatStates.clear reset the
' caches, so these resets must run before any reload.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
'  Autodesk ab 2013
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Holder for the state that the nested SkatStates and BlNames read and reset directly: the check
''' flags, the shared COM handle and the two configuration tables. All of it is Shared, so every
''' BlNames instance sees the same values.
''' </summary>
Public Class HMapSkatInt
    ''' <summary>
    ''' Holds the same placeholder token that MdbIsEnabled replaces from settings when it resolves
    ''' the configuration database file name.
    ''' </summary>
    Const DllPath As String = "<TORTERIOAcadAppsPath>\HMapSkatIntNET\skatcad.dll"
    ''' <summary>
    ''' Used in two ways. drawExtentsBlRef multiplies it by the last text height to lift the
    ''' background centre, for example 0.1 × 2.0 = 0.2. drawGroupBlRef2 multiplies it by
    ''' CurrentDwgScale/1000 to pad a resized group frame, for example 0.1 × 500/1000 = 0.05 added
    ''' to width and height.
    ''' </summary>
    Private Const VzGroupSizeAdd = 0.1  'als prozent von Texthöhe
    ''' <summary>
    ''' Padding that drawExtentsBlRef adds to both background sizes after scaling by
    ''' CurrentDwgScale/1000. At a drawing scale of 1000 this adds 0.05. At 250 it adds 0.0125.
    ''' </summary>
    Private Const VzBackGroundSizeAdd = 0.05 'als prozent von VzCo-Blockhöhe

    ''' <summary>
    ''' Set only through myFinalize. Once it is True, DllIsEnabled skips its probe, and MdbIsEnabled
    ''' skips reloading a missing status table. Nothing in this class sets it back to False, and it
    ''' is shared by all instances.
    ''' </summary>
    Private Shared pShutDownAcadIsActive As Boolean = False
    ''' <summary>
    ''' Marks that the 32-bit probe in DllIsEnabled has run, so the probe runs at most once per
    ''' session.
    ''' </summary>
    Private Shared pDllIsChecked As Boolean = False
    ''' <summary>
    ''' First operand of the AndAlso in DllIsEnabled. While it is False, DllIsEnabled returns False
    ''' without calling MdbIsEnabled.
    ''' </summary>
    Private Shared pDllIsEnabled As Boolean = False
    ''' <summary>
    ''' Late-bound object shared by all BlNames instances. DllLoginIsActive reports whether it is
    ''' set, and Logout releases it. Because it is Shared, a Logout on any instance ends the session
    ''' for all of them.
    ''' </summary>
    Friend Shared pSkatCommon = Nothing

    ''' <summary>
    ''' Rows of T_SymbolSkatToDwg ordered by SYMB_ID. MdbIsEnabled stores it only when the query
    ''' returns at least one row, and Logout disposes it and sets it to Nothing.
    ''' </summary>
    Private Shared pMdbConfTable As DataTable = Nothing
    ''' <summary>
    ''' Rows of T_SymbolStatus ordered by STAT_ID. Like the symbol table, it stays Nothing when the
    ''' query returns no rows, and MdbIsEnabled reports success only when both tables are set.
    ''' </summary>
    Private Shared pMdbSkatStateTable As DataTable = Nothing

#Region "Blockname-Konvertierung"
    ''' <summary>
    ''' Shared cache of symbol status definitions keyed by status ID. It supplies the layer and
    ''' block name suffixes that mark an object's status on the drawing.
    ''' </summary>
    Public Class SkatStates
        ''' <summary>
        ''' Keyed by StatID.ToString. It is Nothing until the first addStateItem after a clear.
        ''' getLayerName and getBlockName call States.Contains with no Nothing check, so at least
        ''' one state must be added before either is used.
        ''' </summary>
        Friend Shared States As Collection = Nothing

        ''' <summary>
        ''' Empties the collection and sets it to Nothing, so the next addStateItem creates a fresh
        ''' one.
        ''' </summary>
        Friend Shared Sub clear()
            If States IsNot Nothing Then
                States.Clear()
                States = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Builds a StateItem from one T_SymbolStatus row. The result is False only for a Nothing
        ''' row or when the constructor throws, for example when a DBNull sits in an integer column.
        ''' A row with a negative STAT_ID is skipped but still returns True.
        ''' </summary>
        Friend Shared Function addStateItem(ByRef ConfigDbRow As DataRow) As Boolean
            Dim ret As Boolean = True
            Try
                If ConfigDbRow IsNot Nothing Then
                    Dim StateItem As New StateItem(ConfigDbRow)
                    If StateItem IsNot Nothing AndAlso StateItem.StatID >= 0 Then
                        If States Is Nothing Then States = New Collection
                        ' The Contains check keeps the first row for an ID; a second
                        ' Collection.Add with the same key would throw. Rows arrive ordered by
                        ' STAT_ID, so a duplicate ID keeps whichever row the database returned
                        ' first.
                        If Not States.Contains(StateItem.StatID.ToString) Then
                            States.Add(StateItem, StateItem.StatID.ToString)
                        End If
                    End If
                Else    'kein neuer Datensatz
                    ret = False
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler beim Hinzufügen eines Datensatzes aus der ConfigDB (T_SymbStatus) zum internen Cache", _
                        "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.SkatStates.AddItem", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                ret = False
            End Try
            Return ret
        End Function
        ''' <summary>
        ''' Appends the status's layer suffix to the given layer name. For example, layer "VZ" with
        ''' a suffix "_P" becomes "VZ_P". An empty suffix leaves the name unchanged. An unknown
        ''' status logs an error and returns the original name, so callers always get a usable name
        ''' back.
        ''' </summary>
        Friend Shared Function getLayerName(ByVal OrigLayerName As String, ByVal SkatSymbStatus As Integer) As String
            Dim ret As String = OrigLayerName
            If States.Contains(SkatSymbStatus.ToString) Then
                With CType(States(SkatSymbStatus.ToString), StateItem)
                    If .LayerNameSuffix IsNot Nothing AndAlso .LayerNameSuffix.Length > 0 Then
                        ret &= .LayerNameSuffix
                    End If
                End With
            Else
                TORTERIOMessaging.MessageAdd("Unbekannter Skat-SymbolStatus (" & SkatSymbStatus.ToString & ")", _
                        "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.SkatStates.getLayerName", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Block-name counterpart of getLayerName. drawGroupBlRef2 uses it to pick the
        ''' status-specific group block. For example, "VT_VZ_VZ00_GROUP" with a suffix "_SW" gives
        ''' "VT_VZ_VZ00_GROUP_SW", which is exactly the second entry of GroupDefBlNames.
        ''' </summary>
        Friend Shared Function getBlockName(ByVal OrigBlockName As String, ByVal SkatSymbStatus As Integer) As String
            Dim ret As String = OrigBlockName
            If States.Contains(SkatSymbStatus.ToString) Then
                With CType(States(SkatSymbStatus.ToString), StateItem)
                    If .BlockNameSuffix IsNot Nothing AndAlso .BlockNameSuffix.Length > 0 Then
                        ret &= .BlockNameSuffix
                    End If
                End With
            Else
                TORTERIOMessaging.MessageAdd("Unbekannter Skat-SymbolStatus (" & SkatSymbStatus.ToString & ")", _
                        "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.SkatStates.getBlockName", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
            End If

            Return ret
        End Function
        ''' <summary>
        ''' One T_SymbolStatus row held as plain fields. getLayerName and getBlockName read only the
        ''' two suffix fields from it.
        ''' </summary>
        Public Class StateItem
            Friend StatID As Integer = 0
            Friend DescShort As String = ""
            Friend DescLong As String = ""
            Friend LayerNameSuffix As String = ""
            Friend BlockNameSuffix As String = ""
            Friend IsEditable As Boolean = True
            Friend Order As Integer = 0

            ''' <summary>
            ''' The CType casts throw on DBNull or non-numeric values, and addStateItem catches
            ''' that. DBNull.ToString yields an empty string, so a missing text column becomes ""
            ''' rather than failing.
            ''' </summary>
            Friend Sub New(ByVal ConfigDbRow As DataRow)
                StatID = CType(ConfigDbRow("STAT_ID"), Integer)
                DescShort = ConfigDbRow("STAT_BezShort").ToString
                DescLong = ConfigDbRow("STAT_BezLong").ToString
                LayerNameSuffix = ConfigDbRow("STAT_EntLayerSuffix").ToString
                BlockNameSuffix = ConfigDbRow("STAT_EntBlNameSuffix").ToString
                ' Any positive value counts as editable; zero or a negative value counts as not
                ' editable.
                IsEditable = (CType(ConfigDbRow("STAT_IsEditable"), Integer) > 0)
                Order = CType(ConfigDbRow("STAT_Order"), Integer)
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Per-session wrapper around late-bound COM lookup objects, plus the shared symbol definition
    ''' cache and the helper block names that the drawing routines use.
    ''' </summary>
    Public Class BlNames
        Private pUserDefinedVzPath As String = ""
        ''' <summary>
        ''' These instance fields hold late-bound COM objects. Logout releases each one that is not
        ''' Nothing and then sets it to Nothing, so calling Logout twice is harmless.
        ''' </summary>
        Private pAllVschAttrib = Nothing
        Private pVkzMaterial = Nothing
        Private pVkzBfstTyp = Nothing
        Private pVkzVschFormat = Nothing
        Private pVkzVschAusfuehrung = Nothing
        Private pVkzVschFolienTyp = Nothing
        Private pVkzVSchCodeNames = Nothing
        Private pVkzPlaningStatus = Nothing
        Private pBmrkCodes = Nothing

        Private Const pCheckMapObjectsInstalled As Boolean = True
        Private pMapObjectsInstalled As Boolean = False

        ''' <summary>
        ''' BlInsDefItem entries keyed by SkatID.ToString, filled by BlInsDefItem.addSymbItem. The
        ''' two findSymbItem overloads that scan it walk it in insertion order and return the first
        ''' match, so the order of adding decides which entry wins when filters overlap.
        ''' </summary>
        Friend Shared BlInsNames As Collection = Nothing

        Friend Shared GroupDefID As Integer = 9999998
        ''' <summary>
        ''' Each of these arrays pairs a base block name with its _SW variant. This is the same
        ''' naming pair that BlInsDefItem adds to the BlSearchNames lists.
        ''' </summary>
        Friend Shared GroupDefBlNames() As String = {"VT_VZ_VZ00_GROUP", "VT_VZ_VZ00_GROUP_SW"}
        Friend Shared GroupDefHelperBlNames() As String = {"VT_VZ_VZ00_GROUP_ZONEEND", "VT_VZ_VZ00_GROUP_ZONEEND_SW"}
        Friend Shared OtherDefHelperBlNames() As String = {"VT_VZ_VZ00_BACKGROUND", "VT_VZ_VZ00_BACKGROUND_SW"}

#Region "Constructor + loginout"
        ''' <summary>
        ''' Runs DllIsEnabled with error messages on; that call also loads the configuration tables
        ''' through MdbIsEnabled. Everything else in the constructor depends on that check passing.
        ''' </summary>
        Public Sub New(ByVal LoginName As String, ByVal LoginPwd As String, ByVal ODBCName As String, _
                ByVal ErrLevel As Integer, ByVal UserDefinedVzPath As String, ByVal LineSegDist As Double)

            MyBase.New()

            'Check libs installed
            If DllIsEnabled(True) Then

                Dim AreDBsConnected As Boolean = False
                Try
                    TORTERIOMessaging.MessageAdd("Verbindungsaufbau mit 'skatcad.dll' nicht unterstützt", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.New", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    Logout()
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler beim Initialisieren von 'skatcad.dll'", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.New", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    Logout()
                End Try

                ' Logout is the common cleanup path. If the COM object, the connection flag or
                ' either shared table is missing, Logout releases everything, including the tables
                ' that other instances share.
                If HMapSkatInt.pSkatCommon Is Nothing OrElse AreDBsConnected = False _
                        OrElse HMapSkatInt.pMdbConfTable Is Nothing OrElse HMapSkatInt.pMdbSkatStateTable Is Nothing Then
                    Logout()
                Else

                End If
            End If
        End Sub
        ''' <summary>
        ''' When asked to mark a shutdown, the method sets the shared flag before calling Logout.
        ''' That order matters: after Logout disposes the tables, later DllIsEnabled calls skip the
        ''' probe and MdbIsEnabled does not reload a missing status table.
        ''' </summary>
        Public Sub myFinalize(ByVal ShutDownAcadIsActive As Boolean)
            If ShutDownAcadIsActive Then
                HMapSkatInt.pShutDownAcadIsActive = True
            End If
            Logout()
        End Sub
        ''' <summary>
        ''' Releases every COM handle and disposes both shared tables. The tables are shared, so
        ''' this also affects every other instance until MdbIsEnabled reloads them. Each block is
        ''' guarded by a Nothing check and resets its field, so repeated calls are harmless.
        ''' </summary>
        Public Sub Logout()
            ' With Resume Next, a release that throws, for example on an object already detached
            ' from its COM server, does not stop the remaining releases and disposals.
            On Error Resume Next
            If pAllVschAttrib IsNot Nothing Then
                ' ReleaseComObject lowers the wrapper's reference count by one, and
                ' FinalReleaseComObject then sets it to zero. The object is therefore freed even
                ' if several references to it were taken.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pAllVschAttrib)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pAllVschAttrib)
                pAllVschAttrib = Nothing
            End If

            If pVkzMaterial IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzMaterial)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzMaterial)
                pVkzMaterial = Nothing
            End If
            If pVkzBfstTyp IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzBfstTyp)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzBfstTyp)
                pVkzBfstTyp = Nothing
            End If
            If pVkzVschFormat IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzVschFormat)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzVschFormat)
                pVkzVschFormat = Nothing
            End If
            If pVkzVschAusfuehrung IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzVschAusfuehrung)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzVschAusfuehrung)
                pVkzVschAusfuehrung = Nothing
            End If
            If pVkzVschFolienTyp IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzVschFolienTyp)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzVschFolienTyp)
                pVkzVschFolienTyp = Nothing
            End If
            If pVkzVSchCodeNames IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzVSchCodeNames)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzVSchCodeNames)
                pVkzVSchCodeNames = Nothing
            End If
            If pVkzPlaningStatus IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pVkzPlaningStatus)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pVkzPlaningStatus)
                pVkzPlaningStatus = Nothing
            End If
            If pBmrkCodes IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBmrkCodes)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pBmrkCodes)
                pBmrkCodes = Nothing
            End If
            ' The shared handle goes last. After this, DllLoginIsActive returns False for every
            ' instance.
            If HMapSkatInt.pSkatCommon IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(HMapSkatInt.pSkatCommon)
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(HMapSkatInt.pSkatCommon)
                HMapSkatInt.pSkatCommon = Nothing
            End If

            ' Disposes the table and sets the field to Nothing, so the next MdbIsEnabled call
            ' reads the file again.
            If HMapSkatInt.pMdbConfTable IsNot Nothing Then
                HMapSkatInt.pMdbConfTable.Dispose()
                HMapSkatInt.pMdbConfTable = Nothing
            End If
            If HMapSkatInt.pMdbSkatStateTable IsNot Nothing Then
                HMapSkatInt.pMdbSkatStateTable.Dispose()
                HMapSkatInt.pMdbSkatStateTable = Nothing
            End If

            ' Forces a collection and waits for finalizers, so released COM wrappers are finalized
            ' now rather than at some later collection.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' Restores normal error handling for the rest of the procedure.
            On Error GoTo 0
        End Sub
        ''' <summary>
        ''' Reports whether the shared COM handle is set. It does not check the tables or the
        ''' library.
        ''' </summary>
        Public Function DllLoginIsActive() As Boolean 'Wird im User Interface aufgerufen
            Return (Not (HMapSkatInt.pSkatCommon Is Nothing))

        End Function
#End Region

#Region "Selection"
        Public Sub selectSkatElementsOnScreen()
        End Sub
        Public Sub selectNoSkatElementsOnScreen()
        End Sub

#End Region

#Region "Dll-/Mdb-Check"
        ''' <summary>
        ''' On its first call, and only when not yet enabled and no shutdown is flagged, the method
        ''' runs the 32-bit check and marks the probe as done. It returns pDllIsEnabled AndAlso
        ''' MdbIsEnabled. Because of the short-circuit, the tables are only loaded when
        ''' pDllIsEnabled is already True.
        ''' </summary>
        Public Shared Function DllIsEnabled(Optional ByVal SendErrMsg As Boolean = False) As Boolean
            If HMapSkatInt.pDllIsEnabled = False _
                    AndAlso HMapSkatInt.pDllIsChecked = False _
                    AndAlso HMapSkatInt.pShutDownAcadIsActive = False _
                    AndAlso TORTERIOAcConn.running32BIT(False) Then
                ' Marks the probe as done so that later calls skip running32BIT. pDllIsEnabled
                ' itself is not changed here.
                HMapSkatInt.pDllIsChecked = True    'keine DLL, sondern active x
            End If

            Return (HMapSkatInt.pDllIsEnabled AndAlso MdbIsEnabled(SendErrMsg))
        End Function

        ''' <summary>
        ''' Loads the two tables from the configuration database when needed and reports whether
        ''' both are present. AndAlso binds tighter than OrElse, so the load runs when the symbol
        ''' table is missing, or when only the status table is missing and no shutdown is flagged.
        ''' Errors are logged only when SendErrMsg is True.
        ''' </summary>
        Private Shared Function MdbIsEnabled(Optional ByVal SendErrMsg As Boolean = False) As Boolean
            ''Tables laden
            If HMapSkatInt.pMdbConfTable Is Nothing OrElse HMapSkatInt.pMdbSkatStateTable Is Nothing _
                    AndAlso HMapSkatInt.pShutDownAcadIsActive = False Then
                '' ConfigDB checken
                TORTERIOMessaging.MessageAdd("Prüfung Zugriff auf 'HMapSkatInterface.mdb'", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.Log, False, Nothing)
                ' The file name from the settings may contain the <TORTERIOAcadAppsPath>
                ' placeholder, which is replaced by the configured path.
                Dim ConfigMDBFullFileName As String = My.Settings.HMapVerkDB_ConfigFileName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
                ' If the file is missing, nothing is loaded. The result then depends only on
                ' tables that an earlier call may have stored.
                If My.Computer.FileSystem.FileExists(ConfigMDBFullFileName) Then
                    ' Declared outside the Try so that the Finally block can close and dispose it
                    ' whatever happens inside.
                    Dim OLEConn As System.Data.OleDb.OleDbConnection = Nothing
                    Try
                        ' getOLEConnectionString returns "" for a path that does not end in .mdb.
                        ' Open then throws on the empty connection string, and the Catch below
                        ' logs it as an open failure.
                        OLEConn = New System.Data.OleDb.OleDbConnection(getOLEConnectionString(ConfigMDBFullFileName))
                        OLEConn.Open()

                        '' -1: SymboleSKAT-DWG-Symbole
                        'DataTable
                        Dim MdbConfTableTMP As New DataTable("T_SymbolSkatToDwg")
                        ' The ORDER BY fixes the row order, and callers that add items in row
                        ' order rely on this, because BlNames.BlInsNames lookups return the first
                        ' match.
                        Dim MdbConfSqlStr As String = "SELECT * FROM T_SymbolSkatToDwg ORDER BY SYMB_ID"
                        Dim OLEAdapter As New System.Data.OleDb.OleDbDataAdapter(MdbConfSqlStr, OLEConn)
                        ' The connection is already open, so Fill leaves it open for the second
                        ' query instead of opening and closing it itself.
                        OLEAdapter.Fill(MdbConfTableTMP)
                        ' An empty result leaves the shared field unchanged, and MdbIsEnabled then
                        ' returns False. Each table is stored independently, so a loaded symbol
                        ' table stays cached even when the status query fails.
                        If MdbConfTableTMP IsNot Nothing AndAlso MdbConfTableTMP.Rows.Count > 0 Then
                            HMapSkatInt.pMdbConfTable = MdbConfTableTMP
                            TORTERIOMessaging.MessageAdd("Prüfung(1) Zugriff auf 'HMapSkatInterface.mdb' positiv.", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.Log, False, Nothing)
                        Else
                            If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Zugriff auf Tabelle 'T_SymbolSkatToDwg' in ConfigDatenbank: " & vbCrLf & ConfigMDBFullFileName, _
                                    "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                        End If

                        '' -2: SymboleStatus
                        'DataTable
                        Dim MdbSkatStateTableTMP As New DataTable("T_SymbolStatus")
                        Dim MdbSkatStateSqlStr As String = "SELECT * FROM T_SymbolStatus ORDER BY STAT_ID"
                        ' A second adapter runs on the same open connection, so both tables come
                        ' from a single connection.
                        OLEAdapter = New System.Data.OleDb.OleDbDataAdapter(MdbSkatStateSqlStr, OLEConn)
                        OLEAdapter.Fill(MdbSkatStateTableTMP)
                        If MdbSkatStateTableTMP IsNot Nothing AndAlso MdbSkatStateTableTMP.Rows.Count > 0 Then
                            HMapSkatInt.pMdbSkatStateTable = MdbSkatStateTableTMP
                            TORTERIOMessaging.MessageAdd("Prüfung(2) Zugriff auf 'HMapSkatInterface.mdb' positiv.", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.Log, False, Nothing)
                        Else
                            If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Zugriff auf Tabelle 'T_SymbolStatus' in ConfigDatenbank: " & vbCrLf & ConfigMDBFullFileName, _
                                    "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                        End If

                    Catch ex As Exception
                        If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Öffnen der ConfigDatenbank: " & vbCrLf & ConfigMDBFullFileName, _
                                "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    Finally
                        ' Runs on success and on error. It closes only an open connection, then
                        ' disposes it so the database file is not held.
                        If OLEConn IsNot Nothing Then
                            If OLEConn.State = ConnectionState.Open Then
                                OLEConn.Close()
                            End If
                            OLEConn.Dispose()
                            OLEConn = Nothing
                        End If
                    End Try
                Else
                    If SendErrMsg Then TORTERIOMessaging.MessageAdd("Fehler beim Zugriff auf ConfigDatenbank (nicht gefunden): " & vbCrLf & ConfigMDBFullFileName, _
                        "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.MdbIsEnabled", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                End If
            End If

            ' Success needs both tables, whether they were loaded now or on an earlier call.
            Return (HMapSkatInt.pMdbConfTable IsNot Nothing AndAlso HMapSkatInt.pMdbSkatStateTable IsNot Nothing)
        End Function

        ''' <summary>
        ''' Returns "" unless the name is not blank, Dir finds the file, and the name ends in .MDB
        ''' in any letter case. For example, "conf.accdb" gives "". Otherwise it builds a Jet 4.0
        ''' OLE DB string with the path inserted as-is. The AndAlso order keeps Dir from being
        ''' called with a blank name.
        ''' </summary>
        Private Shared Function getOLEConnectionString(ByVal MDBFullFileName As String) As String
            Dim ret As String = ""
            If MDBFullFileName.Trim.Length > 0 AndAlso Dir(MDBFullFileName).Length > 0 _
                    AndAlso MDBFullFileName.ToUpper.EndsWith(".MDB") Then

                ret &= "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                        "User ID=Admin;"

                ret &= "Data Source="
                ret &= MDBFullFileName & ";"

                ' Share Deny None opens the file without locking out other readers or writers, so
                ' other sessions can use the same configuration database at the same time.
                ret &= "Mode=Share Deny None;" & _
                        "Extended Properties="""";" & _
                        "Jet OLEDB:System database="""";" & _
                        "Jet OLEDB:Registry Path="""";" & _
                        "Jet OLEDB:Engine Type=5;" & _
                        "Jet OLEDB:Database Locking Mode=1;" & _
                        "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                        "Jet OLEDB:Global Bulk Transactions=1;" & _
                        "Jet OLEDB:Create System Database=False;" & _
                        "Jet OLEDB:Encrypt Database=False;" & _
                        "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                        "Jet OLEDB:Compact Without Replica Repair=False;" & _
                        "Jet OLEDB:SFP=False"
            End If

            Return ret
        End Function
#End Region

        ''' <summary>
        ''' One symbol definition from T_SymbolSkatToDwg. It maps a symbol ID and object type to
        ''' block names, layer, rotation, scale, insertion offsets, and the two mappings between
        ''' object properties and block attributes. The class also hosts the shared lookup and
        ''' drawing helpers.
        ''' </summary>
        Public Class BlInsDefItem
            ''' <summary>
            ''' Stays -1 if the constructor fails before reading it. addSymbItem stores only items
            ''' with an ID of zero or more.
            ''' </summary>
            Friend SkatID As Integer = -1
            Friend SkatObjType As Integer = -1
            Friend SkatDescription As String = ""
            Friend DwgBlockName As String = ""
            ''' <summary>
            ''' Used three ways. findSymbItem by block treats it as a Like pattern when it contains
            ''' * or ?, and otherwise as an exact name that may take _SW or _ZONEEND variants.
            ''' findSymbItem by ID treats it as a list of IDs separated by commas or semicolons.
            ''' </summary>
            Friend DwgBlockNameFilter As String = ""
            Friend DwgBlocknameBackGround As String = ""
            Friend DwgBlockName_ZoneEndExists As Boolean = False
            Friend DwgBlocknameRotRight As String = ""
            Friend DwgBlocknameRotLeft As String = ""
            Friend DwgBlockLayer As String = ""
            Friend DwgBlockRotDegree As Double = 0.0
            ''' <summary>
            ''' Radians derived from DwgBlockRotDegree in the constructor. getRotationRad works from
            ''' the degree value, not from this field.
            ''' </summary>
            Friend DwgBlockRotRad As Double = 0.0
            Friend DwgBlockScaleMultiplicator As Double = 1.0
            Friend DwgInsOffsetX As Double = 0.0
            Friend DwgInsOffsetY As Double = 0.0
            Friend DwgAddDrawFunction As String = ""
            ''' <summary>
            ''' Each entry is a KeyValuePair of an upper-cased attribute tag and a source. The
            ''' source is either BfstID, BetrID, VschID, or an interface property name, optionally
            ''' followed by $$ and a format code. Entries have no key, so a repeated tag is kept and
            ''' written again in order.
            ''' </summary>
            Friend SkatPropsToAtt As New Collection
            ''' <summary>
            ''' Each entry is a KeyValuePair of a property name, kept in its original case, and a
            ''' formula string. fillSkatProperties expands the formula from block attributes through
            ''' fillFormulaStr.
            ''' </summary>
            Friend DwgAttToSkatProps As New Collection

            ''' <summary>
            ''' Reads every column with casts that throw on DBNull, and addSymbItem catches that.
            ''' The constructor also appends names to the shared BlSearchNames lists. That happens
            ''' before addSymbItem checks the ID or looks for duplicates, so every constructed item
            ''' can extend the lists.
            ''' </summary>
            Friend Sub New(ByVal ConfigDbRow As DataRow)
                MyBase.New()

                SkatID = CType(ConfigDbRow("Symb_SkatID"), Integer)
                SkatObjType = CType(ConfigDbRow("Symb_SkatObjType"), Integer)
                SkatDescription = ConfigDbRow("Symb_Description").ToString
                DwgBlockName = ConfigDbRow("Symb_DwgBlockName").ToString
                DwgBlockNameFilter = ConfigDbRow("Symb_DwgBlockNameFilter").ToString
                DwgBlocknameBackGround = ConfigDbRow("Symb_DwgBlocknameBackGround").ToString
                DwgBlockName_ZoneEndExists = CType(ConfigDbRow("Symb_DwgBlockName_ZoneEndExists"), Boolean)
                DwgBlockLayer = ConfigDbRow("Symb_DwgBlockLayer").ToString
                DwgBlockRotDegree = CType(ConfigDbRow("Symb_DwgBlockRotation"), Double)
                ' Converts degrees to radians. For example, 90 / 180 × π ≈ 1.5708.
                DwgBlockRotRad = DwgBlockRotDegree / 180.0 * Math.PI
                DwgBlockScaleMultiplicator = CType(ConfigDbRow("Symb_DwgBlockScaleMult"), Double)
                DwgInsOffsetX = CType(ConfigDbRow("Symb_HMapInsOffsetX"), Double)
                DwgInsOffsetY = CType(ConfigDbRow("Symb_HMapInsOffsetY"), Double)
                DwgAddDrawFunction = ConfigDbRow("Symb_DwgDrawFunction").ToString

                ' Only positive IDs with a non-empty filter extend the search lists. An item with
                ' ID 0 is still cached by addSymbItem but adds no search names.
                If SkatID > 0 AndAlso DwgBlockNameFilter.Length > 0 Then
                    Select Case SkatObjType
                        Case SkatIntType.Bfst
                            ' Wrapping both sides in commas makes the test match whole entries
                            ' only. For example, "VT_A" is not found inside "VT_AB,VT_AB_SW".
                            If ("," & BlSearchNames.Bfst & ",").IndexOf("," & DwgBlockNameFilter.ToUpper & ",") < 0 Then
                                ' A filter not yet in the list adds its upper-case name and its
                                ' _SW variant. "vt_vz_a" adds "VT_VZ_A,VT_VZ_A_SW".
                                BlSearchNames.Bfst &= "," & DwgBlockNameFilter.ToUpper & "," & DwgBlockNameFilter.ToUpper & "_SW"
                                ' Removes the leading comma left when the list was empty. For
                                ' example, "" becomes ",VT_A,VT_A_SW" and then "VT_A,VT_A_SW".
                                If BlSearchNames.Bfst.StartsWith(",") Then BlSearchNames.Bfst = Mid(BlSearchNames.Bfst, 2)
                            End If
                        ' Same pattern as the Bfst branch, applied to the Betr list.
                        Case SkatIntType.Betr
                            If ("," & BlSearchNames.Betr & ",").IndexOf("," & DwgBlockNameFilter.ToUpper & ",") < 0 Then
                                BlSearchNames.Betr &= "," & DwgBlockNameFilter.ToUpper & "," & DwgBlockNameFilter.ToUpper & "_SW"
                                If BlSearchNames.Betr.StartsWith(",") Then BlSearchNames.Betr = Mid(BlSearchNames.Betr, 2)
                            End If
                        ' Sign filters add more names than the other types: a _ZONEEND pair when
                        ' the flag is set, a background pair with its own duplicate test, and the
                        ' rotation arrow names once per list.
                        Case SkatIntType.Vz
                            If ("," & BlSearchNames.Vz & ",").IndexOf("," & DwgBlockNameFilter.ToUpper & ",") < 0 Then
                                BlSearchNames.Vz &= "," & DwgBlockNameFilter.ToUpper & "," & DwgBlockNameFilter.ToUpper & "_SW"
                                If BlSearchNames.Vz.StartsWith(",") Then BlSearchNames.Vz = Mid(BlSearchNames.Vz, 2)
                                ' The zone-end pair has no duplicate test of its own. It is added
                                ' only inside the outer test, so it appears once for each new
                                ' filter.
                                If DwgBlockName_ZoneEndExists Then
                                    BlSearchNames.Vz &= _
                                            "," & DwgBlockNameFilter.ToUpper & "_ZONEEND," & DwgBlockNameFilter.ToUpper & "_ZONEEND_SW"
                                    If BlSearchNames.Vz.StartsWith(",") Then BlSearchNames.Vz = Mid(BlSearchNames.Vz, 2)
                                End If
                                If DwgBlocknameBackGround.Trim.Length > 0 Then
                                    ' Background names get their own whole-entry test, because
                                    ' several filters can share one background block.
                                    If ("," & BlSearchNames.VzBackGround & ",").IndexOf("," & DwgBlocknameBackGround.ToUpper & ",") < 0 Then
                                        BlSearchNames.VzBackGround &= _
                                                "," & DwgBlocknameBackGround.ToUpper & "," & DwgBlocknameBackGround.ToUpper & "_SW"
                                        If BlSearchNames.VzBackGround.StartsWith(",") Then BlSearchNames.VzBackGround = Mid(BlSearchNames.VzBackGround, 2)
                                    End If
                                End If
                                ' The presence of the rotate-left name shows that all four arrow
                                ' names are already listed, so they are added only once.
                                If ("," & BlSearchNames.VzRotation & ",").IndexOf(",VT_VZ_VZ00_ROTLEFT,") < 0 Then
                                    BlSearchNames.VzRotation &= _
                                            ",VT_VZ_VZ00_ROTLEFT,VT_VZ_VZ00_ROTLEFT_SW,VT_VZ_VZ00_ROTRIGHT,VT_VZ_VZ00_ROTRIGHT_SW"
                                    If BlSearchNames.VzRotation.StartsWith(",") Then BlSearchNames.VzRotation = Mid(BlSearchNames.VzRotation, 2)
                                End If
                                'DrehPfeileblock ermitteln
                                DwgBlocknameRotRight = "VT_VZ_VZ00_RotRight"
                                DwgBlocknameRotLeft = "VT_VZ_VZ00_RotLeft"

                            End If
                        ' Same pattern for point markings. In this constructor, only the BMPoint
                        ' list is extended among the marking lists.
                        Case SkatIntType.BMPoint
                            If ("," & BlSearchNames.BMPoint & ",").IndexOf("," & DwgBlockNameFilter.ToUpper & ",") < 0 Then
                                BlSearchNames.BMPoint &= "," & DwgBlockNameFilter.ToUpper & "," & DwgBlockNameFilter.ToUpper & "_SW"
                                If BlSearchNames.BMPoint.StartsWith(",") Then BlSearchNames.BMPoint = Mid(BlSearchNames.BMPoint, 2)
                            End If

                    End Select
                End If

                ' Parses "TAG=Source|TAG2=Source2". A piece needs an '=' after its first
                ' character, so "=X" and pieces without '=' are skipped. The name is trimmed and
                ' upper-cased, the value is only trimmed, and a pair is stored only when both
                ' parts are non-empty.
                Dim SkatPropsAttStr As String = ConfigDbRow("Symb_SkatPropsToAtt").ToString
                If SkatPropsAttStr IsNot Nothing AndAlso SkatPropsAttStr.Trim.Length > 0 Then
                    Dim SkatPropsAttStrArray() As String = SkatPropsAttStr.Split("|"c)
                    For Each Prop As String In SkatPropsAttStrArray
                        If Prop.Trim.Length > 0 AndAlso Prop.IndexOf("="c) > 0 Then
                            Dim PropName As String = TORTERIOString.TORTERIO_StringPart(Prop, 0, "=").Trim.ToUpper
                            Dim PropAttName As String = TORTERIOString.TORTERIO_StringPart(Prop, -1, "=").Trim
                            If PropName.Length > 0 AndAlso PropAttName.Length > 0 Then
                                If SkatPropsToAtt Is Nothing Then SkatPropsToAtt = New Collection
                                Dim NewItem As New KeyValuePair(Of String, String)(PropName, PropAttName)
                                SkatPropsToAtt.Add(NewItem)
                            End If
                        End If
                    Next
                End If

                ' Reverse mapping in the same "a=b|c=d" form. Here the key is the property name
                ' and is not upper-cased, because fillSkatProperties passes it to GetProperty,
                ' which is case-sensitive.
                Dim DwgAttToSkatPropsStr As String = ConfigDbRow("Symb_DwgAttToSkatProps").ToString
                If DwgAttToSkatPropsStr IsNot Nothing AndAlso DwgAttToSkatPropsStr.Trim.Length > 0 Then
                    Dim DwgAttToSkatPropsArray() As String = DwgAttToSkatPropsStr.Split("|"c)
                    For Each Prop As String In DwgAttToSkatPropsArray
                        If Prop.Trim.Length > 0 AndAlso Prop.IndexOf("="c) > 0 Then
                            Dim PropName As String = TORTERIOString.TORTERIO_StringPart(Prop, 0, "=").Trim
                            Dim PropAttName As String = TORTERIOString.TORTERIO_StringPart(Prop, -1, "=").Trim
                            If PropName.Length > 0 AndAlso PropAttName.Length > 0 Then
                                If DwgAttToSkatProps Is Nothing Then DwgAttToSkatProps = New Collection
                                Dim NewItem As New KeyValuePair(Of String, String)(PropName, PropAttName)
                                DwgAttToSkatProps.Add(NewItem)
                            End If
                        End If
                    Next
                End If

            End Sub

            ''' <summary>
            ''' Uniform scale built as 1 × CurrentDwgScale/1000 × the type's setting ×
            ''' DwgBlockScaleMultiplicator when that is positive. For example, scale 500, ScaleVZ 2
            ''' and a multiplier of 1.5 give 0.5 × 2 × 1.5 = 1.5. Marking types get no type factor.
            ''' </summary>
            Friend Function getScale() As Autodesk.AutoCAD.Geometry.Scale3d
                Dim ret As New Scale3d(1.0, 1.0, 1.0)
                ret *= (HMapVerkDBMain.CurrentDwgScale / 1000)
                Select Case Me.SkatObjType
                    Case SkatIntType.Bfst
                        ret *= My.Settings.HMapVerk_ScaleBef
                    Case SkatIntType.Betr
                        ret *= My.Settings.HMapVerk_ScaleBetr
                    Case SkatIntType.Vz
                        ret *= My.Settings.HMapVerk_ScaleVZ
                End Select

                If Me.DwgBlockScaleMultiplicator > 0 Then
                    ret *= DwgBlockScaleMultiplicator
                End If

                Return ret
            End Function

            ''' <summary>
            ''' Adds the configured offset in degrees before converting to radians. For example, a
            ''' direction of 90 with an offset of 180 gives 270° ≈ 4.712 rad.
            ''' </summary>
            Friend Function getRotationRad(ByVal SkatRichtung As Double) As Double
                Return ((SkatRichtung + Me.DwgBlockRotDegree) / 180.0 * Math.PI)
            End Function

            ''' <summary>
            ''' Writes one attribute per SkatPropsToAtt entry. The ID keywords write the passed IDs
            ''' when they are positive. Any other source is read by reflection from SkatObjType's
            ''' first interface and formatted by type. ret becomes False on a failed write only when
            ''' SendErrMsg is True.
            ''' </summary>
            Friend Function fillAttributes(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, _
                    ByRef SkatObj As Object, ByRef SkatObjType As Type, ByVal SkatBfstID As Integer, _
                    Optional ByVal SkatBetrID As Integer = -1, Optional ByVal SkatVzID As Integer = -1, _
                    Optional ByVal SendErrMsg As Boolean = True) As Boolean
                Dim ret As Boolean = True
                Try
                    If SkatPropsToAtt IsNot Nothing Then
                        Dim SkatIntProperties() As System.Reflection.PropertyInfo = SkatObjType.GetInterfaces(0).GetProperties()
                        For Each Prop As KeyValuePair(Of String, String) In Me.SkatPropsToAtt
                            Select Case Prop.Value.ToUpper
                                Case "BfstID".ToUpper
                                    If SkatBfstID > 0 Then
                                        TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, Prop.Key, SkatBfstID.ToString, False, False)
                                    End If
                                Case "BetrID".ToUpper
                                    If SkatBetrID > 0 Then
                                        TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, Prop.Key, SkatBetrID.ToString, False, False)
                                    End If
                                Case "VschID".ToUpper
                                    If SkatVzID > 0 Then
                                        TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, Prop.Key, SkatVzID.ToString, False, False)
                                    End If
                                Case Else
                                    ' Splits an optional format code off after "$$". For example,
                                    ' "Length$$GRN m" reads the property Length with the format
                                    ' type "GRN m". Without "$$" the format type is empty and the
                                    ' whole value is the property name.
                                    Dim FormatStr As String = Prop.Value
                                    Dim FormatType As String _
                                            = IIf(FormatStr.IndexOf("$$") >= 0, TORTERIOString.TORTERIO_StringPart(FormatStr, 1, "$$"), "").ToString
                                    If FormatType <> "" Then
                                        FormatStr = TORTERIOString.TORTERIO_StringPart(FormatStr, 0, "$$")
                                    End If
                                    ' GetProperty returns Nothing for an unknown name, and the
                                    ' following GetValue then throws. The outer Catch ends the
                                    ' whole loop, so every later mapping for this block is
                                    ' skipped.
                                    Dim ObjPropValue As Object = SkatObjType.GetInterfaces(0).GetProperty(FormatStr).GetValue(SkatObj, Nothing)
                                    If Not ObjPropValue Is Nothing Then
                                        Dim AttValueStr As String = ""
                                        ' Types are compared by their full name strings. An
                                        ' unlisted type such as Boolean produces no text, so its
                                        ' attribute is left unchanged.
                                        Dim ObjPropValueType As String = ObjPropValue.GetType.ToString
                                        If ObjPropValueType = GetType(String).ToString Then
                                            AttValueStr = ObjPropValue.ToString
                                        ElseIf ObjPropValueType = GetType(Integer).ToString _
                                                OrElse ObjPropValueType = GetType(Short).ToString _
                                                OrElse ObjPropValueType = GetType(Integer).ToString _
                                                OrElse ObjPropValueType = GetType(Long).ToString Then
                                            ' Integer formats: with no code, plain text. "GRN"
                                            ' writes only values above zero, adding the text from
                                            ' the fourth character on, so 12 with "GRN m" gives
                                            ' "12 m" and 0 gives nothing. "NIX" always writes the
                                            ' value plus that text.
                                            If FormatType.Length = 0 Then
                                                AttValueStr = ObjPropValue.ToString
                                            ElseIf Left(FormatType, 3) = "GRN" Then
                                                If CType(ObjPropValue, Integer) > 0 Then
                                                    AttValueStr = ObjPropValue.ToString
                                                    If FormatType.Length > 3 Then AttValueStr &= Mid(FormatType, 4)
                                                End If
                                            ElseIf Left(FormatType, 3) = "NIX" Then
                                                AttValueStr = ObjPropValue.ToString & Mid(FormatType, 4)
                                            End If
                                        ElseIf ObjPropValueType = GetType(Double).ToString Then
                                            ' Double formats swap '.' for ','. With "GRN" the
                                            ' value is first cast to Integer, which rounds, so 0.4
                                            ' is skipped while 0.6 is written as "0,6". "VDZ"
                                            ' keeps the part before the decimal separator, so
                                            ' 12.75 gives "12". "NDZ" keeps the fraction with a
                                            ' leading comma, so 12.75 gives ",75", and a whole
                                            ' number gives "".
                                            If FormatType.Length = 0 Then
                                                AttValueStr = ObjPropValue.ToString.Replace(".", ",")
                                            ElseIf Left(FormatType, 3) = "GRN" Then
                                                If CType(ObjPropValue, Integer) > 0 Then
                                                    AttValueStr = ObjPropValue.ToString.Replace(".", ",")
                                                    If FormatType.Length > 3 Then AttValueStr &= Mid(FormatType, 4)
                                                End If
                                            ElseIf FormatType = "VDZ" Then
                                                AttValueStr = TORTERIOString.TORTERIO_StringPart(ObjPropValue.ToString.Replace(",", "."), 0, ".")
                                            ElseIf Left(FormatType, 3) = "NDZ" Then
                                                AttValueStr = TORTERIOString.TORTERIO_StringPart(ObjPropValue.ToString.Replace(",", "."), 1, ".")
                                                If AttValueStr.Length > 0 Then AttValueStr = "," & AttValueStr
                                                If FormatType.Length > 3 Then AttValueStr &= Mid(FormatType, 4)
                                            ElseIf Left(FormatType, 3) = "NIX" Then
                                                AttValueStr = ObjPropValue.ToString.Replace(".", ",") & Mid(FormatType, 4)
                                            End If
                                        ElseIf ObjPropValueType = GetType(Date).ToString Then
                                            ' Dates become a four-digit year followed by month and
                                            ' day, with no separators.
                                            AttValueStr = Format(CType(ObjPropValue, Date), "yyyyMMdd")
                                        End If
                                        ' An empty result writes nothing, so missing, zero or
                                        ' unformattable values leave the attribute's current text.
                                        If AttValueStr <> "" Then
                                            If Prop.Key.ToUpper = "TXT1" AndAlso Not AttValueStr.IndexOf(vbLf) < 0 Then
                                                Dim Txtarray() As String = Split(AttValueStr, vbLf)
                                                If Txtarray.GetUpperBound(0) >= 0 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT1", Txtarray(0), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 1 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT10", Txtarray(1), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 2 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT11", Txtarray(2), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 3 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT12", Txtarray(3), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 4 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT13", Txtarray(4), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 5 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT14", Txtarray(5), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 6 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT15", Txtarray(6), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 7 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT16", Txtarray(7), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 8 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT17", Txtarray(8), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 9 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT18", Txtarray(9), False, False)
                                                End If
                                                If Txtarray.GetUpperBound(0) >= 10 Then
                                                    TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT19", Txtarray(10), False, False)
                                                End If
                                            Else
                                                If Not TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, Prop.Key, AttValueStr, False, False) Then
                                                    If SendErrMsg Then
                                                        TORTERIOMessaging.MessageAdd("Fehler beim Setzen des Attributs '" & Prop.Key & "'", _
                                                                "TORTERIO.HMap.HMapVerkDB.HMapSkatIntDraw.fillAttributes", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                                                        ret = False
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                            End Select
                        Next

                    End If
                Catch ex As Exception
                    ' Any exception, including an unknown property name, aborts the remaining
                    ' mappings. The block handle is logged in hex to identify the reference.
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Ausfüllen der Attribute (BlockHandle: &h" & Hex(BlRef.Handle.Value) & ")", _
                            "TORTERIO.HMap.HMapVerkDB.HMapSkatIntDraw.FillAttributes", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    ret = False
                End Try

                Return ret
            End Function


            ''' <summary>
            ''' Reverse of fillAttributes. For each DwgAttToSkatProps entry, it expands the formula
            ''' from the block's attributes, finds the property on SkatObjType's first interface,
            ''' converts the text to that property's type, and writes only when the value differs.
            ''' Unknown properties are skipped silently. The result is False only when an exception
            ''' occurs.
            ''' </summary>
            Friend Function fillSkatProperties(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, _
                        ByRef SkatObj As Object, ByRef SkatObjType As Type, ByVal SkatBfstID As Integer, _
                        Optional ByVal SkatBetrID As Integer = -1, Optional ByVal SkatVzID As Integer = -1, _
                        Optional ByVal SendErrMsg As Boolean = True) As Boolean
                Dim ret As Boolean = True
                Try
                    If SkatPropsToAtt IsNot Nothing Then
                        Dim SkatIntProperties() As System.Reflection.PropertyInfo = SkatObjType.GetInterfaces(0).GetProperties()

                        For Each Prop As KeyValuePair(Of String, String) In DwgAttToSkatProps
                            'Daten vorbereiten
                            Dim SkatPropName As String = Prop.Key
                            Dim DwgAttFormatStr As String = Prop.Value
                            'Att-Inhalt nach Formattstr. berechnet 
                            Dim SkatPropValue As String = Me.fillFormulaStr(TrAct, BlRef, DwgAttFormatStr)

                            'SkatIntProperty ermitteln
                            Dim SkatIntProperty As System.Reflection.PropertyInfo = SkatObjType.GetInterfaces(0).GetProperty(SkatPropName)
                            If SkatIntProperty IsNot Nothing Then
                                Dim SkatIntPropType As String = SkatIntProperty.PropertyType.ToString
                                If SkatIntPropType = GetType(String).ToString Then
                                    ' Late-bound comparison. Skipping equal values avoids setting
                                    ' a COM property that would not change.
                                    If SkatIntProperty.GetValue(SkatObj, Nothing) <> SkatPropValue Then
                                        SkatIntProperty.SetValue(SkatObj, SkatPropValue, Nothing)
                                    End If
                                ElseIf SkatIntPropType = GetType(Integer).ToString OrElse SkatIntPropType = GetType(Integer).ToString _
                                        OrElse SkatIntPropType = GetType(Long).ToString Then
                                    ' Val reads the leading number and Int rounds down. For
                                    ' example, "12abc" gives 12, "" gives 0, and "-3.7" gives -4.
                                    Dim SkatPropValueInt As Integer = Int(Val(SkatPropValue))
                                    If SkatIntProperty.GetValue(SkatObj, Nothing) <> SkatPropValueInt Then
                                        SkatIntProperty.SetValue(SkatObj, SkatPropValueInt, Nothing)
                                    End If
                                ElseIf SkatIntPropType = GetType(Short).ToString Then
                                    ' Assigning the Double result to a Short is range-checked. A
                                    ' value above 32767 throws, and the Catch ends the loop.
                                    Dim SkatPropValueSht As Short = Int(Val(SkatPropValue))
                                    If SkatIntProperty.GetValue(SkatObj, Nothing) <> SkatPropValueSht Then
                                        SkatIntProperty.SetValue(SkatObj, SkatPropValueSht, Nothing)
                                    End If
                                ElseIf SkatIntPropType = GetType(Double).ToString Then
                                    ' Commas become dots and a doubled dot collapses to one,
                                    ' because Val only reads '.' as the decimal separator. For
                                    ' example, "12,5" gives 12.5.
                                    Dim SkatPropValueDbl As Double = Val(SkatPropValue.Replace(",", ".").Replace("..", "."))
                                    If SkatIntProperty.GetValue(SkatObj, Nothing) <> SkatPropValueDbl Then
                                        SkatIntProperty.SetValue(SkatObj, SkatPropValueDbl, Nothing)
                                    End If
                                ElseIf SkatIntPropType = GetType(Date).ToString Then
                                    TORTERIOMessaging.MessageAdd("Formattyp 'DATE' für Speichern von SkatProperties noch nicht implementiert", _
                                            "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.BlInsDefItem.fillSkatProperties", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Ausfüllen der SkatProperties aus Blockattributen (BlockHandle: &h" & Hex(BlRef.Handle.Value) & ")", _
                            "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.fillSkatProperties", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    ret = False
                End Try

                Return ret
            End Function


            ''' <summary>
            ''' Expands a template whose placeholders are written as &lt;&lt;NAME&gt;&gt;. The text
            ''' is split at "&lt;&lt;", each piece that contains "&gt;&gt;" has its leading
            ''' placeholder resolved, and the pieces are rejoined. The source is returned unchanged
            ''' when there is no transaction, no block, no attributes, or no "&lt;&lt;", or when an
            ''' exception occurs.
            ''' </summary>
            Private Function fillFormulaStr(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal SourceStr As String) As String
                Dim ret As String = SourceStr

                If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing _
                        AndAlso BlRef.AttributeCollection IsNot Nothing AndAlso BlRef.AttributeCollection.Count > 0 _
                        AndAlso SourceStr IsNot Nothing AndAlso SourceStr.Trim.Length > 0 _
                        AndAlso Not SourceStr.IndexOf("<<") < 0 Then
                    Try
                        ' For example, "Nr <<NR>> / <<ZUS>>" splits into "Nr ", "NR>> / " and
                        ' "ZUS>>". With NR = 17, the second piece becomes "17 / ".
                        Dim RValueStr() As String = Split(SourceStr, "<<")
                        For RIdx As Integer = 0 To RValueStr.GetUpperBound(0)
                            Dim RValue As String = RValueStr(RIdx)
                            If (Not RValue.IndexOf(">>") < 0) Then
                                Dim RValueStr2 As String = TORTERIOString.TORTERIO_StringPart(RValue, 0, ">>").Trim
                                If RValueStr2.Length > 0 Then
                                    ' "$BLNAME$start$end" takes part of the upper-cased block
                                    ' name: the text following the start marker, cut at the end
                                    ' marker when that is present. When the extraction succeeds it
                                    ' replaces the whole piece, including any text after ">>".
                                    ' When it yields nothing, an error is logged and the raw piece
                                    ' is kept.
                                    If RValueStr2.ToUpper Like "$BLNAME$*" Then
                                        Dim BlName As String = TORTERIOAcTools.getBlockName(TrAct, BlRef, False).ToUpper
                                        Dim BlNameArray() As String = RValueStr2.ToUpper.Split("$"c)
                                        Dim RStrOther As String = ""
                                        If BlNameArray.GetUpperBound(0) >= 2 AndAlso Not BlName.IndexOf(BlNameArray(2).ToUpper) < 0 Then
                                            RStrOther = TORTERIOString.TORTERIO_StringPart(BlName.ToUpper, 1, BlNameArray(2).ToUpper)
                                            If BlNameArray.GetUpperBound(0) >= 3 AndAlso Not RStrOther.IndexOf(BlNameArray(3).ToUpper) < 0 Then
                                                RStrOther = TORTERIOString.TORTERIO_StringPart(RStrOther, 0, BlNameArray(3).ToUpper)
                                            End If
                                        End If
                                        If RStrOther.Length > 0 Then
                                            RValue = RStrOther
                                        Else
                                            TORTERIOMessaging.MessageAdd("Fehler beim Auswerten von Kreuzungs-/Pfeilcode (BlockHandle: &h" & Hex(BlRef.Handle.Value) & ", RStr: '" & SourceStr & "')", _
                                                    "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.fillFormulaStr", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                                        End If
                                    Else
                                        ' "ATT$IFEND$X" uses attribute ATT only when its value
                                        ' ends with X, and "ATT$IFNOTEND$X" only when it does not,
                                        ' ignoring case. A matching value replaces the whole
                                        ' piece. Otherwise the piece is left as it was.
                                        If Not (RValueStr2.ToUpper.IndexOf("$IF") < 0) Then
                                            Dim AttNameArray() As String = RValueStr2.ToUpper.Split("$"c)
                                            Dim AttValue As String = ""
                                            If Not AttNameArray.GetUpperBound(0) < 0 Then
                                                AttValue = TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, AttNameArray(0).Trim)
                                            End If
                                            If Not AttNameArray.GetUpperBound(0) < 2 Then
                                                If AttNameArray(1).Trim = "IFNOTEND" Then
                                                    If Not AttValue.ToUpper.EndsWith(AttNameArray(2).ToUpper) Then
                                                        RValue = AttValue
                                                    End If
                                                ElseIf AttNameArray(1).Trim = "IFEND" Then
                                                    If AttValue.ToUpper.EndsWith(AttNameArray(2).ToUpper) Then
                                                        RValue = AttValue
                                                    End If
                                                End If

                                            End If
                                        ElseIf RValueStr2.ToUpper = "TXT1-TXT19" Then
                                            ' Rebuilds the text that fillAttributes split. TXT19
                                            ' down to TXT10 are prepended once the first non-empty
                                            ' one is found, so trailing empty lines are dropped
                                            ' and inner ones are kept. For example, TXT1 "A",
                                            ' TXT10 "B", TXT11 "" and TXT12 "C" give "A", "B", "",
                                            ' "C" joined by line feeds.
                                            Dim TxTx As String = ""
                                            For i As Integer = 19 To 10 Step -1
                                                Dim TxtValue As String = TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "TXT" & i.ToString)
                                                If Not (TxtValue Is Nothing OrElse TxtValue.Trim.Length <= 0) OrElse TxTx.Length > 0 Then
                                                    TxTx = TxtValue & vbLf & TxTx
                                                End If
                                            Next
                                            TxTx = TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "TXT1") & vbLf & TxTx
                                            ' Removes the extra line feed at the end and replaces
                                            ' the placeholder case-insensitively, so any text
                                            ' after ">>" in this piece is kept.
                                            RValue = Replace(RValue, RValueStr2 & ">>", Left(TxTx, TxTx.Length - 1), , , vbTextCompare)
                                        Else
                                            ' Plain attribute lookup. The case-insensitive Replace
                                            ' keeps the text that follows the placeholder within
                                            ' this piece.
                                            RValue = Replace(RValue, RValueStr2 & ">>", TORTERIOAcTools.BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, RValueStr2), , , vbTextCompare)
                                        End If
                                    End If
                                End If
                            End If

                            RValueStr(RIdx) = RValue
                        Next
                        ' The "<<" markers were removed by the split, so joining with "" yields
                        ' the finished text.
                        ret = Join(RValueStr, "")
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Auswerten von Blockattributen (BlockHandle: &h" & Hex(BlRef.Handle.Value) & ", RStr: '" & SourceStr & "')", _
                                "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.fillFormulaStr", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    End Try
                End If

                Return ret
            End Function


            ''' <summary>
            ''' Inserts a background block sized to the sign block's text. The sign is temporarily
            ''' moved back by the inverse of its own transform, so all measurements are in
            ''' block-local units. The background is inserted there and then carried into place with
            ''' the same transform. Its VZHANDLE attribute stores the sign's handle in hex. It
            ''' returns Nothing when no background name is given or any step fails.
            ''' </summary>
            Public Shared Function drawExtentsBlRef(ByRef AcadDoc As Document, ByRef TrAct As Transaction, _
                    ByRef ModSp As BlockTableRecord, ByRef VzBlRef As BlockReference, ByRef BgBlockname As String, _
                    ByRef LayerID As ObjectId, ByVal IncludeMaxXfromAttRef As Boolean) As BlockReference
                Dim ret As BlockReference = Nothing
                If BgBlockname IsNot Nothing AndAlso BgBlockname.Length > 0 Then
                    '' Extents holen
                    Dim BlockTransform As Matrix3d = VzBlRef.BlockTransform
                    Dim BlRef As BlockReference = VzBlRef

                    Dim InverseClone As Boolean = False
                    Try
                        If Not BlRef.IsWriteEnabled Then
                            BlRef = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, VzBlRef.ObjectId, OpenMode.ForWrite), BlockReference)
                        End If
                        ' After this, the sign's attributes sit in definition coordinates.
                        ' InverseClone records that the Finally block must apply the original
                        ' transform again, even after an error.
                        BlRef.TransformBy(BlockTransform.Inverse)
                        InverseClone = True

                        '' Extents holen
                        Dim AlleTextExtents As Autodesk.AutoCAD.DatabaseServices.Extents3d

                        ' A temporary reference at the origin measures the bare definition. It is
                        ' never added to the database and is disposed right away.
                        Dim TrefBlRef As New BlockReference(Point3d.Origin, VzBlRef.BlockTableRecord)
                        AlleTextExtents = TORTERIOAcTools.getAcadOrigExtents3D(TrefBlRef)
                        TrefBlRef.Dispose()
                        ' Widens the extents to the right edge of the actual reference, which also
                        ' covers attributes that reach beyond the definition.
                        If IncludeMaxXfromAttRef Then
                            AlleTextExtents.AddPoint(New Point3d(TORTERIOAcTools.getAcadOrigExtents3D(BlRef).MaxPoint.X, 0.0, 0.0))
                        End If

                        Dim AttSize As Double = 0.0

                        '' alle Text_Inhalte
                        If BlRef.AttributeCollection IsNot Nothing Then
                            For Each AttObjID As ObjectId In BlRef.AttributeCollection
                                Dim ArefTMP As AttributeReference = _
                                        CType(TORTERIOAcTools.getObjectByObjectID(TrAct, AttObjID, OpenMode.ForWrite), AttributeReference)

                                ' Each non-empty TXT* attribute adds points half a text height
                                ' below and one height above its position. For example, text at Y
                                ' 10 with height 2 adds Y 9 and Y 12. AttSize ends up holding the
                                ' height of the last such attribute.
                                If ArefTMP.Tag Like "TXT*" AndAlso ArefTMP.TextString IsNot Nothing AndAlso ArefTMP.TextString.Trim.Length > 0 Then
                                    Dim TxtPoint As Point3d = TORTERIOAcTools.getTextPositionPoint(ArefTMP)
                                    AttSize = ArefTMP.Height
                                    AlleTextExtents.AddPoint(New Point3d(TxtPoint.X, TxtPoint.Y - (AttSize * 0.5), 0.0))
                                    AlleTextExtents.AddPoint(New Point3d(TxtPoint.X, TxtPoint.Y + AttSize, 0.0))
                                End If
                            Next
                        End If

                        'Einfügepunkt= Hintergrund/text-Mitte
                        Dim BgBlockFullname As String = _
                                TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, BgBlockname, HMapVerkDBMain.getHMapVerkehrSymbPaths(), True)
                        ' Centre of the collected extents, with Y lifted by AttSize ×
                        ' VzGroupSizeAdd. For example, extents from Y 0 to 12 with a last height
                        ' of 2 give 6 + 0.2 = 6.2.
                        Dim BgInsPoint As Point3d = New Point3d((AlleTextExtents.MinPoint.X + AlleTextExtents.MaxPoint.X) / 2, _
                             ((AlleTextExtents.MinPoint.Y + AlleTextExtents.MaxPoint.Y) / 2) + (AttSize * VzGroupSizeAdd), 0.0)
                        Dim MySizeAdd As Double = VzBackGroundSizeAdd * HMapVerkDBMain.CurrentDwgScale / 1000.0
                        ' The size plus padding, all multiplied by 1.01. For example, width 20 and
                        ' height 12 at a drawing scale of 1000 give (20.05, 12.05, 1) × 1.01 =
                        ' (20.2505, 12.1705, 1.01).
                        Dim BgBlockScale As Scale3d = New Scale3d( _
                                Math.Abs(AlleTextExtents.MaxPoint.X - AlleTextExtents.MinPoint.X) + MySizeAdd, _
                                Math.Abs(AlleTextExtents.MaxPoint.Y - AlleTextExtents.MinPoint.Y) + MySizeAdd, _
                                1.0) * 1.01     'für spalten-einrücken !
                        Dim BgBlockID As ObjectId = _
                             TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModSp, BgBlockFullname, _
                             BgInsPoint, LayerID, BgBlockScale, 0.0, True, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg)

                        If BgBlockID.IsValid Then
                            Dim BgBlRef As BlockReference = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, BgBlockID, OpenMode.ForWrite), BlockReference)

                            ' The handle link is written before placement. If the attribute cannot
                            ' be set, the background is erased, so no unlinked background is left
                            ' behind.
                            If TORTERIOAcTools.BlockRefSetAttValue(TrAct, BgBlRef.AttributeCollection, "VZHANDLE", Hex(BlRef.Handle.Value), False, False) Then
                                ' Applies the sign's original transform, so the background takes
                                ' on the sign's position, rotation and scale.
                                BgBlRef.TransformBy(BlockTransform)
                                ret = BgBlRef
                            Else
                                BgBlRef.Erase()
                                TORTERIOMessaging.MessageAdd("Fehler bei Hintergrundblock-Attribut setzen für VZ-Handle: &h" & Hex(BlRef.Handle.Value), _
                                        "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.drawExtentsBlRef", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd("Fehler bei Hintergrundblock erzeugen für VZ-Handle: &h" & Hex(BlRef.Handle.Value), _
                                    "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.drawExtentsBlRef", Nothing, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                        End If

                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei setzen des Rahmenblocks", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.drawExtentsBlRef", ex, _
                                TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    Finally
                        If InverseClone Then
                            BlRef.TransformBy(BlockTransform)
                        End If
                    End Try
                    ' Draw order is changed only when a background was actually created.
                    If Not ret Is Nothing Then
                        TORTERIOAcTools.setObjectDrawOrder(AcadDoc, VzBlRef.ObjectId, False, True, False)
                    End If
                End If

                Return ret
            End Function

            ''' <summary>
            ''' Same as drawGroupBlRef2 without a sign object, so the group block name gets no
            ''' status suffix.
            ''' </summary>
            Public Shared Function drawGroupBlRef(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, _
                    ByRef GroupBlockname As String, ByRef VzBlRef As BlockReference, ByRef GroupBlRef As BlockReference, _
                    ByRef GroupBlRef_ZoneEnd As BlockReference, _
                    Optional ByVal GroupID As Integer = -1, Optional ByVal setZoneEnd As Boolean = False) As BlockReference
                Return drawGroupBlRef2(AcadDoc, TrAct, ModSp, GroupBlockname, VzBlRef, GroupBlRef, GroupBlRef_ZoneEnd, Nothing, GroupID, setZoneEnd)
            End Function

            ''' <summary>
            ''' Creates or resizes a group frame around a sign block. If no group is given, it
            ''' inserts one at the centre of the sign's extents. If one is given, it merges that
            ''' group's extents and repositions and rescales it with padding. Both happen in the
            ''' sign's local space. The Finally block restores the sign, places the group, and sets
            ''' its GROUP attribute and optional zone-end block.
            ''' </summary>
            Public Shared Function drawGroupBlRef2(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, _
                    ByRef GroupBlockname As String, ByRef VzBlRef As BlockReference, ByRef GroupBlRef As BlockReference, _
                    ByRef GroupBlRef_ZoneEnd As BlockReference, ByVal SkatVz As Object, _
                    Optional ByVal GroupID As Integer = -1, Optional ByVal setZoneEnd As Boolean = False) As BlockReference

                Dim ret As BlockReference = Nothing

                Dim BlRef As BlockReference = VzBlRef
                Dim VzGroupBlRef As BlockReference = GroupBlRef

                Dim ZoomCorrection As Boolean = False
                Dim OrigScale As Scale3d = New Scale3d(0.0, 0.0, 0.0)
                Dim BlockTransform As Matrix3d = Nothing

                Try
                    '' !!! skaliert muss blockreference sein für Orig. Extents ermittlung

                    If Not BlRef.IsWriteEnabled Then
                        BlRef = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, VzBlRef.ObjectId, OpenMode.ForWrite), BlockReference)
                    End If

                    ' Scale factors that differ by more than 0.0001 are temporarily made uniform
                    ' using Y. For example, (2, 1, 1) becomes (1, 1, 1). OrigScale keeps the old
                    ' factors, and its zero value means nothing was changed.
                    If Math.Abs(BlRef.ScaleFactors.X - BlRef.ScaleFactors.Y) > 0.0001 OrElse _
                            Math.Abs(BlRef.ScaleFactors.X - BlRef.ScaleFactors.Z) > 0.0001 Then
                        OrigScale = BlRef.ScaleFactors
                        BlRef.ScaleFactors = New Scale3d(BlRef.ScaleFactors.Y, BlRef.ScaleFactors.Y, BlRef.ScaleFactors.Y)
                    End If
                    ' The transform is taken after the uniform fix, so both the inverse and the
                    ' later re-application use the uniform matrix.
                    BlockTransform = BlRef.BlockTransform

                    If GroupBlRef IsNot Nothing AndAlso Not GroupBlRef.IsWriteEnabled Then
                        VzGroupBlRef = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, GroupBlRef.ObjectId, OpenMode.ForWrite), BlockReference)
                    End If

                    BlRef.TransformBy(BlockTransform.Inverse)
                    ZoomCorrection = True

                    Dim RTrefBlRef As New BlockReference(BlRef.Position, BlRef.BlockTableRecord)
                    RTrefBlRef.ScaleFactors = BlRef.ScaleFactors
                    Dim AlleTextExtents As Autodesk.AutoCAD.DatabaseServices.Extents3d = TORTERIOAcTools.getAcadOrigExtents3D(RTrefBlRef)
                    RTrefBlRef.Dispose()

                    '' Einfügpkt ermitteln
                    If GroupBlRef Is Nothing Then    'Gruppe neu erstellen
                        'GroupBlockname um Textzusatz (sw, verwuschelt, ECE_?) ergänzen
                        Dim GroupBlockname_Corr As String = GroupBlockname
                        ' The status suffix comes from the sign object's Vsch_status through
                        ' SkatStates.getBlockName, which requires SkatStates to have been filled.
                        If Not SkatVz Is Nothing Then
                            GroupBlockname_Corr = SkatStates.getBlockName(GroupBlockname, CType(SkatVz.Vsch_status, Integer))
                        End If

                        Dim BlockFullname As String = TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, GroupBlockname_Corr, HMapVerkDBMain.getHMapVerkehrSymbPaths(), True)
                        Dim BlockIsrt As Point3d = New Point3d((AlleTextExtents.MinPoint.X + AlleTextExtents.MaxPoint.X) / 2, _
                                     (AlleTextExtents.MinPoint.Y + AlleTextExtents.MaxPoint.Y) / 2, 0.0)

                        ' A new group is scaled to the extents × 1.01 without the VzGroupSizeAdd
                        ' padding that is added when an existing group is resized.
                        Dim BlockScale As Scale3d = New Scale3d(Math.Abs(AlleTextExtents.MaxPoint.X - AlleTextExtents.MinPoint.X), _
                                Math.Abs(AlleTextExtents.MaxPoint.Y - AlleTextExtents.MinPoint.Y), 1.0) * 1.01

                        '' Div-Blockreferenz
                        Dim NBlockID As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModSp, BlockFullname, BlockIsrt, BlRef.LayerId, _
                                BlockScale, 0.0, True, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg)

                        If NBlockID.IsValid Then
                            VzGroupBlRef = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, NBlockID, OpenMode.ForWrite), BlockReference)
                        End If
                    Else
                        ' The existing group is moved back by the sign's inverse transform, so its
                        ' extents can be combined in the same local space.
                        VzGroupBlRef.TransformBy(BlockTransform.Inverse)

                        Dim GrpExtents As Autodesk.AutoCAD.DatabaseServices.Extents3d = TORTERIOAcTools.getAcadOrigExtents3D(VzGroupBlRef)
                        AlleTextExtents.AddPoint(GrpExtents.MinPoint)
                        AlleTextExtents.AddPoint(GrpExtents.MaxPoint)

                        VzGroupBlRef.Position = New Point3d((AlleTextExtents.MinPoint.X + AlleTextExtents.MaxPoint.X) / 2, _
                                (AlleTextExtents.MinPoint.Y + AlleTextExtents.MaxPoint.Y) / 2, 0.0)
                        Dim MySizeAdd As Double = VzGroupSizeAdd * HMapVerkDBMain.CurrentDwgScale / 1000.0
                        VzGroupBlRef.ScaleFactors = New Scale3d( _
                                Math.Abs(AlleTextExtents.MaxPoint.X - AlleTextExtents.MinPoint.X) + MySizeAdd, _
                                Math.Abs(AlleTextExtents.MaxPoint.Y - AlleTextExtents.MinPoint.Y) + MySizeAdd, _
                                1.0) * 1.01
                    End If

                    ret = VzGroupBlRef
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei setzen des Gruppierungsblocks", "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.drawGroupBlRef", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                Finally
                    If ZoomCorrection Then
                        BlRef.TransformBy(BlockTransform)
                        ' If the scale was made uniform, the original factors are restored and the
                        ' draw-order call is skipped. Otherwise the sign's draw order is set.
                        If OrigScale.IsEqualTo(New Scale3d(0.0, 0.0, 0.0)) = False Then
                            BlRef.ScaleFactors = OrigScale
                        Else
                            TORTERIOAcTools.setObjectDrawOrder(AcadDoc, BlRef.ObjectId, False, True, False)
                        End If

                        If VzGroupBlRef IsNot Nothing Then
                            VzGroupBlRef.TransformBy(BlockTransform)
                            ' The default of -1 leaves the GROUP attribute unwritten.
                            If GroupID >= 0 Then
                                TORTERIOAcTools.BlockRefSetAttValue(TrAct, VzGroupBlRef.AttributeCollection, "GROUP", GroupID.ToString, False, False)
                            End If
                            If setZoneEnd Then
                                If GroupBlRef_ZoneEnd Is Nothing Then
                                    ' The zone-end name is built from the group name as passed in,
                                    ' without a status suffix. It is inserted at the origin at
                                    ' unit scale and then given the group's transform.
                                    Dim BlockFullname As String = TORTERIOAcTools.BlockNameToFullName(TrAct, AcadDoc, GroupBlockname & "_ZoneEnd", HMapVerkDBMain.getHMapVerkehrSymbPaths(), True)
                                    Dim NBlockID As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, ModSp, BlockFullname, _
                                            Point3d.Origin, BlRef.LayerId, New Scale3d(1.0, 1.0, 1.0), 0.0, True, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg)
                                    If NBlockID.IsValid Then
                                        Dim BlNewZE As BlockReference = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, NBlockID, OpenMode.ForWrite), BlockReference)
                                        ' Copying the whole transform makes the zone-end block lie
                                        ' exactly on the group frame.
                                        BlNewZE.BlockTransform = VzGroupBlRef.BlockTransform
                                        GroupBlRef_ZoneEnd = BlNewZE
                                    End If
                                Else
                                    Dim BlNewZE As BlockReference = CType(TORTERIOAcTools.getObjectByObjectID(TrAct, GroupBlRef_ZoneEnd.ObjectId, OpenMode.ForWrite), BlockReference)
                                    BlNewZE.BlockTransform = VzGroupBlRef.BlockTransform
                                    GroupBlRef_ZoneEnd = BlNewZE
                                End If
                                If GroupBlRef_ZoneEnd IsNot Nothing Then
                                    TORTERIOAcTools.setObjectDrawOrder(AcadDoc, GroupBlRef_ZoneEnd.ObjectId, False, True, False)
                                End If
                            End If
                        End If
                    End If
                End Try

                Return ret
            End Function

            ''' <summary>
            ''' Measures the block definition through a temporary reference at the origin with
            ''' default scale, so the reference's own scale and rotation are ignored. It returns a
            ''' zero vector for Nothing.
            ''' </summary>
            Friend Shared Function getBlSizeUnscaled(ByRef BlRef As BlockReference) As Vector3d
                Dim ret As New Vector3d(0.0, 0.0, 0.0)
                If Not BlRef Is Nothing Then
                    Dim tBlRef As New BlockReference(Point3d.Origin, BlRef.BlockTableRecord)
                    Dim ext As Extents3d = TORTERIOAcTools.getAcadOrigExtents3D(tBlRef)
                    ret = New Vector3d(ext.MaxPoint.X - ext.MinPoint.X, ext.MaxPoint.Y - ext.MinPoint.Y, ext.MaxPoint.Z - ext.MinPoint.Z)
                    tBlRef.Dispose()
                End If
                Return ret
            End Function

            ''' <summary>
            ''' Builds the item and caches it under its ID. Duplicates keep the first item, and
            ''' negative IDs are not cached. The constructor's additions to BlSearchNames still
            ''' happen for those items. The result is False only for a Nothing row or a failed
            ''' constructor.
            ''' </summary>
            Friend Shared Function addSymbItem(ByRef ConfigDbRow As DataRow) As Boolean
                Dim ret As Boolean = True
                Try
                    If ConfigDbRow IsNot Nothing Then
                        Dim SymbolItem As New BlInsDefItem(ConfigDbRow)
                        If SymbolItem IsNot Nothing AndAlso SymbolItem.SkatID >= 0 Then
                            If BlInsNames Is Nothing Then BlInsNames = New Collection
                            If Not BlInsNames.Contains(SymbolItem.SkatID.ToString) Then
                                BlInsNames.Add(SymbolItem, SymbolItem.SkatID.ToString)
                            End If
                        End If
                    Else    'kein neuer Datensatz
                        ret = False
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Fehler beim Hinzufügen eines Datensatzes aus der ConfigDB zum internen Cache", _
                            "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.BlNames.BlInsNameItem.AddItem", ex, _
                            TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                    ret = False
                End Try
                Return ret
            End Function
            ''' <summary>
            ''' Direct lookup by symbol ID. It returns Nothing when the cache is empty or the ID is
            ''' not present.
            ''' </summary>
            Friend Shared Function findSymbItem(ByVal SkatSymbID As Integer) As BlInsDefItem
                Dim ret As BlInsDefItem = Nothing
                If Not BlInsNames Is Nothing AndAlso BlInsNames.Contains(SkatSymbID.ToString) Then
                    ret = CType(BlInsNames(SkatSymbID.ToString), BlInsDefItem)
                End If
                Return ret
            End Function
            ''' <summary>
            ''' Matches the upper-cased block name against each filter in insertion order. A filter
            ''' with * or ? is used as a Like pattern. Otherwise the name must equal the filter or
            ''' filter_SW, or, when zone ends exist, match either one after "_ZONEEND" is removed.
            ''' For example, filter "VT_VZ_A" matches "VT_VZ_A_ZONEEND_SW".
            ''' </summary>
            Friend Shared Function findSymbItem(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As BlInsDefItem
                Dim ret As BlInsDefItem = Nothing
                Try
                    Dim BlName As String = TORTERIOAcTools.getBlockName(TrAct, BlRef, False).ToUpper
                    For Each BlInsItem As BlInsDefItem In BlInsNames
                        ' Converting the string gives the two wildcard characters as a Char array
                        ' for IndexOfAny.
                        If Not BlInsItem.DwgBlockNameFilter.IndexOfAny(CType("*?", Char())) < 0 Then
                            If BlName Like BlInsItem.DwgBlockNameFilter.ToUpper Then
                                ret = BlInsItem
                            End If
                        Else
                            If BlName = BlInsItem.DwgBlockNameFilter.ToUpper OrElse BlName = BlInsItem.DwgBlockNameFilter.ToUpper & "_SW" Then
                                ret = BlInsItem
                            ElseIf BlInsItem.DwgBlockName_ZoneEndExists _
                                    AndAlso (BlName.Replace("_ZONEEND", "") = BlInsItem.DwgBlockNameFilter.ToUpper _
                                    OrElse BlName.Replace("_ZONEEND", "") = BlInsItem.DwgBlockNameFilter.ToUpper & "_SW") Then
                                ret = BlInsItem
                            End If
                        End If
                        If Not ret Is Nothing Then Exit For
                    Next
                Catch ex As Exception
                    ' An empty cache makes the For Each throw. The error is logged and Nothing is
                    ' returned.
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim evaluieren der Speicheroptionen (BlockHandle: &h" & Hex(BlRef.Handle.Value) & ")", _
                            "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.findSymbItem", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                End Try
                Return ret
            End Function
            ''' <summary>
            ''' Treats each filter as an ID list with ';' read as ','. The whole-entry comma test
            ''' means filter "12;15" matches 15 but not 1. The first matching item in insertion
            ''' order wins.
            ''' </summary>
            Friend Shared Function findSymbItem(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef HMapBodenmarkID As Integer) As BlInsDefItem
                Dim ret As BlInsDefItem = Nothing
                Try
                    For Each BlInsItem As BlInsDefItem In BlInsNames
                        If ("," & BlInsItem.DwgBlockNameFilter.Replace(";", ",") & ",").Contains("," & HMapBodenmarkID.ToString & ",") Then
                            ret = BlInsItem
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim evaluieren der Speicheroptionen (HMapBodenmarkierungID: " & HMapBodenmarkID.ToString & ")", _
                            "TORTERIO.HMap.HMapVerkDB.HMapSkatInt.findSymbItem", ex, TORTERIOMessaging.MsgTypes.AllGlobalErrMsg, False, Nothing)
                End Try
                Return ret
            End Function
            ''' <summary>
            ''' Resets the search name lists and the symbol cache together, because the lists are
            ''' filled while items are constructed. The status cache in SkatStates is cleared
            ''' separately.
            ''' </summary>
            Friend Shared Sub clear()
                BlSearchNames.clear()
                If Not BlInsNames Is Nothing Then
                    BlInsNames.Clear()
                    BlInsNames = Nothing
                End If
            End Sub
            ''' <summary>
            ''' Comma-separated, upper-case block names per object type, built up by the
            ''' BlInsDefItem constructor and reset by clear.
            ''' </summary>
            Friend Class BlSearchNames
                Friend Shared Bfst As String = ""
                Friend Shared Betr As String = ""
                Friend Shared Vz As String = ""
                Friend Shared VzBackGround As String = ""
                Friend Shared VzRotation As String = ""
                Friend Shared BMPoint As String = ""
                Friend Shared BMLine As String = ""
                Friend Shared BMArea As String = ""
                ''' <summary>
                ''' Joins the three marking lists and collapses ",," in a single pass. For example,
                ''' "A", "" and "B" give "A,B". A result with no names becomes "". Because the pass
                ''' runs once, "", "" and "B" give ",B".
                ''' </summary>
                Friend Shared Function BMAll() As String
                    Dim ret As String = (BMPoint & "," & BMLine & "," & BMArea).Replace(",,", ",")
                    If ret.Replace(",", "").Trim.Length = 0 Then ret = ""
                    Return ret
                End Function
                ''' <summary>
                ''' Empties every list, so the next round of constructed items rebuilds them from
                ''' nothing.
                ''' </summary>
                Friend Shared Sub clear()
                    Bfst = ""
                    Betr = ""
                    Vz = ""
                    VzBackGround = ""
                    VzRotation = ""
                    BMPoint = ""
                    BMLine = ""
                    BMArea = ""
                End Sub
            End Class
        End Class
        ''' <summary>
        ''' These numbers are matched against the Symb_SkatObjType column in the BlInsDefItem
        ''' constructor and in getScale.
        ''' </summary>
        Friend Enum SkatIntType
            All = -1
            Bfst = 0
            Betr = 1
            Vz = 2
            BMPoint = 3
            BMLine = 4
            BMArea = 5
            unknown = 99
        End Enum
    End Class

#End Region

End Class
