' Runs one configured extra function on the active drawing and reports the outcome through
' TORTERIOMessaging. StartAddFunc finds the item whose FuncID matches, loads the attribute
' translation strings and the Gewerk items for that item's ConfigID, and passes them to
' execAddFunc. execAddFunc locks the document and prepares the drawing. It then collects result
' objects for the base and destination Gewerk into ObjectsBase and ObjectsDest, and dispatches on
' the upper-cased FuncInternal to exactly one handler. Most handlers open their own transaction,
' match block attributes or points against area outlines, and write IDs, areas or lookup values
' into attributes; several also query or update tables through RKVConfigDb. State shared across
' the run lives outside this class: RKVAddFuncItem.SelectedItem, and the xref databases and
' transactions held by RKVConfigDb, which execAddFunc resets before the handler runs and closes
' after it returns.
Imports System.Data.SqlClient

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.Runtime


Imports Bricscad.ApplicationServices

Imports Bricscad.EditorInput

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOCurveSegmented

Imports TORTERIO.TORTERIOAcadConn.ISHXRef
Imports TORTERIO.RKV.RKVBase


Namespace RKV
''' <summary>
''' Every member is Shared and the class keeps no fields of its own. A run carries its state in
''' parameters, in RKVBase.RKVAddFuncItem.SelectedItem and in RKVConfigDb.
''' </summary>
Public Class RKVAddFunc
    ''' <summary>
    ''' Entry point for one extra function, chosen by ID. If no item from getAddFuncItems carries
    ''' FunctionID, the method returns with no message and no effect. Otherwise the found item is
    ''' left in RKVBase.RKVAddFuncItem.SelectedItem, where it remains after the call. Every failure
    ''' below ends as a queued message rather than an exception.
    ''' </summary>
    Public Shared Sub StartAddFunc(ByVal FunctionID As Integer, ByVal RKVSettings As RKVBase.RKVSettings)
        Dim cmnd As RKVBase.RKVAddFuncItem
        Dim selfound As Boolean = False

        ' Linear search that stops at the first match. When two items share a FuncID, only the
        ' earlier one can ever run.
        For Each cmnd In RKVConfigDb.getAddFuncItems(200)
            If cmnd.FuncID = FunctionID Then
                RKVBase.RKVAddFuncItem.SelectedItem = cmnd
                selfound = True
                Exit For
            End If
        Next

        If selfound Then
            ' The message log position is taken before the run. MessagesErrOccured and
            ' MessagesShow below then consider only messages added by this run, not older ones.
            Dim msgstart As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
            ' The loop has just stored a found item, so this check normally passes. The Else
            ' branch only queues the "no selection" message.
            If (Not RKVBase.RKVAddFuncItem.SelectedItem Is Nothing) Then
                Try
                    Dim AttTransColl As Microsoft.VisualBasic.Collection = RKVConfigDb.getAttTranslateStrings()
                    ' Gewerk items are loaded for the selected item's ConfigID. execAddFunc looks
                    ' up the base and destination Gewerk by ID in this list.
                    Dim GewerkItems_all As List(Of RKVBase.RKVGewerkItem) = RKVConfigDb.getGewerkItems(ConfigID:=RKVBase.RKVAddFuncItem.SelectedItem.ConfigID)

                    ' A False result adds one summary message naming the function. The handler has
                    ' usually queued the detailed cause already.
                    If Not execAddFunc(AddFuncItem:=RKVBase.RKVAddFuncItem.SelectedItem, GewerkItemsAll:=GewerkItems_all, AttTransColl:=AttTransColl, RKVSettings:=RKVSettings) Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Zusatzfunktion (" & RKVBase.RKVAddFuncItem.SelectedItem.FuncBez & ") konnte nicht fehlerfrei durchgeführt werden", addmsg:="TORTERIO.UC_RKVMainUI.CMD_RKVMain_AddFunctionsStart")
                    End If
                Catch ex As Exception
                    ' Any exception from loading or running becomes a message here, so nothing
                    ' propagates to the caller of StartAddFunc.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Ausführung der Zusatzfunktion", addmsg:="TORTERIO.UC_RKVMainUI.CMD_RKVMain_AddFunctionsStart", Exc:=ex)
                End Try
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Zusatzfunktion angewählt", addmsg:="TORTERIO.UC_RKVMainUI.CMD_RKVMain_AddFunctionsStart")
            End If

            ' The message dialog appears only if MessagesErrOccured reports an error among the
            ' messages queued since msgstart. A run that queued nothing of that kind stays silent.
            If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(MessageVal:=msgstart) Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(MessageVal:=msgstart)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs one extra function against the current document and returns True only if every
    ''' preparation step and the chosen handler succeed. The steps are chained through ExecResult,
    ''' so the first failing step skips every later one. The xref cleanup and the release of the
    ''' document lock still run. The parameters are ByRef but are not reassigned here; they are
    ''' forwarded to the handlers.
    ''' </summary>
    Public Shared Function execAddFunc(ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef GewerkItemsAll As List(Of RKVBase.RKVGewerkItem), ByRef AttTransColl As Microsoft.VisualBasic.Collection, ByRef RKVSettings As RKVBase.RKVSettings) As Boolean
        Dim ExecResult As Boolean = True

        ' The document comes from TORTERIOAcConn; all later steps and handlers work on this one.
        Dim AcadDoc As Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

        ' If there is no item or no open document, the method only queues a message and returns
        ' False. The command prompt is still restored at the end.
        If (Not AddFuncItem Is Nothing) AndAlso (Not AcadDoc Is Nothing) Then

            ' Declared outside the Try so that the Finally block can release the lock whatever
            ' happens inside.
            Dim DocLock As DocumentLock = Nothing
            Try


                ' ExecResult is still True here, so the lock is always requested. Each later step
                ' runs only while ExecResult stays True.
                If ExecResult Then
                    ' The lock is held for the whole dispatch, and handlers start their
                    ' transactions while it is held. A few handlers take an additional lock of
                    ' their own on top of this one.
                    DocLock = AcadDoc.LockDocument
                End If
                If DocLock Is Nothing Then
                    ExecResult = False
                End If

                If ExecResult Then
                    ' Prepares the drawing on the layout named "Model" before any result objects
                    ' are collected.
                    ExecResult = RKVGeomLib.prepareDwgForHandling(AcadDoc:=AcadDoc, LayoutName:="Model")
                End If
                If ExecResult Then
                    ' Registering the EED application names and deleting earlier error objects
                    ' follow in this fixed order. A False from any of these three steps stops the
                    ' run before result objects are collected.
                    ExecResult = RKVGeomLib.registerEedAppNames(AcadDoc:=AcadDoc)
                End If
                If ExecResult Then
                    ExecResult = RKVGeomLib.deleteErrorObjects(AcadDoc:=AcadDoc, RkvSettings:=RKVSettings)
                End If
                ' Runs regardless of ExecResult. It clears the xref databases kept in RKVConfigDb,
                ' so this run's calls such as AddToXrefDbs and GetXrefDb start from an empty
                ' state.
                RKVConfigDb.XrefDbs = Nothing
                ' Both lists stay Nothing when the item names no Gewerk. Several handlers check
                ' for Nothing or an empty list and queue their own message; others, such as the
                ' SOLVALIX_GESCHID case, never read them.
                Dim ObjectsBase As List(Of RKVBase.RKVResultObj) = Nothing
                Dim ObjectsDest As List(Of RKVBase.RKVResultObj) = Nothing

                ' Result objects are collected when either ID is non-zero. The base lookup always
                ' runs in that case, so an item with only GewerkDestID set still needs
                ' getGewerkItem to return an item for base ID 0. Otherwise the run stops with the
                ' base message.
                If AddFuncItem.GewerkBaseID <> 0 OrElse AddFuncItem.GewerkDestID <> 0 Then
                    If ExecResult Then
                        Dim GewerkItemBase As RKVBase.RKVGewerkItem = RKVBase.RKVGewerkItem.getGewerkItem(GewerkItemsAll, AddFuncItem.GewerkBaseID)

                        If Not GewerkItemBase Is Nothing Then
                            Dim GewerkItems As New List(Of RKVBase.RKVGewerkItem)
                            GewerkItems.Add(GewerkItemBase)
                            ' Earlier result objects of this Gewerk are deleted first.
                            ' getResultGeomObjects then fills ObjectsBase through its ByRef
                            ' ReturnResultObjects argument, with DrawIdErrors off and no attribute
                            ' value checks.
                            RKVGeomLib.deletePreviousResultObjects(AcadDoc:=AcadDoc, GewerkItems:=GewerkItems)

                            ExecResult = RKVGeomLib.getResultGeomObjects(AcadDoc:=AcadDoc, GewerkItem:=GewerkItemBase, ConfigID:=AddFuncItem.ConfigID, DrawIdErrors:=False, CheckAttValueItems:=Nothing, AttTransColl:=AttTransColl, ReturnResultObjects:=ObjectsBase, RKVSettings:=RKVSettings)
                        Else
                            ' An unknown base ID counts as a failure and leads to the message
                            ' below.
                            ExecResult = False
                        End If

                        If Not ExecResult Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Elemente für Basisgewerk abrufbar (GewerkID = " & AddFuncItem.GewerkBaseID.ToString() & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc")
                        End If
                    End If

                    ' Only a positive destination ID is processed, whereas the base branch is
                    ' entered for any non-zero ID.
                    If ExecResult AndAlso AddFuncItem.GewerkDestID > 0 Then
                        Dim GewerkItemDest As RKVBase.RKVGewerkItem = RKVBase.RKVGewerkItem.getGewerkItem(GewerkItemsAll, AddFuncItem.GewerkDestID)
                        If Not GewerkItemDest Is Nothing Then
                            Dim GewerkItems As New List(Of RKVBase.RKVGewerkItem)
                            GewerkItems.Add(GewerkItemDest)
                            RKVGeomLib.deletePreviousResultObjects(AcadDoc:=AcadDoc, GewerkItems:=GewerkItems)

                            ' Same deletion and collection as for the base, but the results go
                            ' into ObjectsDest.
                            ExecResult = RKVGeomLib.getResultGeomObjects(AcadDoc:=AcadDoc, GewerkItem:=GewerkItemDest, ConfigID:=AddFuncItem.ConfigID, DrawIdErrors:=False, CheckAttValueItems:=Nothing, AttTransColl:=AttTransColl, ReturnResultObjects:=ObjectsDest, RKVSettings:=RKVSettings)
                        Else
                            ExecResult = False
                        End If

                        If Not ExecResult Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Elemente für Zielgewerk abrufbar (GewerkID = " & AddFuncItem.GewerkDestID.ToString() & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc")
                        End If
                    End If
                End If
                ' Reached only when every preparation step succeeded. The comparison uses the
                ' upper-cased FuncInternal, so the configuration may use any letter case. A name
                ' that matches no case leaves ExecResult True, so the run reports success without
                ' doing anything.
                If ExecResult Then
                    Select Case AddFuncItem.FuncInternal.ToUpper()

                        ' The Calc cases differ only in TypChar. AddFunc_CalcFromBaseIDs writes
                        ' TypChar between the base area ID and the three-digit counter, and strips
                        ' it again when reading existing counters. TypChar must therefore match
                        ' what earlier runs wrote into the same attribute.
                        Case "BRABELIX_SUB_CALCDOORID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="T", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCWINDOWID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="F", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCINVID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="I", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCITID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="IT", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCNUTZID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="000-N", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCPARKID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="000-P00-", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_CALCROOMID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="000-", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "SUB_CALCALLGID"
                            ' Here TypChar comes from the configuration. AddFunc_CalcFromBaseIDs
                            ' keeps only the text after ";" as TypChar, while the text before ";"
                            ' names the attribute written on point blocks. So "NR;X" writes
                            ' attribute "NR" with IDs such as "B01-X001".
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:=AddFuncItem.FuncReplaceAtt, AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        ' This unimplemented name only queues a message and leaves ExecResult
                        ' True, so the run is still reported as successful.
                        Case "BRABELIX_SUB_CALCCELLID"
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Funktion '" & AddFuncItem.FuncInternal & "' noch nicht implementiert", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc")

                        Case "BRABELIX_SUB_CALC_ROOMAREA"
                            ' Compares computed room areas with the value in the label attribute
                            ' and marks deviations. Nothing is written into attributes.
                            ExecResult = AddFunc_CalcRoomArea(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AttTransColl:=AttTransColl, AddFuncItem:=AddFuncItem, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_SET_ROOMAREA"
                            ' The two SET_ROOMAREA variants differ only in the number format.
                            ' "#.00m2" turns 12.5 into "12.50m2", while "#.00" gives "12.50". Both
                            ' drop a leading zero, so 0.5 becomes ".50m2" or ".50".
                            ExecResult = AddFunc_SetRoomArea(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AttTransColl:=AttTransColl, AddFuncItem:=AddFuncItem, RKVSettings:=RKVSettings, AreaFormat:="#.00m2")

                        Case "BRABELIX_SUB_SET_ROOMAREAOM2"
                            ExecResult = AddFunc_SetRoomArea(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AttTransColl:=AttTransColl, AddFuncItem:=AddFuncItem, RKVSettings:=RKVSettings, AreaFormat:="#.00")

                        Case "BRABELIX_SUB_SET_UMFANG"
                            ' Writes the outline length of each base area into its label block.
                            ExecResult = AddFunc_SetUmfang(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AttTransColl:=AttTransColl, AddFuncItem:=AddFuncItem, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_GROUPCELLS"
                            ' Same as the other unimplemented name: a message only, and ExecResult
                            ' stays True.
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Funktion '" & AddFuncItem.FuncInternal & "' noch nicht implementiert", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc")

                        Case "BRABELIX_SUB_CALCWINDOWWALLID"
                            ExecResult = AddFunc_CalcFromBaseIDs(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, TypChar:="W", AttTransColl:=AttTransColl, RKVSettings:=RKVSettings)

                        Case "BRABELIX_SUB_ROOMIDTOBLOCKS"
                            ' The import tolerance from the settings is used for the inside-area
                            ' test of block insertion points.
                            ExecResult = AddFunc_AreaIDToBlocks(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, AddFuncItem:=AddFuncItem, Tolerance:=RKVSettings.RKVImport_Tolerance, RkvSettings:=RKVSettings)

                        Case "BRABELIX_SUB_ROOMIDTOATT"
                            ' Unlike ROOMIDTOBLOCKS, this variant tests the text position of each
                            ' listed attribute rather than the block insertion point.
                            ExecResult = AddFunc_AreaIDToAtts(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)

                        Case "BRABELIX_SUB_SETANDCOUNTID"
                            ' Interactive: the user types a starting ID and then picks blocks one
                            ' at a time.
                            ExecResult = AddFunc_SetIdAddManually(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)

                        Case "BRABELIX_SUB_SETTUERSCHILDIDBYID_A"
                            ' The _A and _N variants share one handler. numerical selects whether
                            ' the last ID part stays as digits or becomes a letter.
                            ExecResult = AddFunc_SETTUERSCHILDIDBYID(AcadDoc:=AcadDoc, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, numerical:=False, RkvSettings:=RKVSettings)

                        Case "BRABELIX_SUB_SETTUERSCHILDIDBYID_N"
                            ExecResult = AddFunc_SETTUERSCHILDIDBYID(AcadDoc:=AcadDoc, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, numerical:=True, RkvSettings:=RKVSettings)

                        Case "SUB_APNR_VON_ZURAUMNR"
                            ' Numbers workplace blocks per room from ZU_RAUM_ID.
                            ExecResult = AddFunc_SETAPNR_BY_ZUNR(AcadDoc:=AcadDoc, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)
                        Case "SUB_APNR_VON_ZURAUMNRAPNR"
                            ' Builds workplace IDs from ZU_RAUM_ID plus an existing number
                            ' attribute.
                            ExecResult = AddFunc_SETAPNR_BY_ZUNR_and_APNr(AcadDoc:=AcadDoc, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)
                        Case "SUB_RNR_VON_TUERSCHILD"
                            ' Copies a value from each base area's label block into blocks lying
                            ' inside that area.
                            ExecResult = AddFunc_SETRNR_von_TUERSCHILD(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)

                        Case "SUB_MOVEBASEPNT"
                            ' Receives only the document and the item; no result objects are
                            ' passed.
                            ExecResult = TORTERIO.mAddFuncMoveBasePoints.AddFunc_MoveBasePointsBlRep(AcadDoc:=AcadDoc, AddFuncItem:=AddFuncItem)

                        Case "SUB_GEN_AFBLOCKS"
                            ' Works on viewports in the layouts, not on result objects.
                            ExecResult = AddFunc_GEN_AF_Blocks(AcadDoc:=AcadDoc, AddFuncItem:=AddFuncItem, RkvSettings:=RKVSettings)

                        Case "SOLVALIX_GESCHID"
                            ' SOLVALIXGeschID and SOLVALIXRaumPoly replace the passed document
                            ' with the active MDI document, and take their own transaction and
                            ' lock.
                            ExecResult = SOLVALIXGeschID(AcadDoc)

                        Case "SOLVALIX_RAUMGEN"
                            ExecResult = SOLVALIXRaumPoly(AcadDoc)

                        Case "SOLVALIX_GESCHNR2RAUM"
                            ' Copies A_BGF values from base areas into room blocks lying inside
                            ' them.
                            ExecResult = SOLVALIX_GeschNR2Raum(AcadDoc:=AcadDoc, ObjectsBase:=ObjectsBase, AddFuncItem:=AddFuncItem, Tolerance:=RKVSettings.RKVImport_Tolerance, RkvSettings:=RKVSettings)

                        Case "ISLAND_GENERATE"
                            ' Island generation gets only the base objects and the import
                            ' tolerance.
                            ExecResult = TORTERIO.IslandGen.GenIslandByLayers(AcadDoc, ObjectsBase, RKVSettings.RKVImport_Tolerance)

                        Case "SOLVALIX_RAUMBLKFROMTXT"
                            ' The destination results are passed as the area list in which texts
                            ' are searched.
                            ExecResult = SOLVALIX_RaumBlkFromText(AcadDoc:=AcadDoc, ObjectsBaseDest:=ObjectsDest, AddFuncItem:=AddFuncItem, Tolerance:=RKVSettings.RKVImport_Tolerance, RkvSettings:=RKVSettings)

                        Case "SOLVALIX_SAP2RAUMBLK"
                            ' Matches room blocks to table rows. ObjectsDest only has to be
                            ' non-empty.
                            ExecResult = SOLVALIX_SAP2Raum(AcadDoc:=AcadDoc, ObjectsDest:=ObjectsDest, AddFuncItem:=AddFuncItem, Tolerance:=RKVSettings.RKVImport_Tolerance, RkvSettings:=RKVSettings)

                        Case "SOLVALIX_RAUMBLKFROMBLOCK"
                            ' Creates room blocks from existing blocks. The passed list is not
                            ' read.
                            ExecResult = SOLVALIX_RaumBlkFromblock(AcadDoc:=AcadDoc, ObjectsBaseDest:=ObjectsDest, AddFuncItem:=AddFuncItem, Tolerance:=RKVSettings.RKVImport_Tolerance, RkvSettings:=RKVSettings)

                        Case "SOLVALIX_TUERFENSTERFROMSAP"
                            ' Fills window and door attributes from the tables. As in SAP2Raum,
                            ' ObjectsDest only has to be non-empty.
                            ExecResult = SOLVALIX_FensterID(AcadDoc, ObjectsDest, AddFuncItem, RKVSettings.RKVImport_Tolerance, RKVSettings)

                        Case "REPAIRPOLYS"
                            ' Receives ObjectsDest, not ObjectsBase, as the list of polylines to
                            ' clean.
                            ExecResult = ADDFunc_RepairPolys(AcadDoc, ObjectsDest, AddFuncItem, RKVSettings.RKVImport_Tolerance, RKVSettings)

                        Case "SOLVALIX_IDREP"
                            ' Selects its blocks by name itself.
                            ExecResult = SOLVALIX_IDRep(AcadDoc, ObjectsDest, AddFuncItem, RKVSettings.RKVImport_Tolerance, RKVSettings)

                    End Select
                End If

                ' The return value is set before the xref transactions are closed. An exception in
                ' the lines below still reaches the Catch, which resets the result to False.
                execAddFunc = ExecResult

                ' Runs after both success and failure of the handler. It does not run after an
                ' exception in the steps above, because those jump straight to the Catch.
                RKVConfigDb.CloseAllXrefTrAct()

                ' With SaveXrefs on, handlers may have saved xref files. Reloading the xrefs lets
                ' the host drawing show those saved states.
                If RKVSettings.RKVImport_SaveXrefs Then
                    ReloadXrefs(AcadDoc)
                End If
            Catch ex As Exception
                ' Any exception from a step or handler is queued together with the item text and
                ' ends the run with False. The lock is still released below.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler beim Ausführen einer RKV-Zusatzfunktion (" & AddFuncItem.ToString() & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc", Exc:=ex)
                execAddFunc = False
            Finally
                If Not DocLock Is Nothing Then
                    ' Releasing the lock here covers the success, failure and exception paths.
                    DocLock.Dispose()
                    DocLock = Nothing
                End If
            End Try
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unzureichende Parameter zum Ausführen einer RKV-Zusatzfunktion (" & AddFuncItem.ToString() & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc")
            execAddFunc = False
        End If

        ' Restores the command prompt on every path, including a failed parameter check.
        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()


    End Function
    ''' <summary>
    ''' Prepares a value for a single-quoted SQL string literal by doubling each single quote: "A'B"
    ''' becomes "A''B". Nothing gives an empty string. Callers place the quotes around the result
    ''' themselves.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Rewrites the lightweight polylines behind area results to remove consecutive duplicate
    ''' vertices and a repeated start point. Other result types and other entity types are skipped.
    ''' A Nothing list makes the Count check throw, and the Catch turns that into False.
    ''' </summary>
    Public Shared Function ADDFunc_RepairPolys(ByRef AcadDoc As Document, ByRef RKVObjects As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        Dim trAct As Transaction = Nothing
        Try

            trAct = AcadDoc.TransactionManager.StartTransaction()


            If RKVObjects.Count > 0 Then
                For Each RKVObj As RKVBase.RKVResultObj In RKVObjects
                    If TypeOf (RKVObj) Is RKVBase.RKVResultArea Then
                        ' Only area results are handled. Their original entity is opened for
                        ' write, since it may be rewritten in place.
                        Dim RKVAreaObj As RKVBase.RKVResultArea = RKVObj
                        Dim pline As Teigha.DatabaseServices.Entity = trAct.GetObject(RKVAreaObj.pOrigEntID, OpenMode.ForWrite)
                        If TypeOf pline Is Teigha.DatabaseServices.Polyline Then
                            Dim polyl As Teigha.DatabaseServices.Polyline = pline
                            ' The cleaned vertex list is built from the polyline's 3D points; only
                            ' X and Y are used when it is written back.
                            Dim poly As New Teigha.Geometry.Point3dCollection
                            For i As Integer = 0 To polyl.NumberOfVertices - 1
                                ' Once a second vertex is kept, the loop stops at the next vertex equal
                                ' to the start, so that vertex and every vertex after it are dropped.
                                ' Before that, a doubled start vertex is skipped below.
                                If poly.Count < 2 OrElse Not TORTERIO.mmath.CmpPoint(poly(0), polyl.GetPoint3dAt(i)) Then
                                    ' Consecutive duplicates are dropped here. Example: vertices
                                    ' A, A, B, C, A, D give A, B, C. The second A equals the last
                                    ' kept point; the later A stops the loop because two points
                                    ' are already kept, so D is dropped as well.
                                    If poly.Count = 0 OrElse Not TORTERIO.mmath.CmpPoint(poly(poly.Count - 1), polyl.GetPoint3dAt(i)) Then
                                        poly.Add(polyl.GetPoint3dAt(i))
                                    End If
                                Else
                                    Exit For
                                End If
                            Next

                            ' The polyline is changed only when something was dropped. An
                            ' unchanged vertex count leaves bulges, widths and the Closed flag as
                            ' they were.
                            If poly.Count <> polyl.NumberOfVertices Then
                                ' The loop bound is evaluated once, so removing the last vertex
                                ' NumberOfVertices times empties the polyline completely.
                                For i As Integer = 0 To polyl.NumberOfVertices - 1
                                    polyl.RemoveVertexAt(polyl.NumberOfVertices - 1)
                                Next
                                For i As Integer = 0 To poly.Count - 1
                                    ' New vertices get bulge 0 and widths 0. Arc segments become
                                    ' straight and any width is lost.
                                    polyl.AddVertexAt(i, New Point2d(poly(i).X, poly(i).Y), 0, 0, 0)
                                Next
                                ' Setting Closed draws the closing segment that replaces the
                                ' dropped repeat of the start vertex.
                                polyl.Closed = True
                            End If

                        End If
                    End If
                Next
            End If

            ' The transaction is committed even when no polyline changed.
            trAct.Commit()

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
            bRet = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Returns True when pnt matches any point of poly under mmath.CmpPoint, and False for an empty
    ''' collection.
    ''' </summary>
    Private Shared Function IsOnPolyVerts(pnt As Point3d, poly As Point3dCollection) As Boolean
        IsOnPolyVerts = False
        For Each pnt0 As Point3d In poly
            If TORTERIO.mmath.CmpPoint(pnt, pnt0) Then
                Return True
            End If
        Next
    End Function
    ''' <summary>
    ''' Replaces IDs on floor and room blocks with values looked up in T_OEBBDW_RKVMAP by each
    ''' block's reference attribute, and appends the second "_"-separated part of the drawing file
    ''' name. Three passes run over fresh selections inside one transaction. A failure on a single
    ''' block is swallowed, and that block keeps its old values. The handler starts its own
    ''' transaction and takes its own document lock.
    ''' </summary>
    Public Shared Function SOLVALIX_IDRep(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim trAct As Transaction = Nothing
        Dim DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing


        Try
            trAct = AcadDoc.Database.TransactionManager.StartTransaction()
            DocLock = AcadDoc.LockDocument()


            Dim modelSpace As Teigha.DatabaseServices.BlockTableRecord
            modelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

            Dim poSSet As Bricscad.EditorInput.SelectionSet
            ' Floor blocks are selected by block name "AR_FM_GESCHOSS" plus a second filter
            ' pattern.
            poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "AR_FM_GESCHOSS", "ARFMGEID-B-------4--", True)
            Dim entColl As DBObjectCollection
            entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

            ' Example: a drawing named "ABC_EG1_x.dwg" gives "EG1". A name without "_" has no
            ' second part, so this line throws, and the outer Catch shows the exception and
            ' returns False.
            Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(AcadDoc.Name).Split("_".ToCharArray)(1)
            For Each bRef As BlockReference In entColl
                Try
                    Dim NewIDBlock As String
                    Dim DestReference As String
                    ' A_BGF holds the reference that is looked up in IFLOT_TPLNR.
                    DestReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "A_BGF")
                    Dim DestTable As DataTable = RKVConfigDb.RunQuery("SELECT RKV_ID from T_OEBBDW_RKVMAP where IFLOT_TPLNR='" & SqlText(DestReference) & "'", True)
                    ' No row leaves the block unchanged; the BEZEICHNUNG lookup below still runs.
                    If DestTable Is Nothing OrElse DestTable.Rows.Count = 0 Then

                    Else
                        ' Only exactly one row with a non-empty value is used; several rows also
                        ' leave GESCHOSS_ID unchanged. Example: RKV_ID "X-001" and file part "EG1"
                        ' give "X-001-EG1".
                        If DestTable IsNot Nothing AndAlso DestTable.Rows.Count = 1 AndAlso Not IsDBNull(DestTable.Rows(0)(0)) AndAlso CStr(DestTable.Rows(0)(0)) <> String.Empty Then

                            NewIDBlock = CStr(DestTable.Rows(0)(0))
                            NewIDBlock = NewIDBlock & "-" & Filename

                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "GESCHOSS_ID", NewIDBlock)
                        Else

                        End If
                    End If

                    ' This name lookup is independent of the ID lookup above. BEZEICHNUNG is set
                    ' whenever this query returns exactly one row.
                    Dim erz_tab As DataTable = RKVConfigDb.RunQuery("SELECT IFLOT_PLTXT from T_OEBBDW_CSV_ZPRTPRKV where IFLOT_TPLNR='" & SqlText(DestReference) & "'", True)
                    If erz_tab IsNot Nothing AndAlso erz_tab.Rows.Count = 1 Then
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "BEZEICHNUNG", erz_tab.Rows(0)(0).ToString())

                    End If

                Catch ex As Exception

                End Try
            Next

            poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "AR_RA_RAUMBLOCK", "ARRAEINF-B-------0--", True)
            entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

            If Not entColl Is Nothing AndAlso entColl.Count > 0 Then
                For Each bRef As BlockReference In entColl
                    Try
                        Dim NewIDBlock As String
                        Dim DestReference As String
                        ' Room blocks carry their reference in ZUSATZINFORMATION_1 rather than
                        ' A_BGF.
                        DestReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_1")
                        Dim DestTable As DataTable = RKVConfigDb.RunQuery("SELECT RKV_ID from T_OEBBDW_RKVMAP where IFLOT_TPLNR='" & SqlText(DestReference) & "'", True)
                        If DestTable Is Nothing OrElse DestTable.Rows.Count = 0 Then

                        Else
                            If DestTable IsNot Nothing AndAlso DestTable.Rows.Count = 1 AndAlso Not IsDBNull(DestTable.Rows(0)(0)) AndAlso CStr(DestTable.Rows(0)(0)) <> String.Empty Then

                                NewIDBlock = CStr(DestTable.Rows(0)(0))
                                NewIDBlock = NewIDBlock & "-" & Filename
                                Dim RaumIdTail = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "RAUM_ID")
                                ' The first 14 characters of RAUM_ID are replaced by the new
                                ' prefix, and the rest is kept. With prefix "X-001-EG1", the value
                                ' "ABCD-001-EG01-R012" becomes "X-001-EG1R012", with no separator
                                ' added. A RAUM_ID shorter than 14 characters throws, and that
                                ' block is skipped.
                                RaumIdTail = RaumIdTail.Substring(14)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "RAUM_ID", NewIDBlock & RaumIdTail)
                            Else

                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If


            ' The third pass repeats the floor-block lookup of the first pass but writes the
            ' result into attribute ID instead of GESCHOSS_ID.
            poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "AR_FM_GESCHOSS", "ARFMGEID-B-------4--", True)
            entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)
            For Each bRef As BlockReference In entColl
                Try
                    Dim NewIDBlock As String
                    Dim DestReference As String
                    DestReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "A_BGF")
                    Dim DestTable As DataTable = RKVConfigDb.RunQuery("SELECT RKV_ID from T_OEBBDW_RKVMAP where IFLOT_TPLNR='" & SqlText(DestReference) & "'", True)
                    If DestTable Is Nothing OrElse DestTable.Rows.Count = 0 Then

                    Else
                        If DestTable IsNot Nothing AndAlso DestTable.Rows.Count = 1 AndAlso Not IsDBNull(DestTable.Rows(0)(0)) AndAlso CStr(DestTable.Rows(0)(0)) <> String.Empty Then

                            NewIDBlock = CStr(DestTable.Rows(0)(0))
                            NewIDBlock = NewIDBlock & "-" & Filename
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "ID", NewIDBlock)
                        Else

                        End If
                    End If

                Catch ex As Exception

                End Try
            Next
            ' Nothing from the three passes is stored until this commit.
            trAct.Commit()
            trAct.Dispose()
            DocLock.Dispose()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            trAct.Dispose()
            DocLock.Dispose()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills size and number attributes of window and door blocks from the equipment tables, keyed
    ''' by the number in ZUSATZINFORMATION_2. A block whose key gives no row or several rows gets a
    ''' radius-2 circle on layer RKV_SAP_ERROR at its insertion point instead. Work happens only
    ''' when ObjectsDest has entries; with an empty list, the transaction is disposed uncommitted
    ''' and True is returned.
    ''' </summary>
    Public Shared Function SOLVALIX_FensterID(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True


        Dim trAct As Transaction = Nothing
        Try

            trAct = AcadDoc.TransactionManager.StartTransaction()


            If ObjectsDest.Count > 0 Then

                ' The ID of the error layer is taken once, before both passes.
                Dim ErrorLayerId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(trAct, AcadDoc.Database, "RKV_SAP_ERROR", 1, -1, 100, "", True, True, 0)
                Dim modelSpace As Teigha.DatabaseServices.BlockTableRecord
                modelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                Dim poSSet As Bricscad.EditorInput.SelectionSet

                ' Window blocks: any block name, filtered by the given wildcard pattern.
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "AROFEINF-B-------?--", True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim entColl As DBObjectCollection
                    entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

                    For Each bRef As BlockReference In entColl
                        Dim merkmal As String
                        merkmal = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_2")
                        ' The key is left-padded with zeros to 18 characters, so "12345" becomes
                        ' "000000000000012345". A longer key keeps only its last 18 characters.
                        Dim Data As DataTable = RKVConfigDb.RunQuery("SELECT *" & vbCrLf &
                                                                     "  FROM [T_OEBBDW_CSV_ZPREQRKV]" & vbCrLf &
                                                                     "  join T_OEBBDW_CSV_ZPREQRKV_MERKMAL ON T_OEBBDW_CSV_ZPREQRKV_MERKMAL.EQUI_OBJNR=[T_OEBBDW_CSV_ZPREQRKV].EQUI_OBJNR" & vbCrLf &
                                                      "  where EQUI_EQUNR='" & SqlText(Right("00000000000000000000" & merkmal, 18)) & "'", True)
                        If Data.Rows.Count = 1 Then
                            ' Window sizes lose the text "cm" and the surrounding spaces, so "120
                            ' cm" is stored as "120". Door values in the second pass are copied
                            ' unchanged.
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "DIM_BREITE", Data.Rows(0)("FENSTERBREITE").ToString.Replace("cm", "").Trim)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "DIM_HOEHE", Data.Rows(0)("FENSTERHOEHE").ToString.Replace("cm", "").Trim)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_1", Data.Rows(0)("FENSTERNUMMER").ToString)
                        Else
                            ' The marker circle lies in the XY plane (normal Z), whatever the
                            ' block's own normal is.
                            Dim c As New Circle(center:=bRef.Position, normal:=New Vector3d(0, 0, 1), radius:=2)
                            c.LayerId = ErrorLayerId
                            modelSpace.AppendEntity(c)
                            trAct.AddNewlyCreatedDBObject(c, True)
                        End If
                    Next
                End If
                ' Door blocks repeat the lookup with another filter pattern and copy door-specific
                ' columns, including the fire-resistance class.
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "AROTEINF-B-------?--", True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim entColl As DBObjectCollection
                    entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

                    For Each bRef As BlockReference In entColl
                        Dim merkmal As String
                        merkmal = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_2")
                        Dim Data As DataTable = RKVConfigDb.RunQuery("SELECT *" & vbCrLf &
                                                                     "  FROM [T_OEBBDW_CSV_ZPREQRKV]" & vbCrLf &
                                                                     "  join T_OEBBDW_CSV_ZPREQRKV_MERKMAL ON T_OEBBDW_CSV_ZPREQRKV_MERKMAL.EQUI_OBJNR=[T_OEBBDW_CSV_ZPREQRKV].EQUI_OBJNR" & vbCrLf &
                                                      "  where EQUI_EQUNR='" & SqlText(Right("00000000000000000000" & merkmal, 18)) & "'", True)
                        If Data.Rows.Count = 1 Then
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "DIM_BREITE", Data.Rows(0)("TUERLICHTBREITE").ToString)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "DIM_HOEHE", Data.Rows(0)("TUERLICHTHOEHE").ToString)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "BRANDWIDERSTANDSKLASSE", Data.Rows(0)("BRANDSCHUTZKLASSE_TUEREN").ToString)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_1", Data.Rows(0)("TUER_NR").ToString)

                        Else
                            Dim c As New Circle(center:=bRef.Position, normal:=New Vector3d(0, 0, 1), radius:=2)
                            c.LayerId = ErrorLayerId
                            modelSpace.AppendEntity(c)
                            trAct.AddNewlyCreatedDBObject(c, True)
                        End If
                    Next
                End If

                ' One commit covers both passes.
                trAct.Commit()
            Else

            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
            bRet = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Copies data from the room tables onto room blocks. Rows are matched by a LIKE search built
    ''' from ZUSATZINFORMATION_1, a level typed by the user, and a room number taken from
    ''' RAUM_BEZEICHNUNG. One matching row fills ZUSATZINFORMATION_2 and, where present, the floor
    ''' covering and area attributes; several rows or none are marked with circles. The transaction
    ''' is committed whether or not ObjectsDest had entries.
    ''' </summary>
    Public Shared Function SOLVALIX_SAP2Raum(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True


        Dim trAct As Transaction = Nothing
        Try

            trAct = AcadDoc.TransactionManager.StartTransaction()
            ' The level prompt appears before ObjectsDest is checked, so it is shown even when
            ' nothing else happens. An empty answer leaves two spaces in a row in the search key.
            Dim Ebene As String = InputBox("Ebene eingeben")

            If ObjectsDest.Count > 0 Then

                ' The error layer is used only for the no-row marker below.
                Dim ErrorLayerId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(trAct, AcadDoc.Database, "RKV_SAP_ERROR", 1, -1, 100, "", True, True, 0)
                Dim modelSpace As Teigha.DatabaseServices.BlockTableRecord
                modelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                Dim poSSet As Bricscad.EditorInput.SelectionSet



                ' Room blocks are selected by block name "AR_RA_RAUMBLOCK" and a "?"-wildcard
                ' pattern.
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "AR_RA_RAUMBLOCK", "ARRAEINF-B-------?--", True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim entColl As DBObjectCollection
                    entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

                    For Each bRef As BlockReference In entColl
                        Dim merkmal As String
                        ' The search key starts with ZUSATZINFORMATION_1, a space and the typed
                        ' level.
                        merkmal = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_1") & " " & Ebene

                        Dim ZuRaumNr As String
                        ZuRaumNr = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "RAUM_BEZEICHNUNG")
                        ' A block whose RAUM_BEZEICHNUNG has no "-" is skipped and gets no marker.
                        If ZuRaumNr.Contains("-") Then

                            ZuRaumNr = ZuRaumNr.Trim
                            ' Number extraction: "12 - Büro" gives "12". A value starting with
                            ' "-", such as "-3 - Lager", gives "0-3", built from its second part.
                            If ZuRaumNr.StartsWith("-") Then
                                ZuRaumNr = "0-" & ZuRaumNr.Split("-".ToCharArray)(1).Trim
                            Else
                                ZuRaumNr = ZuRaumNr.Split("-".ToCharArray)(0).Trim
                            End If

                            ' The room number is left-padded to five characters: "12" becomes
                            ' "00012" and "0-3" becomes "000-3". With ZUSATZINFORMATION_1 "A1" and
                            ' level "EG", the pattern is "A1 EG 00012%".
                            Dim Data As DataTable = RKVConfigDb.RunQuery("Select distinct IFLOT_TPLNR, T_OEBBDW_CSV_ZPRTPRKV_Merkmal.RAUMFLAECHE,T_OEBBDW_CSV_ZPRTPRKV_Merkmal.BODENBELAG,Merkmal_bez,Markmal  From T_OEBBDW_CSV_ZPRTPRKV
Left Join   T_OEBBDW_CSV_ZPRTPRKV_Merkmal on T_OEBBDW_CSV_ZPRTPRKV.IFLO_OBJNR=T_OEBBDW_CSV_ZPRTPRKV_Merkmal.IFLO_OBJNR
where IFLOT_TPLNR like '" & SqlText(merkmal) & " " & SqlText(Right("00000" & ZuRaumNr, 5)) & "%' AND EARTX='RAUM' AND ILOA_KOKRS=3000", True)

                            If Data.Rows.Count = 1 Then


                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_2", Data.Rows(0)("IFLOT_TPLNR").ToString)

                                ' MERKMAL_BEZ and MARKMAL are parallel "#"-separated lists. Names
                                ' "Raumfläche#Bodenbelag" with values "24,5#Fliesen" give
                                ' RAUM_FLAECHE_1800 "24,5" and RAUM_BODENBELAG "Fliesen". The name
                                ' comparison ignores case.
                                Dim tmp As String() = Data.Rows(0)("MERKMAL_BEZ").ToString.Split("#".ToCharArray)
                                Dim tmp2 As String() = Data.Rows(0)("MARKMAL").ToString.Split("#".ToCharArray)

                                For i As Integer = 0 To tmp.Length - 1
                                    ' A value list shorter than the name list throws here, which
                                    ' ends the whole run through the outer Catch.
                                    If tmp(i).ToLower = "bodenbelag" Then
                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "RAUM_BODENBELAG", tmp2(i))
                                    End If

                                Next

                                For i As Integer = 0 To tmp.Length - 1
                                    If tmp(i).ToLower = "raumfläche" Then
                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "RAUM_FLAECHE_1800", tmp2(i))
                                    End If

                                Next
                            ElseIf Data.Rows.Count > 1 Then
                                ' All matching references are concatenated, with no separator,
                                ' into ZUSATZINFORMATION_2. A radius-1 circle marks the block and
                                ' keeps its default layer, since no LayerId is set.
                                Dim msg As String = ""
                                For Each row As DataRow In Data.Rows
                                    msg &= row.Item("IFLOT_TPLNR").ToString
                                Next
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "ZUSATZINFORMATION_2", msg)
                                Dim c As New Circle(center:=bRef.Position, normal:=bRef.Normal, radius:=1)
                                modelSpace.AppendEntity(c)
                                trAct.AddNewlyCreatedDBObject(c, True)
                            Else
                                ' No matching row: a radius-1 circle on the error layer.
                                Dim c As New Circle(center:=bRef.Position, normal:=bRef.Normal, radius:=1)
                                c.LayerId = ErrorLayerId
                                modelSpace.AppendEntity(c)
                                trAct.AddNewlyCreatedDBObject(c, True)
                            End If
                        End If


                    Next
                End If

            End If

            trAct.Commit()

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
            bRet = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Copies the A_BGF value of each base area's first label into the FuncReplaceAtt attribute of
    ''' room blocks whose insertion point lies inside the area. Blocks come from an INSERT selection
    ''' with the given pattern and must carry that attribute. Each block is written at most once, by
    ''' the first area in ObjectsBase order that contains it. Areas from xrefs are read through the
    ''' xref transaction held by RKVConfigDb.
    ''' </summary>
    Public Shared Function SOLVALIX_GeschNR2Raum(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then
            bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Basisobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
            End If

        End If

        If bRet Then
            Dim trAct As Transaction = Nothing


            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()

                Dim poSSet As SelectionSet
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "ARRAEINF-B-------?--", addMsg:=True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then

                    Dim bRefColl As New Microsoft.VisualBasic.Collection

                    ' IDs that are invalid or erased are skipped before the blocks are opened.
                    Dim ObjIdArr() As ObjectId = poSSet.GetObjectIds
                    For i As Integer = 0 To ObjIdArr.Length - 1
                        Dim ObjID As ObjectId = ObjIdArr(i)
                        If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                            Dim bRef As Teigha.DatabaseServices.BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(trAct:=trAct, AcadObjID:=ObjID, openMode:=Teigha.DatabaseServices.OpenMode.ForRead)
                            If Not bRef.AttributeCollection Is Nothing AndAlso bRef.AttributeCollection.Count > 0 Then
                                ' Only blocks carrying the attribute named by FuncReplaceAtt are
                                ' collected. blkID is stored, but the write later goes through the
                                ' attribute ID.
                                Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(trAct, ObjID, AddFuncItem.FuncReplaceAtt, OpenMode.ForRead)
                                If Not att Is Nothing Then
                                    Dim tmp As New BlockAndAttItem(bRef.Position, att.ObjectId)
                                    tmp.blkID = bRef.Id
                                    bRefColl.Add(tmp)
                                End If
                            End If
                        End If
                    Next

                    Dim count As Integer = 0
                    If bRefColl.Count > 0 Then
                        Dim UnknownID As String = ""
                        Dim DoubleID As String = ""
                        For Each OBJ In ObjectsBase
                            ' Only area results with a valid ID take part; labels and points in
                            ' ObjectsBase are ignored.
                            If OBJ.IDisOK AndAlso OBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then
                                Dim AreaItem As RKVBase.RKVResultArea = OBJ
                                Dim TrAct2 As Teigha.DatabaseServices.Transaction = trAct
                                If OBJ.pIsFromXRef Then
                                    TrAct2 = RKVConfigDb.GetXrefConnection(OBJ.XRefDwgName, OBJ.XRefHandle).TrAct
                                End If
                                ' Xref areas build their outline through the xref's own
                                ' transaction; the attribute write below still uses the document
                                ' transaction.
                                Dim Poly As Teigha.DatabaseServices.Polyline = AreaItem.getRkvPoly(TrAct2, OpenMode.ForRead)

                                Try
                                    If Not Poly Is Nothing Then
                                        For Each bref As BlockAndAttItem In bRefColl

                                            If Not bref.pIsOverridden Then


                                                ' The inside test uses the block insertion point and
                                                ' the given tolerance.
                                                If AreaItem.isInsidePolygon(bref.pPnt, Tolerance) Then
                                                    ' Only the first label of the area is read. An area
                                                    ' without labels throws here, and the Try below
                                                    ' skips that area together with its remaining
                                                    ' blocks.
                                                    For Each ResAttObj As RKVBase.RKVResultAttItem In AreaItem.Labels(0).pAttributes
                                                        If ResAttObj.pNameOrig = "A_BGF" Then
                                                            CType(getObjectByObjectID(trAct, bref.pAttID, OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference).TextString = ResAttObj.pValue
                                                        End If
                                                    Next
                                                    ' Marking the block as claimed keeps a later,
                                                    ' overlapping area from overwriting it.
                                                    bref.pIsOverridden = True


                                                    count = count + 1
                                                End If
                                            End If

                                        Next
                                    Else
                                        ' An area whose outline cannot be built only queues a
                                        ' message; the other areas continue.
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & AreaItem.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
                                    End If


                                Catch ex As Exception

                                End Try
                            End If
                        Next

                        If UnknownID <> String.Empty Then
                            MsgBox("Objekte nicht gefunden " & vbCrLf & vbCrLf & UnknownID)
                        End If
                        If DoubleID <> String.Empty Then
                            MsgBox("Objekte doppelt in DB gefunden " & vbCrLf & vbCrLf & DoubleID)
                        End If

                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden, die über das Attribut '" & AddFuncItem.FuncReplaceAtt & "verfügen", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
                    End If
                    ' The count goes to the command line. It counts claimed blocks, even when the
                    ' label had no A_BGF attribute and nothing was written.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)
                    trAct.Commit()

                    bRet = True

                Else
                    ' If the selection found no block at all, the handler queues a message but
                    ' returns True without committing.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try

        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Replaces blocks named "RAUM" with new AR_RA_RAUMBLOCK insertions. Each RAUM block with more
    ''' than two attributes gets a new block at the same position and rotation on a fixed layer. The
    ''' new block's attributes are cleared, then filled from the second and third attribute of the
    ''' old block, depending on a table lookup. The old blocks stay in the drawing.
    ''' </summary>
    Public Shared Function SOLVALIX_RaumBlkFromblock(ByRef AcadDoc As Document, ByRef ObjectsBaseDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then

            Dim trAct As Transaction = Nothing


            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()
                Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                ' The layer ID from createLayer is passed to every insertion below.
                Dim layId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct:=trAct, Database:=AcadDoc.Database, LayerName:="ARRAEINF-B-------0--")
                Dim poSSet As SelectionSet
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "TEXT", AddFuncItem.FuncReplaceAtt, addMsg:=True)
                Dim entColl As DBObjectCollection
                entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)
                Dim importpath As New System.IO.DirectoryInfo(My.Application.Info.DirectoryPath)


                ' The symbol file is looked up two directory levels above the application folder.
                Dim Pathname As String = System.IO.Path.Combine(importpath.Parent.Parent.FullName, "Symbols\RKV\OENorm_6241\AR_RA_RAUMBLOCK.dwg")

                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "RAUM", "*", addMsg:=True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)
                    For Each bRef As BlockReference In entColl
                        ' Attribute indexes 1 and 2 are read below, so at least three attributes
                        ' are required.
                        If bRef.AttributeCollection.Count > 2 Then
                            ' Each old block gets a new insertion with scale 1 at its own position
                            ' and rotation.
                            Dim NewBlock As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct:=trAct, modelSpace:=modelSpace, symbolDWG:=Pathname, pnt:=bRef.Position, layerId:=layId, scale:=New Scale3d(1, 1, 1), dRotation:=bRef.Rotation, checkExisting:=True, MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.NotSet)
                            Dim BlkRef As BlockReference = trAct.GetObject(NewBlock, OpenMode.ForWrite)
                            Dim gebbez As String = ""
                            Dim Data As String = ""
                            Dim txtID As String = ""
                            Dim txtRM As String = ""


                            ' gebbez takes the tag, not the text, of the second attribute. The
                            ' text of that same attribute becomes txtID, and the third attribute's
                            ' text becomes txtRM.
                            gebbez = CType(trAct.GetObject(bRef.AttributeCollection.Item(1), OpenMode.ForWrite), AttributeReference).Tag
                            txtID = CType(trAct.GetObject(bRef.AttributeCollection.Item(1), OpenMode.ForWrite), Teigha.DatabaseServices.DBText).TextString
                            txtRM = CType(trAct.GetObject(bRef.AttributeCollection.Item(2), OpenMode.ForWrite), Teigha.DatabaseServices.DBText).TextString



                            For i As Integer = 0 To BlkRef.AttributeCollection.Count - 1
                                Dim TextRef As Teigha.DatabaseServices.AttributeReference = trAct.GetObject(BlkRef.AttributeCollection(i), OpenMode.ForWrite)
                                ' All attribute texts of the new block start empty, so only the
                                ' values written below appear.
                                TextRef.TextString = ""

                            Next


                            Dim BLRaumBez As Teigha.DatabaseServices.AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct:=trAct, att:=BlkRef.AttributeCollection, tagName:="RAUM_BEZEICHNUNG", openMode:=OpenMode.ForWrite)
                            ' Centring RAUM_BEZEICHNUNG and setting its alignment point to the old
                            ' block's position places the name text exactly there.
                            BLRaumBez.HorizontalMode = Teigha.DatabaseServices.TextHorizontalMode.TextCenter
                            BLRaumBez.AlignmentPoint = bRef.Position
                            ' Nutzungseinheit suchen
                            Dim NUEID As DataTable = RKVConfigDb.RunQuery("SELECT IFLOT_TPLNR FROM T_OEBBDW_CSV_ZPRTPRKV where MARKMAL like '%#" & SqlText(txtID.Trim) & "#%'", True)
                            ' The query looks for txtID enclosed in "#" inside MARKMAL, so "12"
                            ' matches "A#12#B" but not "A#123#B". On a hit, the third text becomes
                            ' the name and the first reference found goes into
                            ' ZUSATZINFORMATION_2. Without a hit, the ID text becomes the name,
                            ' the third text goes into RAUM_FLAECHE, and ZUSATZINFORMATION_1 gets
                            ' the empty Data string.
                            If NUEID.Rows.Count > 0 Then

                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_BEZEICHNUNG", txtRM)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_NUMMER", gebbez)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "ZUSATZINFORMATION_2", CStr(NUEID.Rows(0)(0)))
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_FLAECHE", "")
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_BEZEICHNUNG", txtID, False, False)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_NUMMER", gebbez, False, False)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "ZUSATZINFORMATION_1", Data, False, False)
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_FLAECHE", txtRM, False, False)
                            End If
                        End If
                    Next
                End If
                ' One commit covers all insertions.
                trAct.Commit()

                bRet = True


            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Creates AR_RA_RAUMBLOCK blocks from plain texts lying inside area results. Texts come from a
    ''' TEXT selection filtered by FuncReplaceAtt. For each error-free area, the text inside that
    ''' contains "-" becomes the room name, and another text inside becomes the area value. Areas
    ''' without a "-" text get no block, and the source texts remain in place.
    ''' </summary>
    Public Shared Function SOLVALIX_RaumBlkFromText(ByRef AcadDoc As Document, ByRef ObjectsBaseDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then

            Dim trAct As Transaction = Nothing


            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()
                Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                Dim layId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct:=trAct, Database:=AcadDoc.Database, LayerName:="ARRAEINF-B-------0--")


                Dim poSSet As SelectionSet
                ' FuncReplaceAtt serves as the filter pattern of the TEXT selection here, not as
                ' an attribute name.
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "TEXT", AddFuncItem.FuncReplaceAtt, addMsg:=True)
                Dim entColl As DBObjectCollection
                entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)
                For Each ResultObj As RKVBase.RKVResultObj In ObjectsBaseDest
                    If TypeOf ResultObj Is RKVBase.RKVResultArea Then
                        Dim findTextobj1 As Teigha.DatabaseServices.DBText = Nothing
                        Dim findTextobj2 As Teigha.DatabaseServices.DBText = Nothing

                        For Each R1 As Teigha.DatabaseServices.DBText In entColl
                            ' When several texts of the same kind lie inside one area, the last
                            ' one in selection order wins.
                            If Not ResultObj.hasErrors AndAlso ResultObj.isInsidePolygon(R1.Position, Tolerance) Then
                                If R1.TextString.Contains("-") Then
                                    findTextobj1 = R1
                                Else
                                    findTextobj2 = R1
                                End If
                            End If
                        Next

                        If Not findTextobj1 Is Nothing Then

                            Dim importpath As New System.IO.DirectoryInfo(My.Application.Info.DirectoryPath)


                            Dim Pathname As String = System.IO.Path.Combine(importpath.Parent.Parent.FullName, "Symbols\RKV\OENorm_6241\AR_RA_RAUMBLOCK.dwg")
                            ' The new block takes the name text's position and rotation, so the
                            ' "-" text decides where the block goes.
                            Dim NewBlock As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct:=trAct, modelSpace:=modelSpace, symbolDWG:=Pathname, pnt:=findTextobj1.Position, layerId:=layId, scale:=New Scale3d(1, 1, 1), dRotation:=findTextobj1.Rotation, checkExisting:=True, MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.NotSet)
                            Dim BlkRef As BlockReference = trAct.GetObject(NewBlock, OpenMode.ForWrite)

                            For Each Att As ObjectId In BlkRef.AttributeCollection
                                Dim TextRef As Teigha.DatabaseServices.AttributeReference = trAct.GetObject(Att, OpenMode.ForWrite)
                                TextRef.TextString = ""
                            Next
                            ' Example: texts "1.03 - Büro" and "24,5 m²" inside one area give
                            ' RAUM_BEZEICHNUNG "1.03 - Büro" and RAUM_FLAECHE "24,5 m²".
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_BEZEICHNUNG", findTextobj1.TextString)
                            If Not findTextobj2 Is Nothing Then
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, BlkRef.AttributeCollection, "RAUM_FLAECHE", findTextobj2.TextString)
                            End If
                        End If

                    End If
                Next

                trAct.Commit()

                bRet = True


            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If
        Return bRet

    End Function
    ''' <summary>
    ''' Joins lines and arcs on layers named "F_*" into polylines on layer ARRARAID-G-------0--, and
    ''' erases the joined source curves. On each such layer, one chain is built at a time: the first
    ''' curve starts it, and any curve whose end touches either chain end is added to it, reversed
    ''' when needed, until none fits. A chain with more than two points becomes a polyline. The
    ''' first chain with two points or fewer ends work on that layer. The passed document is
    ''' replaced by the active one.
    ''' </summary>
    Public Shared Function SOLVALIXRaumPoly(ByVal AcadDoc As Document) As Boolean
        Dim trAct As Transaction = Nothing
        Dim DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Try
            AcadDoc = Application.DocumentManager.MdiActiveDocument
            trAct = AcadDoc.Database.TransactionManager.StartTransaction()
            DocLock = AcadDoc.LockDocument
            Dim LayID As ObjectId
            ' Two layers are created; only the first receives the new polylines.
            LayID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct:=trAct, Database:=AcadDoc.Database, LayerName:="ARRARAID-G-------0--")
            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct:=trAct, Database:=AcadDoc.Database, LayerName:="ARRAEINF-B-------0--")
            Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct:=trAct, Database:=AcadDoc.Database, openOpt:=OpenMode.ForWrite)
            Dim lt As LayerTable = trAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite)
            For Each layerRecId As ObjectId In lt
                Dim ltr As LayerTableRecord = trAct.GetObject(layerRecId, OpenMode.ForRead)

                ' VB Like on the upper-cased name: "F_WAND" and "f_x" match, "XF_1" does not.
                If ltr.Name.ToUpper Like "F_*" Then
                    Dim poSSet As SelectionSet

                    poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, ltr.Name, True)
                    If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then

                        If poSSet.Count > 0 Then
                            ' The entities are opened for write because joined curves are erased.
                            Dim entcoll As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet:=poSSet, trAct:=trAct, openMode:=OpenMode.ForWrite)
                            Dim go As Boolean = True
                            While go
                                Dim pnts As New Point3dCollection
                                Dim attached As Boolean = True
                                While attached
                                    attached = False
                                    For Each ent As Entity In entcoll
                                        Dim plpnts As New Point3dCollection

                                        If TypeOf ent Is Curve Then
                                            Dim crv As Teigha.DatabaseServices.Curve = ent
                                            ' Arcs are broken into points with the given segment
                                            ' values. A Line is replaced by just its two end
                                            ' points.
                                            plpnts = TORTERIO.TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(crv, 0.01, 0.01)
                                            If TypeOf ent Is Teigha.DatabaseServices.Line Then
                                                plpnts = New Point3dCollection
                                                plpnts.Add(DirectCast(ent, Teigha.DatabaseServices.Line).StartPoint)
                                                plpnts.Add(DirectCast(ent, Teigha.DatabaseServices.Line).EndPoint)
                                            End If
                                            If pnts.Count = 0 Then
                                                For Each pnt As Point3d In plpnts
                                                    pnts.Add(pnt)
                                                Next
                                                attached = True
                                            ElseIf TORTERIO.mmath.CmpPoint(pnts(pnts.Count - 1), plpnts(0)) Then
                                                For Each pnt As Point3d In plpnts
                                                    pnts.Add(pnt)
                                                Next
                                                attached = True
                                            ElseIf TORTERIO.mmath.CmpPoint(pnts(pnts.Count - 1), (plpnts(plpnts.Count - 1))) Then
                                                For i As Integer = plpnts.Count - 1 To 0 Step -1
                                                    pnts.Add(plpnts(i))
                                                Next
                                                attached = True
                                            ElseIf TORTERIO.mmath.CmpPoint(pnts(0), plpnts(plpnts.Count - 1)) Then
                                                For i As Integer = plpnts.Count - 1 To 0 Step -1
                                                    pnts.Insert(0, plpnts(i))
                                                Next
                                                attached = True
                                            ElseIf TORTERIO.mmath.CmpPoint(pnts(0), (plpnts(0))) Then
                                                For i As Integer = 0 To plpnts.Count - 1
                                                    pnts.Insert(0, plpnts(i))
                                                Next
                                                attached = True

                                            End If
                                        End If
                                        ' After a curve joins, it leaves the collection and is
                                        ' erased. The scan then restarts from the first remaining
                                        ' entity, because the collection has changed.
                                        If attached Then
                                            entcoll.Remove(ent)
                                            ent.Erase()
                                            Exit For
                                        End If
                                    Next

                                End While

                                ' The new polyline is not set Closed, and a ring whose ends meet
                                ' keeps its first point repeated at the end.
                                If pnts.Count > 2 Then
                                    Dim pol As New Teigha.DatabaseServices.Polyline
                                    For i As Integer = 0 To pnts.Count - 1
                                        pol.AddVertexAt(i, New Point2d(pnts(i).X, pnts(i).Y), 0.0, 0.0, 0.0)
                                    Next
                                    pol.LayerId = LayID
                                    modelSpace.AppendEntity(pol)
                                    trAct.AddNewlyCreatedDBObject(pol, True)
                                Else
                                    ' A lone line, or no joinable curve left, yields at most two
                                    ' points and ends the loop. Entities still in entcoll are left
                                    ' untouched.
                                    go = False
                                End If
                            End While
                        End If
                    End If

                End If
            Next
            ' One commit covers all layers. An exception anywhere disposes the transaction without
            ' commit, so no curve is erased.
            trAct.Commit()
            trAct.Dispose()
            DocLock.Dispose()
            Return True
        Catch ex As Exception

            trAct.Dispose()
            If DocLock IsNot Nothing Then DocLock.Dispose()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Assigns floor IDs to AR_FM_GESCHOSS blocks from T_OEBBDW_RKVMAP, and creates new IDs in that
    ''' table where none exist. The drawing file name is split at "_" into a prefix, used for new
    ''' IDs, and a suffix, appended to every written ID. Table updates run immediately through
    ''' RunNonQuery and are not undone if the drawing transaction later fails.
    ''' </summary>
    Private Shared Function SOLVALIXGeschID(ByVal doc As Document) As Boolean
        Dim trAct As Transaction = Nothing
        Dim DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Try
            doc = Application.DocumentManager.MdiActiveDocument
            trAct = doc.Database.TransactionManager.StartTransaction()
            DocLock = doc.LockDocument
            Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct:=trAct, Database:=doc.Database, openOpt:=OpenMode.ForWrite)

            Dim poSSet As SelectionSet
            poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "AR_FM_GESCHOSS", "ARFMGEID-B-------4--", True)
            Dim entColl As DBObjectCollection
            entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(poSSet, trAct, OpenMode.ForWrite)

            Dim count As Integer = 1
            Dim LayerNM As String = "__TORTERIO_FEHLERMARK"
            ' The marker layer ID comes from createLayer, and everything already on that layer is
            ' erased, so only markers from this run remain.
            Dim errlay As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(trAct, doc.Database, LayerNM, 1, -1, 100, "", True, True, 0)
            Dim SS As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(doc.Editor, LayerNM, True)
            Dim coll As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(SS, trAct, OpenMode.ForWrite)
            If Not coll Is Nothing AndAlso coll.Count > 0 Then
                For Each ent As Entity In coll
                    ent.Erase()
                Next
            End If

            Dim Filename As String = System.IO.Path.GetFileNameWithoutExtension(doc.Name).Split("_".ToCharArray)(1)
            Dim Data As DataTable
            ' The next counter comes from the highest RKV_ID starting with the file prefix,
            ' compared as text in descending order. That ID is cut at "-", and its second part
            ' plus one is used. Example: file "P12_EG.dwg" and highest "P12-007" give count 8;
            ' with no row, count stays 1.
            Data = RKVConfigDb.RunQuery("SELECT RKV_ID from T_OEBBDW_RKVMAP where RKV_ID Like '" & SqlText(System.IO.Path.GetFileNameWithoutExtension(doc.Name).Split("_".ToCharArray)(0)) & "%' ORDER by RKV_ID DESC", True)
            If Not Data Is Nothing AndAlso Data.Rows.Count > 0 Then
                count = CInt(Data.Rows(0)(0).ToString.Split("-".ToCharArray)(1))
                count = count + 1
            End If
            For Each bRef As BlockReference In entColl
                Try
                    Dim DestReference As String
                    Dim NewSDID As String
                    Dim NewIDBlock As String
                    DestReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, bRef.AttributeCollection, "A_BGF")
                    ' Every "EG" is removed from A_BGF, wherever it occurs, and the trimmed value
                    ' is written back before the lookup, so "EG 0001" becomes "0001".
                    DestReference = DestReference.Replace("EG", "").Trim
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "A_BGF", DestReference)
                    Data = RKVConfigDb.RunQuery("SELECT RKV_ID from T_OEBBDW_RKVMAP where IFLOT_TPLNR='" & SqlText(DestReference) & "'", True)
                    ' A reference missing from the table gets a message box and a radius-5 circle
                    ' on the marker layer; GESCHOSS_ID is left untouched.
                    If Data Is Nothing OrElse Data.Rows.Count = 0 Then
                        MsgBox("Nicht gefunden " & DestReference)
                        Dim c As New Circle(center:=bRef.Position, normal:=New Vector3d(0, 0, 1), radius:=5)
                        c.LayerId = errlay
                        modelSpace.AppendEntity(c)
                        trAct.AddNewlyCreatedDBObject(c, True)
                    Else
                        ' One row with a non-empty RKV_ID: "P12-003" with suffix "EG" becomes
                        ' "P12-003_EG", and the replacement below turns it into "P12-003-EG".
                        If Not Data Is Nothing AndAlso Data.Rows.Count = 1 AndAlso Not IsDBNull(Data.Rows(0)(0)) AndAlso CStr(Data.Rows(0)(0)) <> String.Empty Then

                            NewSDID = CStr(Data.Rows(0)(0))
                            NewIDBlock = NewSDID & "_" & Filename

                        Else
                            ' Several rows or an empty value: a new ID is built from the prefix
                            ' and the three-digit counter. "P12_008" turns into "P12-008", is
                            ' stored for this reference in the table, and the counter moves on.
                            NewSDID = System.IO.Path.GetFileNameWithoutExtension(doc.Name).Split("_".ToCharArray)(0) & "_" & count.ToString("000")
                            NewSDID = NewSDID.Replace("_", "-")
                            NewIDBlock = NewSDID & "-" & System.IO.Path.GetFileNameWithoutExtension(doc.Name).Split("_".ToCharArray)(1)


                            ' Every row whose IFLOT_TPLNR equals the reference receives the same
                            ' new RKV_ID.
                            Dim q As String = "UPDATE T_OEBBDW_RKVMAP SET RKV_ID='" & SqlText(NewSDID) & "' where IFLOT_TPLNR='" & SqlText(DestReference) & "'"
                            RKVConfigDb.RunNonQuery(q, True)
                            count = count + 1
                        End If
                        NewIDBlock = NewIDBlock.Replace("_", "-")
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, bRef.AttributeCollection, "GESCHOSS_ID", NewIDBlock)
                    End If
                Catch ex As Exception
                End Try
            Next
            ' Only the drawing changes depend on this commit; the table updates above are already
            ' done.
            trAct.Commit()
            trAct.Dispose()
            DocLock.Dispose()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            trAct.Dispose()
            DocLock.Dispose()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts a block into model space for every viewport found in any layout. The block is sized
    ''' and rotated to match the model area the viewport shows, and the layout name is written into
    ''' its FuncReplaceAtt attribute. The block file is Destinationblock, relative to the parent of
    ''' the application folder, placed on Destinationlayer, which is set not to plot. A missing file
    ''' queues one message per viewport, but the run still commits and returns True.
    ''' </summary>
    Private Shared Function AddFunc_GEN_AF_Blocks(ByRef AcadDoc As Document, ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim retval As Boolean
        Dim trAct As Transaction = Nothing

        Try


            trAct = AcadDoc.TransactionManager.StartTransaction()

            Dim count As Integer = 0


            Dim ResultOK As Boolean = True

            If ResultOK Then

                Dim layouts As DBDictionary = CType(trAct.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                For Each singleDbEntry As DBDictionaryEntry In layouts


                    Dim layoutOb As Layout = CType(trAct.GetObject(singleDbEntry.m_value, OpenMode.ForRead), Layout)
                    Dim btr As BlockTableRecord = trAct.GetObject(layoutOb.BlockTableRecordId, OpenMode.ForRead)

                    ' Every entity of the layout's block is opened, but only viewports are used.
                    For Each objId As ObjectId In btr
                        Dim Ent As Entity = trAct.GetObject(objId, OpenMode.ForRead)
                        If TypeOf Ent Is Teigha.DatabaseServices.Viewport Then

                            Dim vp As Teigha.DatabaseServices.Viewport = DirectCast(Ent, Teigha.DatabaseServices.Viewport)
                            Dim importpath As String = System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath)


                            Dim Pathname As String = System.IO.Path.Combine(importpath, AddFuncItem.Destinationblock)
                            If System.IO.File.Exists(Pathname) Then
                                Dim layId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct:=trAct, Database:=AcadDoc.Database, LayerName:=AddFuncItem.Destinationlayer)
                                ' The layer is switched off for plotting each time a block is
                                ' placed.
                                Dim AttLayer As LayerTableRecord = trAct.GetObject(layId, OpenMode.ForWrite)
                                AttLayer.IsPlottable = False
                                ' The scale maps the viewport to model units: X is the paper width
                                ' times view height per paper height, and Y is the view height.
                                ' Example: Width 200, Height 100 and ViewHeight 50 give 100 by 50,
                                ' so a block drawn as a 1-by-1 square covers the viewed model
                                ' area.
                                Dim actualScale As New Scale3d(vp.Width * (vp.ViewHeight / vp.Height), vp.ViewHeight, 1)
                                ' The block centre goes to the view centre with Z set to 0, and
                                ' the block is rotated by the viewport's twist angle.
                                Dim midPnt As New Point3d(vp.ViewCenter.X, vp.ViewCenter.Y, 0)

                                Dim NewBlock As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct:=trAct, modelSpace:=modelSpace, symbolDWG:=Pathname, pnt:=midPnt, layerId:=layId, scale:=actualScale, dRotation:=vp.TwistAngle, checkExisting:=True, MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.NotSet)
                                Dim BlkRef As BlockReference = trAct.GetObject(NewBlock, OpenMode.ForWrite)
                                Dim BLRaumBez As Teigha.DatabaseServices.AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct:=trAct, att:=BlkRef.AttributeCollection, tagName:=AddFuncItem.FuncReplaceAtt)
                                ' The layout name becomes the text, and the text height and width
                                ' factor are set to 1 after insertion.
                                BLRaumBez.TextString = layoutOb.LayoutName
                                BLRaumBez.WidthFactor = 1
                                BLRaumBez.Height = 1
                                count = count + 1

                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Block wurde nicht gefunden(" & Pathname & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_GEN_AF_Blocks")

                            End If
                        End If
                    Next

                Next

            End If

            ' The count covers inserted blocks across all layouts.
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & count.ToString & " Attribute aktualisiert", clearEditor:=True)
            trAct.Commit()

            retval = True

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei AF blöcke generieren", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_GEN_AF_Blocks", Exc:=ex)
            retval = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Numbers workplace blocks per room. Blocks with an empty FuncReplaceAtt attribute get
    ''' "&lt;room key&gt;-APnnn", where the room key is the first 18 characters of ZU_RAUM_ID and
    ''' nnn continues after the highest number already present for that room. The first loop
    ''' collects those highest numbers, and the second assigns new ones. Both loops open the block
    ''' behind each result object's pOrigEntID.
    ''' </summary>
    Private Shared Function AddFunc_SETAPNR_BY_ZUNR(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim retval As Boolean
        Dim trAct As Transaction = Nothing

        Try

            trAct = AcadDoc.TransactionManager.StartTransaction()

            Dim count As Integer = 0

            Dim lastNumericalID As Integer
            Dim ResultOK As Boolean = True
            Dim RaumNR As New Dictionary(Of String, Integer) ' Ist die letzte Nummer die Vergeben wurde !

            If ResultOK Then


                For Each Bloc As RKVBase.RKVResultObj In ObjectsDest
                    Dim blk As BlockReference = trAct.GetObject(Bloc.pOrigEntID, OpenMode.ForWrite)
                    Dim blockZURAUMID As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, "ZU_RAUM_ID")
                    Dim numid As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, AddFuncItem.FuncReplaceAtt)
                    ' Existing IDs are read from character 21 onwards, which is right after an
                    ' 18-character room key and "-AP". IDs of 21 characters or fewer are ignored.
                    ' A ZU_RAUM_ID shorter than 18 characters, or a non-numeric tail, throws, and
                    ' the run ends uncommitted.
                    If numid <> String.Empty AndAlso numid.Length > 21 Then
                        numid = numid.Substring(21)
                        blockZURAUMID = blockZURAUMID.Substring(0, 18)
                        lastNumericalID = 1
                        If RaumNR.ContainsKey(blockZURAUMID) Then
                            lastNumericalID = RaumNR(blockZURAUMID)
                            ' Keeps the largest number per room: IDs ending "AP001" and "AP004"
                            ' leave 4.
                            If Not CInt(numid) < RaumNR(blockZURAUMID) Then
                                RaumNR.Remove(blockZURAUMID)
                                RaumNR.Add(blockZURAUMID, CInt(numid))
                            End If
                        Else
                            RaumNR.Add(blockZURAUMID, CInt(numid))
                        End If

                    End If


                Next
                For Each Bloc As RKVBase.RKVResultObj In ObjectsDest
                    Dim blk As BlockReference = trAct.GetObject(Bloc.pOrigEntID, OpenMode.ForWrite)
                    Dim blockZURAUMID As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, "ZU_RAUM_ID")
                    ' Only blocks still lacking an ID and having a ZU_RAUM_ID are numbered. With a
                    ' stored maximum of 4, two such blocks in the same room get AP005 and AP006; a
                    ' room with no existing ID starts at AP001.
                    If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, AddFuncItem.FuncReplaceAtt) = String.Empty And blockZURAUMID <> String.Empty Then
                        blockZURAUMID = blockZURAUMID.Substring(0, 18)
                        Dim NextID As Integer
                        NextID = 1
                        If RaumNR.ContainsKey(blockZURAUMID) Then
                            NextID = RaumNR(blockZURAUMID) + 1
                            RaumNR.Remove(blockZURAUMID)
                        End If
                        Dim AP As String
                        ' The format "000" pads to three digits; numbers of 1000 and above simply
                        ' get longer.
                        AP = blockZURAUMID & "-AP" & NextID.ToString("000")
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, blk.AttributeCollection, AddFuncItem.FuncReplaceAtt, AP)
                        RaumNR.Add(blockZURAUMID, NextID)
                        count = count + 1
                    End If

                Next
            End If
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)
            trAct.Commit()

            retval = True

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei AP ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_SETAPNR_BY_ZUNR", Exc:=ex)
            retval = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Builds workplace IDs from ZU_RAUM_ID and an existing number attribute. FuncReplaceAtt names
    ''' both attributes as "NumberAtt;IdAtt". Without ";" the second part is missing, the call
    ''' throws, and the run ends False and uncommitted. Every block with a non-empty number has its
    ''' ID attribute overwritten.
    ''' </summary>
    Private Shared Function AddFunc_SETAPNR_BY_ZUNR_and_APNr(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim retval As Boolean
        Dim trAct As Transaction = Nothing

        Try

            trAct = AcadDoc.TransactionManager.StartTransaction()

            Dim count As Integer = 0

            Dim ResultOK As Boolean = True
            Dim APNrAtt As String = AddFuncItem.FuncReplaceAtt.Split(";")(0)
            Dim APIDAtr As String = AddFuncItem.FuncReplaceAtt.Split(";")(1)
            If ResultOK Then

                For Each Bloc As RKVBase.RKVResultObj In ObjectsDest
                    Dim blk As BlockReference = trAct.GetObject(Bloc.pOrigEntID, OpenMode.ForWrite)
                    Dim blockZURAUMID As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, "ZU_RAUM_ID")
                    Dim numid As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blk.AttributeCollection, APNrAtt)
                    If numid <> String.Empty Then
                        ' Example: ZU_RAUM_ID "R1" and number "003" give "R1-AP003". The number is
                        ' used as typed, without padding.
                        blockZURAUMID = blockZURAUMID & "-AP" & numid

                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, blk.AttributeCollection, APIDAtr, blockZURAUMID)
                        count = count + 1
                    End If


                Next
            End If
            ' The count covers blocks written, including ones whose ID did not change.
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)
            trAct.Commit()

            retval = True

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei AP ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_SETAPNR_BY_ZUNR", Exc:=ex)
            retval = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Derives door-plate numbers from RAUM_ID of the first label of each destination area and
    ''' writes them into TUERSCHILDNUMMER where it is still empty. Prefix and separator are asked on
    ''' the command line: an empty answer reuses the stored setting, and a new answer replaces it.
    ''' The settings are saved in every case. If either prompt is cancelled, nothing is written, yet
    ''' the handler still returns True when ObjectsDest has entries.
    ''' </summary>
    Private Shared Function AddFunc_SETTUERSCHILDIDBYID(ByRef AcadDoc As Document, ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal numerical As Boolean, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True
        Dim editOk As Boolean = True

        Dim ret3 As Bricscad.EditorInput.PromptResult
        ret3 = AcadDoc.Editor.GetString("Gewünschten Präfix eingeben <" & My.Settings.addFunc_TurschID_Praef & ">")
        Dim Praef As String = ""
        Dim Trenn As String = ""

        If ret3.Status = Bricscad.EditorInput.PromptStatus.OK Then
            If ret3.StringResult = String.Empty Then
                Praef = My.Settings.addFunc_TurschID_Praef
            Else
                Praef = ret3.StringResult
                My.Settings.addFunc_TurschID_Praef = Praef
            End If
        Else
            editOk = False
        End If

        ' The separator prompt appears even when the prefix prompt was cancelled.
        ret3 = AcadDoc.Editor.GetString("Gewünschtes Trennzeichen eingeben <" & My.Settings.addFunc_TurschID_Trenn & ">")
        If ret3.Status = Bricscad.EditorInput.PromptStatus.OK Then
            If ret3.StringResult = String.Empty Then
                Trenn = My.Settings.addFunc_TurschID_Trenn
            Else
                Trenn = ret3.StringResult
                My.Settings.addFunc_TurschID_Trenn = Trenn
            End If
        Else
            editOk = False
        End If

        My.Settings.Save()

        If bRet Then
            bRet = (Not ObjectsDest Is Nothing AndAlso ObjectsDest.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Zielobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
            End If
        End If


        If bRet And editOk Then


            Dim trAct As Transaction = Nothing


            Try


                trAct = AcadDoc.TransactionManager.StartTransaction()

                Dim count As Integer = 0

                For Each DestOBJ As RKVBase.RKVResultObj In ObjectsDest
                    If DestOBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then


                        Dim zubaseID As String = ""
                        ' The first label's original entity is opened as a block for write, since
                        ' TUERSCHILDNUMMER is set on that same block.
                        Dim blktur As BlockReference = trAct.GetObject(DirectCast(DestOBJ, RKVBase.RKVResultArea).Labels(0).pOrigEntID, OpenMode.ForWrite)

                        zubaseID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blktur.AttributeCollection, "RAUM_ID")
                        If zubaseID <> String.Empty Then

                            ' RAUM_ID is split at "-". At least five parts are needed, and the
                            ' fifth part follows the prefix.
                            Dim ae() As String = zubaseID.Split("-".ToCharArray)
                            Dim newID As String
                            If Not ae.Length < 5 Then



                                newID = Praef & ae(4)
                                ' A suffix is added only with exactly six parts and a non-blank
                                ' sixth part. Example: "A-B-C-D-012-2" with prefix "T" and
                                ' separator "." gives "T012.2" in numeric mode and "T012.B" in
                                ' letter mode, because 2 maps to the second character after "@".
                                ' With seven parts, no suffix is added.
                                If ae.Length = 6 Then
                                    If ae(5).Trim <> String.Empty Then
                                        newID = newID & Trenn
                                        If numerical Then
                                            newID = newID & ae(5)
                                        Else
                                            ' A non-numeric sixth part makes CInt throw, which
                                            ' ends the whole run uncommitted.
                                            newID = newID & Chr(AscW("@") + CInt(ae(5)))
                                        End If
                                    End If
                                End If

                                ' Existing door-plate numbers are never overwritten.
                                If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(trAct, blktur.AttributeCollection, "TUERSCHILDNUMMER").Trim = String.Empty Then
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, blktur.AttributeCollection, "TUERSCHILDNUMMER", newID)
                                    count = count + 1
                                End If

                            End If
                        End If

                    End If
                Next
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Blöcke aktualisiert", clearEditor:=True)

                trAct.Commit()

                bRet = True

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Berechnung von IDs", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcIDs", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try

        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Numbers destination labels and point blocks that lie inside base areas and have no ID yet,
    ''' as "&lt;base ID&gt;-&lt;TypChar&gt;&lt;nnn&gt;". The first pass finds the highest number
    ''' already used by destination objects in any base area. The second pass, per base area, raises
    ''' that maximum from labels with "-" in their ID, then gives each unnumbered object inside the
    ''' next number. Transactions for the document and for each xref met are gathered in DicTrActs,
    ''' committed together at the end, and all disposed in the Finally.
    ''' </summary>
    Private Shared Function AddFunc_CalcFromBaseIDs(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal TypChar As String, ByRef AttTransColl As Microsoft.VisualBasic.Collection, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean

        Dim bRet As Boolean = True

        ' Only the part after ";" is TypChar, so "NR;X" gives "X". With several ";", only the
        ' second part is kept.
        If TypChar.Contains(";") Then
            TypChar = TypChar.Split(";")(1)
        End If

        If bRet Then
            ' Both lists must be non-empty; each missing list queues its own message and skips all
            ' work.
            bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Basisobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
            End If
        End If

        If bRet Then
            bRet = (Not ObjectsDest Is Nothing AndAlso ObjectsDest.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Zielobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
            End If
        End If

        If bRet Then


            Dim trAct As Transaction = Nothing
            ' Maps each database to the transaction used for it, starting with the document's own,
            ' so each database touched is committed once in the final loop.
            Dim DicTrActs As New Dictionary(Of Teigha.DatabaseServices.Database, Teigha.DatabaseServices.Transaction)

            Try
                trAct = AcadDoc.TransactionManager.StartTransaction()
                DicTrActs.Add(AcadDoc.Database, trAct)


                Dim count As Integer = 0

                'aus bestehenden nummern suchen
                For Each BaseOBJ As RKVBase.RKVResultObj In ObjectsBase

                    If BaseOBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then

                        If BaseOBJ.IDisOK Then

                            Dim BaseIDStr As String = BaseOBJ.pIDResultValue
                            Dim BaseIDArea As RKVBase.RKVResultArea = DirectCast(BaseOBJ, RKVBase.RKVResultArea)
                            ' The outline is only checked for Nothing here; the inside tests below
                            ' use the area result itself.
                            Dim BaseObjPoly As Teigha.DatabaseServices.Polyline = BaseIDArea.getRkvPoly(trAct, OpenMode.ForRead)

                            Try

                                If Not BaseObjPoly Is Nothing Then
                                    For Each DestOBJ As RKVBase.RKVResultObj In ObjectsDest
                                        ' AndAlso binds tighter than OrElse, so the non-blank
                                        ' IDValue test belongs to the label branch only. Point
                                        ' results inside the area are read even when their IDValue
                                        ' is blank.
                                        If (Not DestOBJ.IDValue Is Nothing AndAlso DestOBJ.IDValue.Trim <> "") AndAlso DestOBJ.GetType.Equals(GetType(RKVBase.RKVResultLabel)) AndAlso DirectCast(DestOBJ, RKVBase.RKVResultLabel).isInsidePolygon(DirectCast(BaseOBJ, RKVBase.RKVResultArea), RkvSettings.RKVImport_Tolerance, RkvSettings.RKVImport_Hatch2OutlineSegDist, RkvSettings.RKVImport_RayNumberOfPasses, RkvSettings.RKVImport_RayNumberOfAllowedFails) OrElse
                                           DestOBJ.GetType.Equals(GetType(RKVBase.RKVResultPoint)) AndAlso DirectCast(DestOBJ, RKVBase.RKVResultPoint).isInsidePolygon(DirectCast(BaseOBJ, RKVBase.RKVResultArea), RkvSettings.RKVImport_Tolerance, RkvSettings.RKVImport_Hatch2OutlineSegDist, RkvSettings.RKVImport_RayNumberOfPasses, RkvSettings.RKVImport_RayNumberOfAllowedFails) Then

                                            ' Example: "B01-T007" gives the last part "T007";
                                            ' removing TypChar "T" leaves "007", and Val gives 7.
                                            ' If TypChar is not found, Val stops at the first
                                            ' letter and yields 0, so that ID does not raise the
                                            ' counter.
                                            Dim ID() As String = DestOBJ.pIDResultValue.Split("-")
                                            Dim tmp As String = ID(ID.Count - 1)
                                            tmp = tmp.Replace(TypChar, "")
                                            ' The maximum spans all base areas: IDs "B01-T003" and
                                            ' "B02-T007" leave 7, and the next new ID in either
                                            ' area uses 8.
                                            If Val(tmp) > count Then
                                                count = Val(tmp)
                                            End If
                                        End If
                                    Next
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & BaseIDArea.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
                                End If
                            Catch ex As Exception

                            End Try
                        Else
                            ' A base area without a complete ID is reported and skipped; the other
                            ' areas continue.
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Basisgewerk hat unvollständige ID-Vergabe", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
                        End If
                    End If
                Next

                Dim count2 As Integer = 0
                ' Second pass over the base objects; the loop variable is named DestOBJ but holds
                ' base results. Xref base objects register their transaction in DicTrActs.
                For Each DestOBJ As RKVBase.RKVResultObj In ObjectsBase
                    Dim TrAct2 As Teigha.DatabaseServices.Transaction = trAct
                    If DestOBJ.pIsFromXRef Then
                        Dim db As Teigha.DatabaseServices.Database = RKVConfigDb.GetXrefDb(DestOBJ.XRefDwgName, DestOBJ.XRefHandle)
                        TrAct2 = RKVConfigDb.GetXrefTrAct(DestOBJ.XRefDwgName, DestOBJ.XRefHandle)

                        If Not DicTrActs.ContainsKey(db) Then
                            DicTrActs.Add(db, TrAct2)
                        End If
                    End If

                    If DestOBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then

                        If DestOBJ.IDisOK Then

                            Dim BaseIDStr As String = DestOBJ.pIDResultValue
                            Dim BaseIDArea As RKVBase.RKVResultArea = DirectCast(DestOBJ, RKVBase.RKVResultArea)
                            Dim BaseObjPoly As Teigha.DatabaseServices.Polyline = BaseIDArea.getRkvPoly(trAct, OpenMode.ForRead)

                            Try

                                If Not BaseObjPoly Is Nothing Then
                                    For Each DestOBJ1 As RKVBase.RKVResultObj In ObjectsDest
                                        ' This rescan looks only at labels, and only at IDs that
                                        ' contain "-".
                                        If (Not DestOBJ1.IDValue Is Nothing AndAlso DestOBJ1.IDValue.Trim <> "") AndAlso DestOBJ1.GetType.Equals(GetType(RKVBase.RKVResultLabel)) AndAlso DirectCast(DestOBJ1, RKVBase.RKVResultLabel).isInsidePolygon(DirectCast(DestOBJ, RKVBase.RKVResultArea), RkvSettings.RKVImport_Tolerance, RkvSettings.RKVImport_Hatch2OutlineSegDist, RkvSettings.RKVImport_RayNumberOfPasses, RkvSettings.RKVImport_RayNumberOfAllowedFails) Then

                                            If DestOBJ1.pIDResultValue.Contains("-") Then
                                                Dim tmp As String
                                                tmp = DestOBJ1.pIDResultValue.Substring(DestOBJ1.pIDResultValue.LastIndexOf("-") + 1)

                                                Dim sTypChar As String = TypChar
                                                ' If TypChar contains "-", only its last part is
                                                ' stripped. "000-N" becomes "N", so "N005" yields 5.
                                                ' "000-P00-" becomes empty, nothing is stripped, and
                                                ' "B01-000-P00-007" yields 7.
                                                If sTypChar.Contains("-") Then
                                                    sTypChar = sTypChar.Substring(sTypChar.LastIndexOf("-") + 1)
                                                End If

                                                If sTypChar <> String.Empty Then
                                                    tmp = tmp.Replace(sTypChar, "")
                                                End If
                                                If Val(tmp) > count Then
                                                    count = Val(tmp)
                                                End If
                                            End If
                                        End If
                                    Next
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & BaseIDArea.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
                                End If
                            Catch ex As Exception

                            End Try
                            ' count holds the highest number seen or given so far; the next ID
                            ' takes count + 1, so numbering never restarts at 1 and leaves no gap.
                            'nummer hinzufügen bei OK Objekten in Destlayer die inInneren sind von Baseobjekte
                            Try

                                If Not BaseObjPoly Is Nothing Then
                                    For Each Dest1OBJ As RKVBase.RKVResultObj In ObjectsDest
                                        ' Each destination object uses its own xref's transaction
                                        ' when it comes from an xref, and otherwise the
                                        ' transaction of the current base object.
                                        Dim TrAct3 As Transaction = TrAct2
                                        If Dest1OBJ.pIsFromXRef Then
                                            Dim db As Teigha.DatabaseServices.Database = RKVConfigDb.GetXrefDb(Dest1OBJ.XRefDwgName, Dest1OBJ.XRefHandle)
                                            TrAct3 = RKVConfigDb.GetXrefTrAct(Dest1OBJ.XRefDwgName, Dest1OBJ.XRefHandle)
                                            If Not DicTrActs.ContainsKey(db) Then
                                                DicTrActs.Add(db, TrAct3)
                                            End If
                                        End If


                                        ' Only labels and points with an empty IDValue receive a
                                        ' new ID; objects that already have one are left as they
                                        ' are.
                                        If Dest1OBJ.IDValue = String.Empty AndAlso (Dest1OBJ.GetType.Equals(GetType(RKVBase.RKVResultLabel)) OrElse Dest1OBJ.GetType.Equals(GetType(RKVBase.RKVResultPoint))) Then
                                            Dim PntDest1 As Point3d
                                            If Dest1OBJ.GetType.Equals(GetType(RKVBase.RKVResultPoint)) Then
                                                PntDest1 = DirectCast(Dest1OBJ, RKVBase.RKVResultPoint).Point
                                            ElseIf TypeOf Dest1OBJ Is RKVBase.RKVResultLabel Then
                                                PntDest1 = DirectCast(Dest1OBJ, RKVBase.RKVResultLabel).Point
                                            End If

                                            ' The inside test uses the point of the label or point
                                            ' result, with the import tolerance and ray-casting
                                            ' settings.
                                            If RKVBase.RKVResultObj.isInsidePolygon(DirectCast(DestOBJ, RKVBase.RKVResultArea), PntDest1, RkvSettings.RKVImport_Tolerance, RkvSettings.RKVImport_Hatch2OutlineSegDist, RkvSettings.RKVImport_RayNumberOfPasses, RkvSettings.RKVImport_RayNumberOfAllowedFails) Then
                                                ' Base "B01", TypChar "T" and count 4 give
                                                ' "B01-T005". TypChar "000-" gives "B01-000-005".
                                                ' Format pads to three digits and simply grows past
                                                ' 999.
                                                Dim dNewID As String = BaseIDStr & "-" & TypChar & Format(count + 1, "000")
                                                If Dest1OBJ.GetType.Equals(GetType(RKVBase.RKVResultPoint)) Then
                                                    Dim BlkRef As BlockReference = TrAct3.GetObject(Dest1OBJ.pOrigEntID, OpenMode.ForWrite)
                                                    ' Point results are blocks; the ID goes into the
                                                    ' attribute named by the text before ";" in
                                                    ' FuncReplaceAtt.
                                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct3, BlkRef.AttributeCollection, AddFuncItem.FuncReplaceAtt.Split(";")(0), dNewID)
                                                    count = count + 1
                                                    count2 = count2 + 1
                                                ElseIf TypeOf Dest1OBJ Is RKVBase.RKVResultLabel Then
                                                    ' Labels are written through setIDValue with the
                                                    ' translation collection. The counters move only
                                                    ' when setIDValue reports success, so a failed write
                                                    ' does not use up a number.
                                                    If DirectCast(Dest1OBJ, RKVBase.RKVResultLabel).setIDValue(trAct:=TrAct3, ValueID:=dNewID, AttTransColl:=AttTransColl) Then
                                                        count = count + 1
                                                        count2 = count2 + 1
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Next
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & BaseIDArea.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
                                End If
                            Catch ex As Exception

                            End Try
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Basisgewerk hat unvollständige ID-Vergabe", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcFromBaseIDs")
                        End If
                    End If

                Next
                ' count2 counts only the IDs newly written in this run.
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count2.ToString & " Blöcke aktualisiert", clearEditor:=True)
                For Each dbTrAct As KeyValuePair(Of Teigha.DatabaseServices.Database, Teigha.DatabaseServices.Transaction) In DicTrActs
                    If Not dbTrAct.Value Is Nothing Then
                        dbTrAct.Value.Commit()
                    End If
                    ' With SaveXrefs on, every xref database other than the document's own is
                    ' saved to its own file, in its original format, after its transaction
                    ' commits.
                    If RkvSettings.RKVImport_SaveXrefs Then
                        If Not dbTrAct.Key Is Nothing AndAlso dbTrAct.Key IsNot AcadDoc.Database Then
                            dbTrAct.Key.SaveAs(dbTrAct.Key.Filename, dbTrAct.Key.OriginalFileVersion)
                        End If
                    End If

                Next

                bRet = True

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Berechnung von IDs", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcIDs", Exc:=ex)
                bRet = False
            Finally
                ' Disposes every collected transaction, including xref transactions obtained from
                ' RKVConfigDb. execAddFunc calls CloseAllXrefTrAct on those again after the
                ' handler returns.
                For Each val As Teigha.DatabaseServices.Transaction In DicTrActs.Values
                    If Not val Is Nothing Then
                        val.Dispose()
                        val = Nothing
                    End If
                Next
            End Try

        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Writes each base area's ID into the FuncReplaceAtt attribute of every block whose insertion
    ''' point lies inside the area. Each block is written once, by the first containing area in
    ''' ObjectsBase order. Blocks come from the whole drawing and, with SaveXrefs on, also from
    ''' every attached xref file, which is loaded through RKVGeomLib and registered in RKVConfigDb
    ''' with its handle and transform. Xref changes are committed and saved before the host
    ''' transaction commits.
    ''' </summary>
    Private Shared Function AddFunc_AreaIDToBlocks(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByVal Tolerance As Double, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then
            bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Basisobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
            End If

        End If

        If bRet Then
            Dim trAct As Transaction = Nothing


            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()
                Dim BRefColOnDifLayer As New Dictionary(Of String, Dictionary(Of String, Teigha.DatabaseServices.DBObjectCollection))
                Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trAct, AcadDoc.Database, OpenMode.ForWrite)

                Dim poSSet As SelectionSet
                ' All inserts in the drawing are selected; only those carrying the FuncReplaceAtt
                ' attribute are kept.
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*", addMsg:=True)

                Dim bRefColl As New Microsoft.VisualBasic.Collection

                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim ObjIdArr() As ObjectId = poSSet.GetObjectIds
                    For i As Integer = 0 To ObjIdArr.Length - 1
                        Dim ObjID As ObjectId = ObjIdArr(i)
                        If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                            Dim bRef As Teigha.DatabaseServices.BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(trAct:=trAct, AcadObjID:=ObjID, openMode:=Teigha.DatabaseServices.OpenMode.ForRead)
                            If Not bRef.AttributeCollection Is Nothing AndAlso bRef.AttributeCollection.Count > 0 Then
                                Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(trAct, ObjID, AddFuncItem.FuncReplaceAtt, OpenMode.ForRead)
                                If Not att Is Nothing Then
                                    bRefColl.Add(New BlockAndAttItem(bRef.Position, att.ObjectId))
                                End If
                            End If
                        End If
                    Next
                End If

                If RkvSettings.RKVImport_SaveXrefs Then
                    For Each BlockId As ObjectId In modelSpace
                        Dim ent As Teigha.DatabaseServices.Entity = trAct.GetObject(BlockId, OpenMode.ForRead)

                        If TypeOf ent Is Teigha.DatabaseServices.BlockReference Then


                            Dim bRef As Teigha.DatabaseServices.BlockReference = ent
                            Dim blkTableRec As Teigha.DatabaseServices.BlockTableRecord = trAct.GetObject(bRef.BlockTableRecord, OpenMode.ForRead)

                            ' Only xref blocks with a path are used. A path that does not exist as
                            ' given is taken relative to the folder of the current drawing.
                            If blkTableRec.IsFromExternalReference AndAlso blkTableRec.PathName.Length > 0 Then
                                Dim path As String = blkTableRec.PathName
                                If Not System.IO.File.Exists(path) Then
                                    path = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(AcadDoc.Name) & "\", path)
                                End If

                                ' The xref is registered with its insertion handle and transform
                                ' before loading, so the GetXrefConnection calls below can find
                                ' it.
                                RKVConfigDb.AddToXrefDbs(path, bRef.Handle.Value.ToString, bRef.BlockTransform)
                                ' The overlay flag is passed inverted as the last Boolean, and the
                                ' result replaces the dictionary from any earlier xref.
                                BRefColOnDifLayer = RKVGeomLib.LoadBlockswithAttFromFile(trAct, AcadDoc, path, "*", AddFuncItem.FuncReplaceAtt, bRef.BlockTransform, Not blkTableRec.IsFromOverlayReference, RKVConfigDb.GetXrefConnection(path, bRef.Handle.Value.ToString), bRef)
                                If BRefColOnDifLayer IsNot Nothing AndAlso BRefColOnDifLayer.Count > 0 Then

                                    For Each BlkLayers As KeyValuePair(Of String, Dictionary(Of String, Teigha.DatabaseServices.DBObjectCollection)) In BRefColOnDifLayer
                                        For Each BlkNames As KeyValuePair(Of String, Teigha.DatabaseServices.DBObjectCollection) In BlkLayers.Value
                                            For Each Bobj As Teigha.DatabaseServices.Entity In BlkNames.Value
                                                Dim xrefConn As RKVConfigDb.XrefConnection
                                                ' The outer and inner dictionary keys are passed to
                                                ' GetXrefConnection as drawing name and handle. The
                                                ' same pair is stored in the item, so the later
                                                ' write uses that xref's transaction.
                                                xrefConn = RKVConfigDb.GetXrefConnection(BlkLayers.Key, BlkNames.Key)

                                                ' The block is moved into host coordinates to read
                                                ' its position, then moved back with the inverse
                                                ' matrix, so the xref copy keeps its own
                                                ' coordinates.
                                                Bobj.TransformBy(xrefConn.Matrix)
                                                Dim BlRefTmp As Teigha.DatabaseServices.BlockReference = Bobj
                                                Dim attchild As Teigha.DatabaseServices.AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct:=xrefConn.TrAct, att:=BlRefTmp.AttributeCollection, tagName:=AddFuncItem.FuncReplaceAtt, openMode:=OpenMode.ForRead)

                                                bRefColl.Add(New BlockAndAttItem(BlRefTmp.Position, attchild.ObjectId, BlkLayers.Key, BlkNames.Key))

                                                Bobj.TransformBy(xrefConn.Matrix.Inverse)


                                            Next
                                        Next
                                    Next

                                End If


                            End If

                        End If


                    Next

                End If
                If bRefColl.Count > 0 Then

                    Dim count As Integer = 0
                    If bRefColl.Count > 0 Then
                        For Each OBJ In ObjectsBase
                            If OBJ.IDisOK AndAlso OBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then
                                Dim AreaItem As RKVBase.RKVResultArea = OBJ
                                Dim TrAct2 As Teigha.DatabaseServices.Transaction = trAct
                                If OBJ.pIsFromXRef Then
                                    ' Xref areas build their outline through their own
                                    ' transaction.
                                    TrAct2 = RKVConfigDb.GetXrefConnection(OBJ.XRefDwgName, OBJ.XRefHandle).TrAct
                                End If
                                Dim Poly As Teigha.DatabaseServices.Polyline = AreaItem.getRkvPoly(TrAct2, OpenMode.ForRead)

                                Try
                                    If Not Poly Is Nothing Then
                                        For Each bref As BlockAndAttItem In bRefColl
                                            Dim TrAct3 As Transaction = trAct
                                            If bref.isFromXRef Then
                                                TrAct3 = RKVConfigDb.GetXrefConnection(bref.XRefDwgName, bref.XRefHandle).TrAct
                                            Else
                                                TrAct3 = trAct
                                            End If


                                            If Not bref.pIsOverridden Then
                                                ' The test uses the block position, in host
                                                ' coordinates for xref blocks, and the given
                                                ' tolerance.
                                                If AreaItem.isInsidePolygon(bref.pPnt, Tolerance) Then


                                                    ' The attribute is opened for write through the
                                                    ' transaction of the database it belongs to.
                                                    CType(getObjectByObjectID(TrAct3, bref.pAttID, OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference).TextString = AreaItem.pIDResultValue
                                                    bref.pIsOverridden = True
                                                    count = count + 1
                                                End If
                                            End If

                                        Next
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & AreaItem.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks")
                                    End If


                                Catch ex As Exception

                                End Try
                            End If
                        Next

                    Else

                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden, die über das Attribut '" & AddFuncItem.FuncReplaceAtt & "verfügen", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    End If
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)

                    ' Xref transactions are committed and xref files saved before the host
                    ' transaction commits.
                    If RkvSettings.RKVImport_SaveXrefs Then
                        RKVConfigDb.CommitAllXRefTa()
                        RKVConfigDb.SaveAllXRefs()
                    End If

                    trAct.Commit()

                    bRet = True
                Else
                    ' With no matching block, the handler only warns and returns True without
                    ' committing.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToBlocks", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try

        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Writes each base area's ID into one or more attributes listed in FuncReplaceAtt, separated
    ''' by ";" or ",". Each listed attribute of each block is a separate candidate, tested by the
    ''' position of its text, so attributes of one block can receive IDs from different areas. The
    ''' inside test uses the area's point list without tolerance; getRkvPoly only has to return a
    ''' polyline.
    ''' </summary>
    Private Shared Function AddFunc_AreaIDToAtts(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then
            bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Basisobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
            End If
        End If


        Dim AttLst As String() = AddFuncItem.FuncReplaceAtt.Split(";")

        If bRet Then

            If Not AddFuncItem.FuncReplaceAtt Is Nothing AndAlso AddFuncItem.FuncReplaceAtt.Replace(",", "").Replace(";", "").Trim.Length > 0 Then
                ' Empty entries are dropped, but names are not trimmed: "RAUM_ID; ZU_RAUM_ID"
                ' yields "RAUM_ID" and " ZU_RAUM_ID", with its leading space.
                AttLst = AddFuncItem.FuncReplaceAtt.Split(";,".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Attributsbezeichnungen für ID-Übertragung angegeben", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                bRet = False
            End If

        End If

        If bRet Then


            Dim trAct As Transaction = Nothing

            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()

                Dim poSSet As SelectionSet
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*", addMsg:=True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim attColl As New Microsoft.VisualBasic.Collection
                    Dim ObjIdArr() As ObjectId = poSSet.GetObjectIds
                    For i As Integer = 0 To ObjIdArr.Length - 1
                        Dim ObjID As ObjectId = ObjIdArr(i)
                        If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                            Dim bRef As Teigha.DatabaseServices.BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(trAct:=trAct, AcadObjID:=ObjID, openMode:=Teigha.DatabaseServices.OpenMode.ForRead)
                            If Not bRef.AttributeCollection Is Nothing AndAlso bRef.AttributeCollection.Count > 0 Then
                                For Each attName_ As String In AttLst
                                    Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(trAct, ObjID, attName_, OpenMode.ForRead)
                                    ' The test point is the attribute's text position, not the
                                    ' block insertion point.
                                    If Not att Is Nothing Then attColl.Add(New BlockAndAttItem(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(att), att.ObjectId))
                                Next
                            End If
                        End If
                    Next

                    Dim count As Integer = 0
                    If attColl.Count > 0 Then

                        For Each OBJ In ObjectsBase
                            If OBJ.IDisOK AndAlso OBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then
                                Dim AreaItem As RKVBase.RKVResultArea = OBJ

                                Dim Poly As Teigha.DatabaseServices.Polyline = AreaItem.getRkvPoly(trAct, OpenMode.ForRead)
                                Try
                                    If Not Poly Is Nothing Then
                                        For Each att As BlockAndAttItem In attColl
                                            If Not att.pIsOverridden Then
                                                ' Uses mmath.PointInArea against AreaItem.Pnts, not
                                                ' the tolerance-based test used by the other
                                                ' handlers.
                                                If TORTERIO.mmath.PointInArea(att.pPnt, AreaItem.Pnts) Then
                                                    CType(getObjectByObjectID(trAct, att.pAttID, OpenMode.ForWrite), Teigha.DatabaseServices.AttributeReference).TextString = AreaItem.pIDResultValue
                                                    att.pIsOverridden = True
                                                    count = count + 1
                                                End If
                                            End If
                                        Next
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & AreaItem.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    Else
                        ' Warnung: Keine Blöcke mit gesuchten Attributnam(n) gefunden
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden, die über Attribut(e) '" & AddFuncItem.FuncReplaceAtt & "' verfügen", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts", MsgType:=TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    End If
                    ' The count is of attributes written, not of blocks.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)

                    trAct.Commit()

                    bRet = True

                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Copies a value from the label block of each base area into blocks whose ZU_RAUM_ID text lies
    ''' inside that area. FuncReplaceAtt names the source and target attributes as "Source|Target";
    ''' only the first two parts are used. A block is claimed only when the label actually has the
    ''' source attribute, so otherwise a later area can still fill it.
    ''' </summary>
    Private Shared Function AddFunc_SETRNR_von_TUERSCHILD(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        If bRet Then
            bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)
            If Not bRet Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Basisobjekte für ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
            End If
        End If
        Dim TuerID As String = ""
        Dim RaumID As String = ""
        If bRet Then
            If Not AddFuncItem.FuncReplaceAtt Is Nothing AndAlso AddFuncItem.FuncReplaceAtt.Contains("|") Then
                TuerID = AddFuncItem.FuncReplaceAtt.Split("|")(0)
                ' Example: "TUERSCHILDNUMMER|RAUM_NR" copies the label's TUERSCHILDNUMMER text
                ' into the RAUM_NR attribute of the block.
                RaumID = AddFuncItem.FuncReplaceAtt.Split("|")(1)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Attributsbezeichnungen für ID-Übertragung angegeben", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                bRet = False
            End If

        End If

        If bRet Then
            Dim trAct As Transaction = Nothing

            Try

                trAct = AcadDoc.TransactionManager.StartTransaction()

                Dim poSSet As SelectionSet
                poSSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "INSERT", "*", addMsg:=True)
                If Not poSSet Is Nothing AndAlso poSSet.Count > 0 Then
                    Dim attColl As New Microsoft.VisualBasic.Collection
                    Dim ObjIdArr() As ObjectId = poSSet.GetObjectIds
                    For i As Integer = 0 To ObjIdArr.Length - 1
                        Dim ObjID As ObjectId = ObjIdArr(i)
                        If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                            Dim bRef As Teigha.DatabaseServices.BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(trAct:=trAct, AcadObjID:=ObjID, openMode:=Teigha.DatabaseServices.OpenMode.ForRead)
                            If Not bRef.AttributeCollection Is Nothing AndAlso bRef.AttributeCollection.Count > 0 Then
                                Dim att As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(trAct, ObjID, "ZU_RAUM_ID", OpenMode.ForRead)
                                If Not att Is Nothing Then
                                    ' The test point is the position of the ZU_RAUM_ID text, and
                                    ' the block ID is stored for the write.
                                    Dim tmp As New BlockAndAttItem(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(att), att.ObjectId)
                                    tmp.blkID = bRef.ObjectId
                                    attColl.Add(tmp)
                                End If
                            End If
                        End If
                    Next

                    Dim count As Integer = 0
                    If attColl.Count > 0 Then

                        For Each OBJ In ObjectsBase
                            If OBJ.IDisOK AndAlso OBJ.GetType.Equals(GetType(RKVBase.RKVResultArea)) Then
                                Dim AreaItem As RKVBase.RKVResultArea = OBJ

                                Dim Poly As Teigha.DatabaseServices.Polyline = AreaItem.getRkvPoly(trAct, OpenMode.ForRead)
                                Try
                                    If Not Poly Is Nothing Then
                                        For Each att As BlockAndAttItem In attColl
                                            If Not att.pIsOverridden Then

                                                ' Tested against the outline polyline with the
                                                ' import tolerance and ray-casting settings.
                                                If RKVBase.RKVResultObj.isInsidePolygon(Poly, att.pPnt, RkvSettings.RKVImport_Tolerance, RkvSettings.RKVImport_Hatch2OutlineSegDist, RkvSettings.RKVImport_RayNumberOfPasses, RkvSettings.RKVImport_RayNumberOfAllowedFails) Then


                                                    ' The source is the block of the area's first label
                                                    ' object. An area without label objects throws here,
                                                    ' and the Try skips it.
                                                    Dim BlockRefBase As Teigha.DatabaseServices.BlockReference = trAct.GetObject(AreaItem.pLabelObjs(0).pOrigEntID, OpenMode.ForWrite)
                                                    Dim attBase As Teigha.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct:=trAct, att:=BlockRefBase.AttributeCollection, tagName:=TuerID, openMode:=OpenMode.ForRead)
                                                    If Not attBase Is Nothing Then
                                                        ' Opened with openErased False and
                                                        ' forceOpenOnLockedLayer True, so blocks on locked
                                                        ' layers are written as well.
                                                        Dim BlockRefDest As Teigha.DatabaseServices.BlockReference = trAct.GetObject(att.blkID, OpenMode.ForWrite, False, True)
                                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct:=trAct, att:=BlockRefDest.AttributeCollection, aTag:=RaumID, aValue:=attBase.TextString)
                                                        att.pIsOverridden = True
                                                        count = count + 1
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Aus Basisgewerksfläche kann keine Geometrieableitung erzeugt werden (ID=" & AreaItem.pIDResultValue & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    Else
                        ' Warnung: Keine Blöcke mit gesuchten Attributnam(n) gefunden
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden, die über Attribut(e) '" & AddFuncItem.FuncReplaceAtt & "' verfügen", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                    End If
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & count.ToString & " Attribute aktualisiert", clearEditor:=True)

                    trAct.Commit()

                    bRet = True

                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Keine Blöcke in Zeichnung gefunden", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts")
                End If

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei ID-Übertragung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_AreaIDToAtts", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Checks each base area against the area value stored in its single label block. The computed
    ''' area is the area's own minus every destination area inside or crossing it. A relative
    ''' deviation above RKVAddFunc_RoomAreaDiffPercent, or a missing or non-positive stored value,
    ''' marks the label with error geometry. Data problems set the result to False, but the loop
    ''' continues and the transaction is committed, so the markers remain even when False is
    ''' returned.
    ''' </summary>
    Private Shared Function AddFunc_CalcRoomArea(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AttTransColl As Microsoft.VisualBasic.Collection, ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RKVSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        Dim trAct As Transaction = Nothing
        Dim modelSpace As BlockTableRecord = Nothing
        Dim ErrorLayerId As ObjectId = ObjectId.Null

        ' Check, dass alle Element im Baugeriet eine Flächen haben
        bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)

        If bRet Then
            ' Flächen werden mit Value im RaumblockAttRaumflaeche verglichen
            Try
                trAct = AcadDoc.TransactionManager.StartTransaction()

                ' Durchlauf durch alle ResultObjecte
                For Each OBJ In ObjectsBase
                    Dim ResultArea As RKVBase.RKVResultArea = TryCast(OBJ, RKVBase.RKVResultArea)
                    If Not ResultArea Is Nothing Then
                        ' Exactly one label is required; none or several are reported separately
                        ' below.
                        If Not ResultArea.Labels Is Nothing AndAlso ResultArea.Labels.Count = 1 Then

                            Dim LabelLine As RKVBase.RKVResultLabel = ResultArea.Labels(0)

                            Dim dbObject As Teigha.DatabaseServices.DBObject = getObjectByObjectID(TrAct:=trAct, AcadObjID:=LabelLine.pOrigEntID, openMode:=OpenMode.ForRead)
                            If dbObject.GetType.Equals(GetType(Teigha.DatabaseServices.BlockReference)) Then
                                Dim raumflaeche As Double = 0

                                ' The attribute value is read through the translation collection,
                                ' so FuncReplaceAtt may name a translated attribute.
                                Dim TS As String = RKVBase.RKVResultObj.getTranslatedAttValue(trAct, DirectCast(dbObject, Teigha.DatabaseServices.BlockReference), AddFuncItem.FuncReplaceAtt, AttTransColl)
                                If Not TS Is Nothing Then
                                    ' Decimal commas become points before Val, so "24,50" reads as
                                    ' 24.5. Val stops at the first non-numeric character, so "24,5
                                    ' m2" also gives 24.5, and unreadable text gives 0.
                                    raumflaeche = Val(TS.Replace(",", "."))
                                End If

                                Dim labelArea As Double
                                labelArea = ResultArea.getArea(trAct)

                                ' Destination areas are subtracted only when a positive stored
                                ' value exists; otherwise the stored value already marks a
                                ' problem.
                                If raumflaeche > 0 AndAlso Not ObjectsDest Is Nothing AndAlso ObjectsDest.Count > 0 Then
                                    Dim ResObjPoly As Teigha.DatabaseServices.Polyline = ResultArea.getRkvPoly(trAct:=trAct, openMode:=OpenMode.ForRead)
                                    If Not ResObjPoly Is Nothing Then

                                        For Each ResObj As RKVBase.RKVResultObj In ObjectsDest
                                            Dim DestRKVArea As RKVBase.RKVResultArea = TryCast(ResObj, RKVBase.RKVResultArea)
                                            If Not DestRKVArea Is Nothing Then
                                                ' The test counts destination areas both inside and
                                                ' crossing the outline, and subtracts their whole
                                                ' area.
                                                If DestRKVArea.isInsidePolylineCrossing(trAct, ResObjPoly, RKVSettings.RKVImport_Tolerance, RKVSettings.RKVImport_Hatch2OutlineSegDist, RKVSettings.RKVImport_RayNumberOfPasses, RKVSettings.RKVImport_RayNumberOfAllowedFails) Then
                                                    labelArea = labelArea - DestRKVArea.getArea(trAct)
                                                End If
                                            End If
                                        Next

                                    Else
                                        ' Fehlermeldung
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, Ableitung zu MPolygon/Polyline gescheitert" & vbCrLf &
                                                                                  "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                                        bRet = False
                                    End If
                                End If

                                Dim areaproblem As Boolean = False
                                If raumflaeche <= 0 Then
                                    areaproblem = True
                                Else
                                    ' Example: stored 25, computed 23.5 and a limit of 5 percent
                                    ' give |1 - 0.94| = 0.06, above 0.05, so it is a problem. A
                                    ' computed 24 gives 0.04, so it is not.
                                    If Math.Abs(1 - labelArea / raumflaeche) > RKVSettings.RKVAddFunc_RoomAreaDiffPercent / 100 Then
                                        areaproblem = True
                                    End If
                                End If

                                ' Markers are drawn only for labels in model space. modelSpace and
                                ' the error layer are fetched on the first problem only, with
                                ' layer name and colour from the settings.
                                If areaproblem AndAlso LabelLine.pOrigEntInModelSpace Then
                                    ' Label in Modelspace
                                    If modelSpace Is Nothing Then
                                        modelSpace = getModelSpace(TrAct:=trAct, Database:=AcadDoc.Database, openOpt:=OpenMode.ForWrite)
                                    End If
                                    If Not ErrorLayerId.IsValid Then
                                        ErrorLayerId = createLayer(trAct, AcadDoc.Database, RKVSettings.RKVErrObjLayer_Label, RKVSettings.RKVErrObjLayerColor_Label, -1, 0, "", False, True, 0)
                                    End If

                                    'XRef Objekte ignorieren, wenn gewünscht
                                    If RKVSettings.RKVImport_IgnoreXRefErrors AndAlso LabelLine.XRefDwgName <> String.Empty Then
                                        'Fehlerobjekt bleibt nun draußen
                                    Else
                                        ' Labels from xrefs get no marker when IgnoreXRefErrors is
                                        ' set.
                                        Call RKVGeomLib.createErrorGeometry(AcadDoc:=AcadDoc,
                                                                               TrAct:=trAct,
                                                                               GeomType:=9,
                                                                               ObjID:=LabelLine.pOrigEntID,
                                                                               ModSp:=modelSpace,
                                                                               ErrLayerID:=ErrorLayerId,
                                                                               HyperLinkStr:="",
                                                                               xrefConn:=Nothing)
                                    End If

                                End If

                            Else
                                ' Fehlermeldung
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Labelobjekt verfuegt nicht ueber das gesuchte Attribut " & AddFuncItem.FuncReplaceAtt & " (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                                bRet = False
                            End If

                        Else
                            ' Fehlermeldung
                            If ResultArea.Labels Is Nothing OrElse ResultArea.Labels.Count = 0 Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element hat kein Labelobjekt (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element hat mehr als ein Labelobjekt" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            End If

                            bRet = False
                        End If
                    Else
                        ' Labels in the base list are skipped silently; any other non-area type is
                        ' reported and makes the result False.
                        If TypeOf OBJ Is RKVBase.RKVResultLabel Then

                        Else
                            ' Fehlermeldung
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element ist kein Flaechenelement" & vbCrLf &
                                          "Handle: " & OBJ.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            bRet = False
                        End If
                    End If

                Next

                trAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Flaechenpruefung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea", Exc:=ex)
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If

        AddFunc_CalcRoomArea = bRet
    End Function

    ''' <summary>
    ''' Writes the computed area of each base area into the FuncReplaceAtt attribute of its single
    ''' label block, formatted with AreaFormat. Destination areas inside or crossing the area are
    ''' subtracted only when the attribute already holds a positive number. So on an empty attribute
    ''' the first run writes the gross area, and a later run writes the net area. Objects from xrefs
    ''' use their xref transactions, which are committed with the document's and, with SaveXrefs on,
    ''' saved to file.
    ''' </summary>
    Private Shared Function AddFunc_SetRoomArea(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AttTransColl As Microsoft.VisualBasic.Collection, ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RKVSettings As RKVBase.RKVSettings, ByVal AreaFormat As String) As Boolean
        Dim bRet As Boolean = True

        Dim trAct As Transaction = Nothing
        Dim DicTrActs As New Dictionary(Of Teigha.DatabaseServices.Database, Teigha.DatabaseServices.Transaction)

        ' Check, dass alle Element im Baugeriet eine Flächen haben
        bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)

        If bRet Then
            ' Flächen werden mit Value im RaumblockAttRaumflaeche verglichen
            Try
                trAct = AcadDoc.TransactionManager.StartTransaction()
                DicTrActs.Add(AcadDoc.Database, trAct)
                ' Durchlauf durch alle ResultObjecte
                For Each OBJ In ObjectsBase
                    Dim trAct2 As Teigha.DatabaseServices.Transaction = trAct
                    If OBJ.pIsFromXRef Then
                        Dim db As Teigha.DatabaseServices.Database = RKVConfigDb.GetXrefDb(OBJ.XRefDwgName, OBJ.XRefHandle)
                        ' Base objects from an xref read and write through that xref's
                        ' transaction, which is recorded once per database.
                        trAct2 = RKVConfigDb.GetXrefTrAct(OBJ.XRefDwgName, OBJ.XRefHandle)


                        If Not DicTrActs.ContainsKey(db) Then
                            DicTrActs.Add(db, trAct2)
                        End If
                    Else
                        trAct2 = trAct
                    End If

                    Dim ResultArea As RKVBase.RKVResultArea = TryCast(OBJ, RKVBase.RKVResultArea)
                    If Not ResultArea Is Nothing Then
                        If Not ResultArea.Labels Is Nothing AndAlso ResultArea.Labels.Count = 1 Then

                            Dim LabelLine As RKVBase.RKVResultLabel = ResultArea.Labels(0)

                            Dim dbObject As Teigha.DatabaseServices.DBObject = getObjectByObjectID(TrAct:=trAct2, AcadObjID:=LabelLine.pOrigEntID, openMode:=OpenMode.ForRead)
                            If dbObject.GetType.Equals(GetType(Teigha.DatabaseServices.BlockReference)) Then
                                Dim raumflaeche As Double = 0


                                Dim TS As String = RKVBase.RKVResultObj.getTranslatedAttValue(trAct2, DirectCast(dbObject, Teigha.DatabaseServices.BlockReference), AddFuncItem.FuncReplaceAtt, AttTransColl)
                                If Not TS Is Nothing Then
                                    raumflaeche = Val(TS.Replace(",", "."))
                                End If

                                Dim labelArea As Double
                                ' Example: an area of 30 with destination areas of 2 and 1.5
                                ' inside, and a stored value of 28, gives 26.5, written as
                                ' "26.50m2" with the m2 format.
                                labelArea = ResultArea.getArea(trAct2)

                                If raumflaeche > 0 AndAlso Not ObjectsDest Is Nothing AndAlso ObjectsDest.Count > 0 Then
                                    Dim ResObjPoly As Teigha.DatabaseServices.Polyline = ResultArea.getRkvPoly(trAct2, OpenMode.ForRead)
                                    If Not ResObjPoly Is Nothing Then

                                        For Each ResObj As RKVBase.RKVResultObj In ObjectsDest
                                            Dim db_ As Teigha.DatabaseServices.Database
                                            Dim trAct3 As Teigha.DatabaseServices.Transaction = trAct2
                                            If ResObj.pIsFromXRef Then
                                                db_ = RKVConfigDb.GetXrefDb(ResObj.XRefDwgName, ResObj.XRefHandle)
                                                ' Destination areas from xrefs are tested and
                                                ' measured through their own transaction.
                                                trAct3 = RKVConfigDb.GetXrefTrAct(ResObj.XRefDwgName, ResObj.XRefHandle)


                                                If Not DicTrActs.ContainsKey(db_) Then
                                                    DicTrActs.Add(db_, trAct3)
                                                End If
                                            End If
                                            Dim DestRKVArea As RKVBase.RKVResultArea = TryCast(ResObj, RKVBase.RKVResultArea)
                                            If Not DestRKVArea Is Nothing Then
                                                If DestRKVArea.isInsidePolylineCrossing(trAct3, ResObjPoly, RKVSettings.RKVImport_Tolerance, RKVSettings.RKVImport_Hatch2OutlineSegDist, RKVSettings.RKVImport_RayNumberOfPasses, RKVSettings.RKVImport_RayNumberOfAllowedFails) Then
                                                    labelArea = labelArea - DestRKVArea.getArea(trAct3)
                                                End If
                                            End If
                                        Next

                                    End If
                                End If

                                Dim valrep As Teigha.DatabaseServices.AttributeCollection = DirectCast(dbObject, Teigha.DatabaseServices.BlockReference).AttributeCollection
                                ' The value is written even when nothing was subtracted.
                                BlockRefSetAttValue(TrAct:=trAct2, att:=valrep, aTag:=AddFuncItem.FuncReplaceAtt, aValue:=labelArea.ToString(AreaFormat))

                            Else
                                ' Fehlermeldung
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Labelobjekt verfuegt nicht ueber das gesuchte Attribut " & AddFuncItem.FuncReplaceAtt & " (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                                bRet = False
                            End If

                        Else
                            ' Fehlermeldung
                            If ResultArea.Labels Is Nothing OrElse ResultArea.Labels.Count = 0 Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element hat kein Labelobjekt (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element hat mehr als ein Labelobjekt" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            End If

                            bRet = False
                        End If
                    Else
                        If TypeOf OBJ Is RKVBase.RKVResultLabel Then

                        Else
                            ' Fehlermeldung
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Flaechenpruefung, RKV-Element ist kein Flaechenelement" & vbCrLf &
                                          "Handle: " & OBJ.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea")
                            bRet = False
                        End If
                    End If

                Next

                ' Each collected transaction is committed once, the document's included, and xref
                ' databases are saved only with SaveXrefs on.
                For Each dbTrAct As KeyValuePair(Of Teigha.DatabaseServices.Database, Teigha.DatabaseServices.Transaction) In DicTrActs
                    If Not dbTrAct.Value Is Nothing Then
                        dbTrAct.Value.Commit()
                    End If
                    If RKVSettings.RKVImport_SaveXrefs Then
                        If Not dbTrAct.Key Is Nothing AndAlso dbTrAct.Key IsNot AcadDoc.Database Then
                            dbTrAct.Key.SaveAs(dbTrAct.Key.Filename, dbTrAct.Key.OriginalFileVersion)
                        End If
                    End If

                Next
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Flaechenpruefung", addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcRoomArea", Exc:=ex)
                bRet = False
            Finally
                For Each val As Teigha.DatabaseServices.Transaction In DicTrActs.Values
                    If Not val Is Nothing Then
                        val.Dispose()
                        val = Nothing
                    End If
                Next
            End Try
        End If

        AddFunc_SetRoomArea = bRet
    End Function
    ''' <summary>
    ''' Writes the outline length of each base area into the FuncReplaceAtt attribute of its single
    ''' label block, formatted "#.00": a closed 10-by-5 rectangle gives "30.00". The area's original
    ''' entity must be a Polyline; any other type makes the assignment throw, and the run ends
    ''' uncommitted.
    ''' </summary>
    Private Shared Function AddFunc_SetUmfang(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef ObjectsDest As List(Of RKVBase.RKVResultObj), ByRef AttTransColl As Microsoft.VisualBasic.Collection, ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RKVSettings As RKVBase.RKVSettings) As Boolean
        Dim bRet As Boolean = True

        Dim trAct As Transaction = Nothing

        ' Check, dass alle Element im Baugeriet eine Flächen haben
        bRet = (Not ObjectsBase Is Nothing AndAlso ObjectsBase.Count > 0)

        If bRet Then
            Try
                trAct = AcadDoc.TransactionManager.StartTransaction()

                ' Durchlauf durch alle ResultObjecte
                For Each OBJ In ObjectsBase
                    Dim ResultArea As RKVBase.RKVResultArea = TryCast(OBJ, RKVBase.RKVResultArea)
                    If Not ResultArea Is Nothing Then
                        If Not ResultArea.Labels Is Nothing AndAlso ResultArea.Labels.Count = 1 Then

                            Dim LabelLine As RKVBase.RKVResultLabel = ResultArea.Labels(0)

                            Dim dbObject As Teigha.DatabaseServices.DBObject = getObjectByObjectID(TrAct:=trAct, AcadObjID:=LabelLine.pOrigEntID, openMode:=OpenMode.ForRead)
                            If dbObject.GetType.Equals(GetType(Teigha.DatabaseServices.BlockReference)) Then
                                Dim polyline As Teigha.DatabaseServices.Polyline
                                polyline = trAct.GetObject(ResultArea.pOrigEntID, OpenMode.ForRead)
                                ' The length of a closed polyline includes the closing segment;
                                ' that of an open one does not.
                                Dim umfang = polyline.Length

                                Dim valrep As Teigha.DatabaseServices.AttributeCollection = DirectCast(dbObject, Teigha.DatabaseServices.BlockReference).AttributeCollection
                                BlockRefSetAttValue(TrAct:=trAct, att:=valrep, aTag:=AddFuncItem.FuncReplaceAtt, aValue:=umfang.ToString("#.00"))
                            Else
                                ' Fehlermeldung
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Umfangberechnung, RKV-Labelobjekt verfuegt nicht ueber das gesuchte Attribut " & AddFuncItem.FuncReplaceAtt & " (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcUmfang")
                                bRet = False
                            End If

                        Else
                            ' Fehlermeldung
                            If ResultArea.Labels Is Nothing OrElse ResultArea.Labels.Count = 0 Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Umfangberechnung, RKV-Element hat kein Labelobjekt (fuer Flaechenattributs-Auswertung)" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcUmfang")
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Umfangberechnung, RKV-Element hat mehr als ein Labelobjekt" & vbCrLf &
                                          "Handle: " & ResultArea.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcUmfang")
                            End If

                            bRet = False
                        End If
                    Else
                        If TypeOf OBJ Is RKVBase.RKVResultLabel Then

                        Else
                            ' Fehlermeldung
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Fehler bei Umfangberechnung, RKV-Element ist kein Flaechenelement" & vbCrLf &
                                          "Handle: " & OBJ.AcadHandle, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcUmfang")
                            bRet = False
                        End If
                    End If
                Next

                trAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler bei Umfangberechnung", Exc:=ex, addmsg:="TORTERIO.RKV.RKVAddFunc.AddFunc_CalcUmfang")
                bRet = False
            Finally
                If Not trAct Is Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try
        End If

        AddFunc_SetUmfang = bRet
    End Function
    ''' <summary>
    ''' Lets the user number blocks by picking them. After a starting ID is typed, each picked block
    ''' gets the next number in its FuncReplaceAtt attribute until selection is cancelled. The typed
    ''' ID is the one just before the first assigned number. Each pick runs in its own transaction,
    ''' committed at once, so earlier picks stay even when a later one fails.
    ''' </summary>
    Private Shared Function AddFunc_SetIdAddManually(ByRef AcadDoc As Document, ByRef ObjectsBase As List(Of RKVBase.RKVResultObj), ByRef AddFuncItem As RKVBase.RKVAddFuncItem, ByRef RkvSettings As RKVBase.RKVSettings) As Boolean

        Dim retval As Boolean = True
        Try
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

            Dim ret As Bricscad.EditorInput.PromptResult

            ret = AcadDoc.Editor.GetString(vbCrLf & "Erster Wert für ID: ")
            ' A cancelled or blank first answer returns True with nothing done.
            If ret.Status = Bricscad.EditorInput.PromptStatus.OK AndAlso ret.StringResult.Trim.Length > 0 Then

                Dim ID As String = ret.StringResult.Trim
                ' Example "B01-T005": the last "-" is at index 3, so IDDInPos is 5, the 1-based
                ' position after it. "T" is not a digit, so it moves to 6. IDDLen is 3, IDD is 6,
                ' and the prefix is "B01-T". Only one non-digit after the "-" is skipped. Without
                ' any "-", IDDInPos starts at 1.
                Dim IDDInPos As Integer = ID.LastIndexOf("-") + 2
                If "0123456789".IndexOf(Mid(ID, IDDInPos, 1)) < 0 Then IDDInPos = IDDInPos + 1
                Dim IDDLen As Integer = ID.Length - IDDInPos + 1
                Dim IDD As Integer = Val(Mid(ID, IDDInPos)) + 1

                Dim finish As Boolean = False
                Do Until finish
                    Dim trAct As Transaction = Nothing
                    Try


                        trAct = AcadDoc.TransactionManager.StartTransaction()

                        Dim ObjBaseGew1 As Teigha.DatabaseServices.DBObject
                        ObjBaseGew1 = TORTERIOAcTools.selectSingle_byGeomName(trAct, AcadDoc, "ID-Block selektieren: ", "AcDbBlockReference", OpenMode.ForRead, True)
                        If Not ObjBaseGew1 Is Nothing Then

                            ' The number is padded to IDDLen digits, so 6 gives "B01-T006". Right
                            ' keeps only IDDLen digits, so after "999" the next value, 1000, is
                            ' written as "000".
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(trAct, DirectCast(ObjBaseGew1, Teigha.DatabaseServices.BlockReference).AttributeCollection, AddFuncItem.FuncReplaceAtt, Left(ID, IDDInPos - 1) & Right("000000000000" & IDD.ToString, IDDLen))

                            trAct.Commit()
                            IDD = IDD + 1
                        Else
                            ' Cancelling or an empty pick ends the loop. An exception during a
                            ' pick is swallowed and the prompt appears again.
                            finish = True
                        End If

                    Catch ex As Exception

                    Finally
                        If Not trAct Is Nothing Then
                            trAct.Dispose()
                            trAct = Nothing
                        End If
                    End Try
                Loop

            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Unbekannter Fehler beim Ausführen einer RKV-Zusatzfunktion (" & AddFuncItem.ToString() & ")", addmsg:="TORTERIO.RKV.RKVAddFunc.execAddFunc", Exc:=ex)
            retval = False
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Reloads every xref referenced by a block in model space, so files saved during the run show
    ''' their new state. The transaction only reads and is disposed without commit, and any
    ''' exception is swallowed.
    ''' </summary>
    Private Shared Sub ReloadXrefs(ByRef AcadDoc As Document)
        Dim trAct As Transaction = Nothing

        Try
            trAct = AcadDoc.TransactionManager.StartTransaction()
            Dim idCol As Teigha.DatabaseServices.ObjectIdCollection = New Teigha.DatabaseServices.ObjectIdCollection
            Dim modelSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct:=trAct, Database:=AcadDoc.Database, openOpt:=OpenMode.ForWrite)

            For Each btrObjID As ObjectId In modelSpace
                Dim ent As Teigha.DatabaseServices.Entity = trAct.GetObject(btrObjID, OpenMode.ForRead)
                If Not ent Is Nothing AndAlso TypeOf ent Is Teigha.DatabaseServices.BlockReference Then
                    Dim bRef As Teigha.DatabaseServices.BlockReference = ent
                    Dim blkTableRec As Teigha.DatabaseServices.BlockTableRecord = trAct.GetObject(bRef.BlockTableRecord, OpenMode.ForRead)
                    ' An xref inserted several times is added once per insertion.
                    If blkTableRec.IsFromExternalReference Then idCol.Add(bRef.BlockTableRecord)
                End If
            Next
            AcadDoc.Database.ReloadXrefs(idCol)
        Catch ex As Exception
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Pairs a test point with the attribute to write. pIsOverridden marks an item as already
    ''' written in this run, so later areas skip it. blkID is set by callers that need the block.
    ''' The xref name and handle are set only by the four-argument constructor.
    ''' </summary>
    Private Class BlockAndAttItem
        Friend pPnt As Point3d
        Friend pAttID As ObjectId
        Friend pIsOverridden As Boolean
        Friend blkID As ObjectId
        Private pXRefHandle As String
        Private pXRefDwgName As String

        Friend Sub New(ByVal Pnt As Point3d, ByVal AttID As ObjectId)
            pIsOverridden = False
            pPnt = Pnt
            pAttID = AttID
        End Sub
        Friend Sub New(ByVal Pnt As Point3d, ByVal AttID As ObjectId, ByVal XRefDWGName As String, ByVal XRefHandle As String)
            pIsOverridden = False
            pPnt = Pnt
            pAttID = AttID
            pXRefDwgName = XRefDWGName
            pXRefHandle = XRefHandle
        End Sub
        Public ReadOnly Property isFromXRef() As Boolean
            Get
                ' For items from the two-argument constructor, pXRefDwgName is Nothing, and VB
                ' string comparison treats Nothing as equal to String.Empty, so those items count
                ' as not coming from an xref.
                Return Me.pXRefDwgName <> String.Empty
            End Get
        End Property

        Public ReadOnly Property XRefHandle() As String
            Get
                Return Me.pXRefHandle
            End Get
        End Property
        Public ReadOnly Property XRefDwgName() As String
            Get
                Return Me.pXRefDwgName
            End Get
        End Property

    End Class
End Class
End Namespace
