' Turns each AutoCAD Architecture door and window in model space into plain CAD geometry: a closed
' four-corner polyline around the opening and, when the label block definition is found, a block
' reference with filled attributes plus the entities from exploding the AEC object.
' executeFunction does all of this inside one transaction and one document lock. It creates the
' four target layers first and commits only if the whole model-space loop finishes without an
' exception. The public properties supply the layer names, block names, widths and the
' property-to-attribute mapping strings that executeFunction reads. GetValueFromPropertySetByName
' supplies each attribute value, and the small converters move points between Point2d/Point3d and
' TORTERIOPoint.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.ComponentModel

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.GeomKernel
Imports System.Runtime.InteropServices

Imports AECArch = Autodesk.Aec.Arch.DatabaseServices
Imports AECPropData = Autodesk.Aec.PropertyData.DatabaseServices


''' <summary>
''' Marked Serializable, with property-grid attributes on its settings; the XmlIgnore on
''' missingBaseSoftwareName keeps that computed value out of XML serialization.
''' </summary>
<Serializable()> Public Class AcScriptObjects_CADDIV_ArchitectureOpening_To_CAD
    Inherits CBoxBase


    Private pDoorPolyLayerName As String = "AROTOEFF-G-------0-"
    Private pDoorBlockLayerName As String = "AROTEINF-B-------0--"
    Private pDoorBlockName As String = "AR_OT_TEXT-LINKS"
    ''' <summary>
    ''' Added to the X of the door's start and end points before mMath.RotateVector turns them, so
    ''' it sets how far the polyline corners lie from those points.
    ''' </summary>
    Private pDoorWidth As Double = 0.1
    ''' <summary>
    ''' Pairs of the form SourceProperty|AttributeTag, separated by semicolons; executeFunction
    ''' splits on ';' and then '|', and skips any pair without '|'.
    ''' </summary>
    Private pDoorVal2Att As String = "BREITE|DIM_BREITE;HÖHE|DIM_HOEHE;STIL|PRODUKT;STURZHÖHE|O_STURZUNTERKANTE"

    Private pWindowPolyLayerName As String = "AROFOEFF-G-------0-"
    Private pWindowBlockLayerName As String = "AROFEINF-B-------0--"
    Private pWindowBlockName As String = "AR_OF_TEXT-LINKS"
    Private pWindowVal2Att As String = "BREITE|DIM_BREITE;HÖHE|DIM_HOEHE;STIL|PRODUKT;STURZHÖHE|O_STURZUNTERKANTE"
    Private pwindowWidth As Double = 0.1

    ''' <summary>
    ''' Attribute tag that receives the AEC style name for both doors and windows; an empty value
    ''' skips that write.
    ''' </summary>
    Private pStilAtt As String = "T-BKL"


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code not starting with "DE", in any letter case, falls back to the
            ' English text.
            If Not CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Architecture Opening to CAD"
            End If
            Return "Architecture Öffnung auf CAD"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If Not CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Converts Architectureopenings(Door-Window) to Polyline + Block"
            End If
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Wandelt Architecture Öffnungen(Tür-Fenster) in Polylinie + Block"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is picked by the integer language code, so all functions in that
            ' group share one label per language.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ARCHDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If Not CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Architecture Opening to CAD"
            End If
            Return "Architecture Öffnung auf CAD"
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmp As String = ""
        If Not CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmp = "Converts Architectureopenings to CAD(Poly + Block)."
            tmp += vbCrLf & "Requires Autodesk Architecture."
        Else
            tmp = "Diese Funktion konvertiert Öffnungen von Architecture nach CAD(Poly + block)."
            tmp += vbCrLf & "Erfordert AutoCAD Architecture."
        End If
        Return tmp
    End Function

    <Browsable(True)>
    <[ReadOnly](False)>
    <Xml.Serialization.XmlIgnore()>
    <Category("Global")>
    Public Overrides ReadOnly Property missingBaseSoftwareName As String
        Get
            ' Default result names the required products; an empty string means the running
            ' product already provides them.
            Dim tmpResult As String = "AutoCAD Architecture, AutoCAD MEP"
            Try
                Dim tmpMachineRegistryProductRootKey As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                ' If the registry key is missing, GetValue returns Nothing and ToString throws, so
                ' the Catch keeps the default list.
                Dim tmpProductName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" + tmpMachineRegistryProductRootKey, "ProductName", "").ToString
                ' Matching is done on the uppercased product name, so " MEP " or " ARCH" anywhere
                ' in it counts as a supported host.
                If tmpProductName.ToUpper.Contains(" MEP ") OrElse tmpProductName.ToUpper.Contains(" ARCH") Then
                    tmpResult = ""
                End If
            Catch ex As Exception
            End Try
            Return tmpResult
        End Get
    End Property

    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim erg As Boolean = False
        Try


            ' No setup is done here; the function reports success.
            erg = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return erg
    End Function


    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-11-26"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2018-11-26"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "*"
        End Get
    End Property

    ''' <summary>
    ''' Returns True after committing all new geometry, or False after reporting the exception, in
    ''' which case the transaction is disposed uncommitted and nothing from this run stays in the
    ''' drawing.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim erg As Boolean = True
        ' Sets the shared tolerance of TORTERIOMath; the value stays in effect after this function
        ' returns.
        TORTERIOMath.Tolerance = 0.01
        ' The transaction is started before the lock and the lock is disposed first, so the
        ' document stays locked until the commit in the inner block has run.
        Using myTA As Transaction = AcadDoc.TransactionManager.StartTransaction
            Using dl As DocumentLock = AcadDoc.LockDocument
                ' Model space is opened for write because every new polyline, block reference and
                ' exploded entity is appended to it.
                Dim ms = getModelSpace(myTA, AcadDoc.Database, OpenMode.ForWrite)
                ' Layer anlegen
                Dim lyWindowPoly As ObjectId = CBoxToolsCAD.createLayer(myTA, AcadDoc.Database, pWindowPolyLayerName, False)
                Dim lyWindowBlock As ObjectId = CBoxToolsCAD.createLayer(myTA, AcadDoc.Database, pWindowBlockLayerName, False)
                Dim lyDoorPoly As ObjectId = CBoxToolsCAD.createLayer(myTA, AcadDoc.Database, pDoorPolyLayerName, False)
                Dim lyDoorBlock As ObjectId = CBoxToolsCAD.createLayer(myTA, AcadDoc.Database, pDoorBlockLayerName, False)
                ' The four createLayer calls sit outside this Try, so a failure there leaves the
                ' function without the localized error message.
                Try

                    For Each tmpID As ObjectId In ms
                        ' Erased objects are not opened, but objects on locked layers are, so
                        ' openings on locked layers are converted too.
                        Dim ent As Entity = myTA.GetObject(tmpID, OpenMode.ForWrite, False, True)

                        If TypeOf ent Is AECArch.Door Then
                            Dim ArchDoor As AECArch.Door = ent
                            ' The style is read only to copy its Name into the style attribute.
                            Dim ArchDoorStyle As AECArch.DoorStyle = myTA.GetObject(ArchDoor.StyleId, OpenMode.ForRead)
                            Dim DoorPoly As New Polyline

                            ' Corners 0 and 1 use baseAngle + 1.5π at start and end, corners 2 and
                            ' 3 use baseAngle + 0.5π at end and start, two angles half a turn
                            ' apart; for baseAngle 0 these are 1.5π and 0.5π.
                            Dim baseAngle As Double = mMath.AngleFromXAxis(ArchDoor.StartPoint, ArchDoor.EndPoint)
                            ' Only X is shifted and Z is forced to 0, so the polygon is flat; the
                            ' shift's final direction comes from the angle passed to
                            ' mMath.RotateVector.
                            Dim pntStart As Point3d = New Point3d(ArchDoor.StartPoint.X + Me.pDoorWidth, ArchDoor.StartPoint.Y, 0)
                            Dim pntEnde As Point3d = New Point3d(ArchDoor.EndPoint.X + Me.pDoorWidth, ArchDoor.EndPoint.Y, 0)

                            Dim PL As New TORTERIOPolygon
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(ArchDoor.StartPoint, pntStart, baseAngle + 1.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(ArchDoor.EndPoint, pntEnde, baseAngle + 1.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(ArchDoor.EndPoint, pntEnde, baseAngle + 0.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(ArchDoor.StartPoint, pntStart, baseAngle + 0.5 * Math.PI)))
                            ' Repeats the first corner so the TORTERIOPolygon is closed before
                            ' GetAnnPnt uses it; the CAD polyline below closes itself instead.
                            PL.Points.Add(PL.Points(0))

                            ' AddVertexAt(0, …) inserts each vertex at the front, so the polyline
                            ' ends up ordered Points(3), Points(2), Points(1), Points(0), the
                            ' reverse of the TORTERIOPolygon.
                            DoorPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(0)), 0, 0, 0)
                            DoorPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(1)), 0, 0, 0)
                            DoorPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(2)), 0, 0, 0)
                            DoorPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(3)), 0, 0, 0)
                            ' Closed adds the closing segment, so the repeated first corner of PL
                            ' is not added as a fifth vertex.
                            DoorPoly.Closed = True
                            DoorPoly.LayerId = lyDoorPoly
                            ms.AppendEntity(DoorPoly)
                            myTA.AddNewlyCreatedDBObject(DoorPoly, True)

                            ' Block
                            Dim blockId As ObjectId = CBoxToolsCAD.getBlockDefByBlockName(pDoorBlockName, True, True, AcadDoc.Database, myTA)
                            Dim SymbolId As ObjectId
                            ' When the block definition is not found, the door still keeps its
                            ' polyline but gets no block and is not exploded.
                            If blockId.IsValid Then
                                ' Inserted at the point that PL.GetAnnPnt returns for the closed
                                ' polygon, with unit scale and zero rotation, on the door block
                                ' layer.
                                SymbolId = BlockRefInsert(myTA, ms, pDoorBlockName, TORTERIOPntToP3D(PL.GetAnnPnt),
                                                      lyDoorBlock, New Scale3d(1.0, 1.0, 1.0), 0.0)
                                Dim br As BlockReference = myTA.GetObject(SymbolId, OpenMode.ForWrite)
                                ' Every attribute is blanked first, so tags that the mapping never
                                ' writes end up empty rather than keeping their defaults.
                                For Each attId As ObjectId In br.AttributeCollection
                                    Dim ar As AttributeReference = myTA.GetObject(attId, OpenMode.ForWrite)
                                    ar.TextString = ""
                                Next
                                If Not pStilAtt = String.Empty Then
                                    ' The fourth argument names the value; the tag comes from
                                    ' pStilAtt.
                                    BlockRefSetAttValue(myTA, br.AttributeCollection, pStilAtt, ArchDoorStyle.Name, False)
                                End If
                                If Not pDoorVal2Att = String.Empty Then
                                    ' With the default mapping this yields four pairs, e.g.
                                    ' "BREITE|DIM_BREITE" reads property BREITE and writes it to
                                    ' tag DIM_BREITE.
                                    Dim arrVal2Att() As String = pDoorVal2Att.Split(";".ToCharArray)
                                    For Each tmpVal2Att As String In arrVal2Att
                                        If tmpVal2Att.Contains("|") Then
                                            Dim SourcePropName As String = tmpVal2Att.Split("|".ToCharArray)(0)
                                            Dim DestBlkAtt As String = tmpVal2Att.Split("|".ToCharArray)(1)
                                            Dim tmpVal1 As String
                                            ' Returns "" when neither a property set nor the
                                            ' Width/Height fallback knows the name, and that empty
                                            ' text is then written to the tag.
                                            tmpVal1 = GetValueFromPropertySetByName(SourcePropName, ArchDoor, myTA)
                                            If IsNumeric(tmpVal1) Then
                                                ' Numeric values are multiplied by 100 through
                                                ' implicit string-to-number conversion, e.g. "0.885"
                                                ' becomes "88.5"; non-numeric text such as a style
                                                ' name is written unchanged.
                                                tmpVal1 = (tmpVal1 * 100).ToString
                                            End If
                                            BlockRefSetAttValue(myTA, br.AttributeCollection, DestBlkAtt, tmpVal1, False)
                                        End If
                                    Next
                                End If

                                'ARCH-Block exploden
                                Dim tmpObjColl As New DBObjectCollection
                                ' Explode fills the collection with new, unsaved entities; the
                                ' door object itself stays in model space.
                                ArchDoor.Explode(tmpObjColl)
                                For Each tmpObj As Entity In tmpObjColl
                                    ' prüfen, ob innere Blöcke vorhanden sind (z.B.: Holztür auf Steinwand zugeschnitten)
                                    If TypeOf tmpObj Is BlockReference Then
                                        ' hier gabs irgendwo Drehwinkel-Probleme, daher Winkeldrehung bei dynmischen Blöcken anpassen
                                        If br.IsDynamicBlock Then
                                            ' Rotation is in radians; the factor puts it on the
                                            ' degree scale that the 45 and 225 thresholds use, and
                                            ' the Winkel line turns it back with /180·π.
                                            Dim viewAngleDeg As Double = 57.29577951308232 * CType(tmpObj, BlockReference).Rotation
                                            Dim flipState As Boolean = False
                                            ' Flipping applies between 45° and 225° exclusive,
                                            ' e.g. a nested rotation of π/2 gives 90° and sets
                                            ' flipState.
                                            If viewAngleDeg > 45 AndAlso viewAngleDeg < 225 Then
                                                flipState = True
                                            End If
                                            If viewAngleDeg > 179 AndAlso viewAngleDeg < 181 Then
                                                Debug.Print("")
                                            End If
                                            ' The dynamic properties changed here belong to the
                                            ' inserted label block br, while the angle is taken
                                            ' from the nested reference tmpObj.
                                            Dim dynBlkRefPropColl As DynamicBlockReferencePropertyCollection = br.DynamicBlockReferencePropertyCollection
                                            For Each dynBlkRefProp As DynamicBlockReferenceProperty In dynBlkRefPropColl
                                                Dim lname As String = dynBlkRefProp.PropertyName
                                                Select Case lname
                                                    Case "Winkel"
                                                        ' Adds half a turn when flipped and wraps into [0,
                                                        ' 2π): 90° flipped gives π/2 + π = 3π/2, while 0°
                                                        ' unflipped stays 0.
                                                        dynBlkRefProp.Value = (((viewAngleDeg / 180) * Math.PI) + If(flipState, Math.PI, 0)) Mod (2 * Math.PI)
                                                End Select
                                            Next
                                            ' A second pass sets Umkehrstatus after Winkel has
                                            ' been written in the first pass.
                                            For Each dynBlkRefProp As DynamicBlockReferenceProperty In dynBlkRefPropColl
                                                Dim lname As String = dynBlkRefProp.PropertyName
                                                Select Case lname
                                                    Case "Umkehrstatus"
                                                        If flipState Then
                                                            ' Picks allowed value 1 when flipped and 0
                                                            ' otherwise, so the property must offer at least two
                                                            ' allowed values.
                                                            dynBlkRefProp.Value = dynBlkRefProp.GetAllowedValues()(1)
                                                        Else
                                                            dynBlkRefProp.Value = dynBlkRefProp.GetAllowedValues()(0)
                                                        End If
                                                End Select
                                            Next

                                        End If
                                        ' hierdrin nach weiteren Inserts Suchen
                                        Dim tmpobjColl1 As New DBObjectCollection
                                        ' The nested reference is exploded one more level and only
                                        ' its parts are appended; the reference itself is not
                                        ' added, and deeper nested references are added as they
                                        ' are.
                                        tmpObj.Explode(tmpobjColl1)
                                        For Each tmpObj1 As Entity In tmpobjColl1
                                            ms.AppendEntity(tmpObj1)
                                            myTA.AddNewlyCreatedDBObject(tmpObj1, True)
                                        Next

                                    Else
                                        ' Non-block parts of the exploded door are appended
                                        ' directly.
                                        ms.AppendEntity(tmpObj)
                                        myTA.AddNewlyCreatedDBObject(tmpObj, True)
                                    End If

                                Next
                            Else
                                ' The alert names the missing block; the loop goes on with the
                                ' next entity and the transaction still commits.
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Block nicht gefunden: " + pDoorBlockName, "", Nothing, MsgTypes.Alert Or MsgTypes.Log Or MsgTypes.MessageBox, False, Nothing)
                            End If

                        ElseIf TypeOf ent Is AECArch.Window Then
                            ' Same steps as the door branch, with the window layers, block name,
                            ' width and mapping.
                            Dim tmpArchOpening As AECArch.Window = ent
                            Dim tmpArchStyle As AECArch.WindowStyle = myTA.GetObject(tmpArchOpening.StyleId, OpenMode.ForRead)
                            Dim tmpCadPoly As New Polyline

                            Dim baseAngle As Double = mMath.AngleFromXAxis(tmpArchOpening.StartPoint, tmpArchOpening.EndPoint)
                            Dim pntStart As Point3d = New Point3d(tmpArchOpening.StartPoint.X + Me.pwindowWidth, tmpArchOpening.StartPoint.Y, 0)
                            Dim pntEnde As Point3d = New Point3d(tmpArchOpening.EndPoint.X + Me.pwindowWidth, tmpArchOpening.EndPoint.Y, 0)

                            Dim PL As New TORTERIOPolygon
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(tmpArchOpening.StartPoint, pntStart, baseAngle + 1.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(tmpArchOpening.EndPoint, pntEnde, baseAngle + 1.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(tmpArchOpening.EndPoint, pntEnde, baseAngle + 0.5 * Math.PI)))
                            PL.Points.Add(P3D2TORTERIOPnt(mMath.RotateVector(tmpArchOpening.StartPoint, pntStart, baseAngle + 0.5 * Math.PI)))
                            PL.Points.Add(PL.Points(0))

                            tmpCadPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(0)), 0, 0, 0)
                            tmpCadPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(1)), 0, 0, 0)
                            tmpCadPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(2)), 0, 0, 0)
                            tmpCadPoly.AddVertexAt(0, TORTERIOPntToP2D(PL.Points(3)), 0, 0, 0)
                            tmpCadPoly.Closed = True
                            tmpCadPoly.LayerId = lyWindowPoly
                            ms.AppendEntity(tmpCadPoly)
                            myTA.AddNewlyCreatedDBObject(tmpCadPoly, True)

                            ' Block
                            Dim tmpBlockId As ObjectId = CBoxToolsCAD.getBlockDefByBlockName(pWindowBlockName, True, True, AcadDoc.Database, myTA)
                            Dim tmpSymbolID As ObjectId
                            If tmpBlockId.IsValid Then
                                tmpSymbolID = BlockRefInsert(myTA, ms, pWindowBlockName, TORTERIOPntToP3D(PL.GetAnnPnt),
                                                      lyWindowBlock, New Scale3d(1.0, 1.0, 1.0), 0.0)
                                Dim br As BlockReference = myTA.GetObject(tmpSymbolID, OpenMode.ForWrite)
                                For Each attId As ObjectId In br.AttributeCollection
                                    Dim ar As AttributeReference = myTA.GetObject(attId, OpenMode.ForWrite)
                                    ar.TextString = ""
                                Next
                                If Not pStilAtt = String.Empty Then
                                    BlockRefSetAttValue(myTA, br.AttributeCollection, pStilAtt, tmpArchStyle.Name, False)
                                End If
                                If Not pWindowVal2Att = String.Empty Then
                                    Dim arrVal2Att() As String = pWindowVal2Att.Split(";".ToCharArray)
                                    For Each tmpVal2Att As String In arrVal2Att
                                        If tmpVal2Att.Contains("|") Then
                                            Dim SourcePropName As String = tmpVal2Att.Split("|".ToCharArray)(0)
                                            Dim DestBlkAtt As String = tmpVal2Att.Split("|".ToCharArray)(1)
                                            Dim tmpVal1 As String
                                            tmpVal1 = GetValueFromPropertySetByName(SourcePropName, tmpArchOpening, myTA)
                                            If IsNumeric(tmpVal1) Then
                                                tmpVal1 = (tmpVal1 * 100).ToString
                                            End If
                                            BlockRefSetAttValue(myTA, br.AttributeCollection, DestBlkAtt, tmpVal1, False)
                                        End If
                                    Next
                                End If

                                'ARCH-Block exploden
                                Dim tmpObjColl As New DBObjectCollection
                                tmpArchOpening.Explode(tmpObjColl)
                                For Each tmpObj As Entity In tmpObjColl
                                    ' prüfen, ob innere Blöcke vorhanden sind (z.B.: aufgedopelte Fensterbank als Block)
                                    If TypeOf tmpObj Is BlockReference Then
                                        If br.IsDynamicBlock Then
                                            ' Half a turn is added before wrapping to 0–360, e.g.
                                            ' a nested rotation of 0 gives 180°, so windows flip
                                            ' over a different range than doors.
                                            Dim viewAngleDeg As Double = (57.29577951308232 * CType(tmpObj, BlockReference).Rotation + 180) Mod 360
                                            Dim flipState As Boolean = False
                                            If viewAngleDeg > 45 AndAlso viewAngleDeg < 225 Then
                                                flipState = True
                                            End If
                                            If viewAngleDeg > 179 AndAlso viewAngleDeg < 181 Then
                                                Debug.Print("")
                                            End If
                                            ' This range already lies inside 45–225, so flipState
                                            ' is already True there.
                                            If viewAngleDeg > 88 AndAlso viewAngleDeg < 92 Then
                                                flipState = True
                                            End If
                                            Dim dynBlkRefPropColl As DynamicBlockReferencePropertyCollection = br.DynamicBlockReferencePropertyCollection
                                            For Each dynBlkRefProp As DynamicBlockReferenceProperty In dynBlkRefPropColl
                                                Dim lname As String = dynBlkRefProp.PropertyName
                                                Select Case lname
                                                    Case "Winkel"
                                                        ' Same wrap as for doors: 180° flipped gives π + π =
                                                        ' 2π, which Mod turns into 0; 270° unflipped gives
                                                        ' 3π/2.
                                                        dynBlkRefProp.Value = (((viewAngleDeg / 180) * Math.PI) + If(flipState, Math.PI, 0)) Mod (2 * Math.PI)
                                                End Select
                                            Next
                                            For Each dynBlkRefProp As DynamicBlockReferenceProperty In dynBlkRefPropColl
                                                Dim lname As String = dynBlkRefProp.PropertyName
                                                Select Case lname
                                                    Case "Umkehrstatus"
                                                        If flipState Then
                                                            dynBlkRefProp.Value = dynBlkRefProp.GetAllowedValues()(1)
                                                        Else
                                                            dynBlkRefProp.Value = dynBlkRefProp.GetAllowedValues()(0)
                                                        End If
                                                End Select
                                            Next
                                        End If

                                        ' hierdrin nach weiteren Inserts Suchen
                                        Dim tmpobjColl1 As New DBObjectCollection
                                        tmpObj.Explode(tmpobjColl1)
                                        For Each tmpObj1 As Entity In tmpobjColl1
                                            ms.AppendEntity(tmpObj1)
                                            myTA.AddNewlyCreatedDBObject(tmpObj1, True)
                                        Next

                                    Else
                                        ms.AppendEntity(tmpObj)
                                        myTA.AddNewlyCreatedDBObject(tmpObj, True)
                                    End If
                                Next
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Block nicht gefunden: " + pWindowBlockName, "", Nothing, MsgTypes.Alert Or MsgTypes.Log Or MsgTypes.MessageBox, False, Nothing)
                            End If
                        End If
                    Next
                    ' Commit is reached only when no entity threw, so layers, polylines, blocks
                    ' and exploded parts are kept together or not at all.
                    myTA.Commit()
                    erg = True
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ausführung von 'executeFunction'", ex, MsgTypes.Alert Or MsgTypes.Log Or MsgTypes.MessageBox, False)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while 'executeFunction'", ex, MsgTypes.Alert Or MsgTypes.Log Or MsgTypes.MessageBox, False)
                    End If
                    ' The transaction is disposed without Commit on the way out, which rolls back
                    ' this run's changes.
                    erg = False
                End Try

            End Using
        End Using
        Return erg
    End Function



    <Browsable(True)>
    <DisplayName("Fenster: Poly-Layername")>
    <Description("Layer for the polyline" + vbCrLf + "Layer, auf den die Polylinie kommt")>
    <Category("Function-Details")>
    Public Property WindowPolyLayerName As String
        Get
            ' Read once per run by executeFunction when the layers are created, so a change
            ' applies on the next run.
            Return pWindowPolyLayerName
        End Get
        Set(value As String)
            pWindowPolyLayerName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Fenster: Block-Name")>
    <Description("Name of block to be inserted" + vbCrLf + "Block der eingesetzt werden soll")>
    <Category("Function-Details")>
    Public Property windowBlockName As String
        Get
            Return pWindowBlockName
        End Get
        Set(value As String)
            pWindowBlockName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Fenster: Block-Layer")>
    <Description("Layer for the block" + vbCrLf + "Layer auf dem der block eingefügt wird")>
    <Category("Function-Details")>
    Public Property WindowBlockLayerName As String
        Get
            Return pWindowBlockLayerName
        End Get
        Set(value As String)
            pWindowBlockLayerName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Fenster: Value 2 Att")>
    <Description("AEC Values 2 Atts(AEC|Att;AEC|Att)" + vbCrLf + "AEC Werte zu Attributen (AEC|Att;AEC|Att")>
    <Category("Function-Details")>
    Public Property WindowVal2Att As String
        Get
            Return pWindowVal2Att
        End Get
        Set(value As String)
            ' Uses the SourceProperty|AttributeTag;… format; an empty string disables the mapping
            ' for windows.
            pWindowVal2Att = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Fenster: Breite")>
    <Description("Width of the Windowpolygon" + vbCrLf + "Breite des Fensterpolygons")>
    <Category("Function-Details")>
    Public Property windowWidth As Double
        Get
            Return pwindowWidth
        End Get
        Set(value As Double)
            ' Same role as doorWidth, for the window polyline.
            pwindowWidth = value
        End Set
    End Property



    <Browsable(True)>
    <DisplayName("Tür: Poly-Layername")>
    <Description("Layer for the polyline" + vbCrLf + "Layer, auf den die Polylinie kommt")>
    <Category("Function-Details")>
    Public Property doorPolyLayerName As String
        Get
            Return pDoorPolyLayerName
        End Get
        Set(value As String)
            pDoorPolyLayerName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Tür: Block-Name")>
    <Description("Name of block to be inserted" + vbCrLf + "Block der eingesetzt werden soll")>
    <Category("Function-Details")>
    Public Property doorBlockName As String
        Get
            Return pDoorBlockName
        End Get
        Set(value As String)
            pDoorBlockName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Tür: Block-Layer")>
    <Description("Layer for the block" + vbCrLf + "Layer auf dem der block eingefügt wird")>
    <Category("Function-Details")>
    Public Property doorBlockLayerName As String
        Get
            Return pDoorBlockLayerName
        End Get
        Set(value As String)
            pDoorBlockLayerName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Tür: Value 2 Att")>
    <Description("AEC Values 2 Atts(AEC|Att;AEC|Att)" + vbCrLf + "AEC Werte zu Attributen (AEC|Att;AEC|Att")>
    <Category("Function-Details")>
    Public Property doorVal2Att As String
        Get
            Return pDoorVal2Att
        End Get
        Set(value As String)
            pDoorVal2Att = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Tür: Breite")>
    <Description("Width of the doorpolygon" + vbCrLf + "Breite des Türpolygons")>
    <Category("Function-Details")>
    Public Property doorWidth As Double
        Get
            Return pDoorWidth
        End Get
        Set(value As Double)
            pDoorWidth = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Style-attribute")>
    <Description("Attribute to be filled with style" + vbCrLf + "Attribut in welches der Stil geschrieben wird")>
    <Category("Function-Details")>
    Public Property StilAtt As String
        Get
            Return pStilAtt
        End Get
        Set(value As String)
            ' Shared by doors and windows; an empty string stops the style name from being
            ' written.
            pStilAtt = value
        End Set
    End Property




    ''' <summary>
    ''' Searches the property sets attached to dbobj for PropertyName and returns the first value
    ''' found; if none has it, a door or window falls back to its own Width for "BREITE" or Height
    ''' for "HOEHE"/"HÖHE", otherwise "".
    ''' </summary>
    Public Shared Function GetValueFromPropertySetByName(PropertyName As String, dbobj As DBObject, ta As Transaction) As String
        ' Loop through all property sets attached to the object
        Dim propSetIds As ObjectIdCollection = AECPropData.PropertyDataServices.GetPropertySets(dbobj)
        For Each propSetId As ObjectId In propSetIds
            ' Open the property set
            Dim propSet As AECPropData.PropertySet = TryCast(ta.GetObject(propSetId, OpenMode.ForWrite, False, False), AECPropData.PropertySet)
            Try
                ' A set without that property name throws an AutoCAD runtime exception here, which
                ' is caught so the search goes on with the next set.
                Dim id As Integer = propSet.PropertyNameToId(PropertyName)
                If propSet.IsWriteEnabled Then
                    Return propSet.GetAt(id).ToString
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                GetValueFromPropertySetByName = ""
            End Try
        Next
        ' Only BREITE and HOEHE/HÖHE have a fallback, so with the default mapping STIL and
        ' STURZHÖHE stay empty unless a property set provides them.
        If TypeOf dbobj Is AECArch.Door Then
            Dim tmpArchOpening As AECArch.Door = dbobj
            If PropertyName.ToUpper = "BREITE" Then
                ' The Double is converted implicitly to String, e.g. Width 0.885 returns "0.885",
                ' which executeFunction then scales to "88.5".
                Return tmpArchOpening.Width
            End If
            If PropertyName.ToUpper = "HOEHE" OrElse PropertyName.ToUpper = "HÖHE" Then
                Return tmpArchOpening.Height
            End If
        End If
        If TypeOf dbobj Is AECArch.Window Then
            Dim tmpArchOpening As AECArch.Window = dbobj
            If PropertyName.ToUpper = "BREITE" Then
                Return tmpArchOpening.Width
            End If
            If PropertyName.ToUpper = "HOEHE" OrElse PropertyName.ToUpper = "HÖHE" Then
                Return tmpArchOpening.Height
            End If
        End If

        ' Other object types, or unmatched names, give an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Z is dropped, so polygon work in TORTERIOPolygon is purely 2D.
    ''' </summary>
    Public Function P3D2TORTERIOPnt(P3D As Point3d) As TORTERIOPoint
        Return New TORTERIOPoint(P3D.X, P3D.Y)
    End Function

    Public Function P3D2TORTERIOPnt(P2D As Point2d) As TORTERIOPoint
        Return New TORTERIOPoint(P2D.X, P2D.Y)
    End Function

    ''' <summary>
    ''' Z is set to 0, so the block insertion point from GetAnnPnt lies in the XY plane.
    ''' </summary>
    Public Function TORTERIOPntToP3D(TORTERIOPnt As TORTERIOPoint) As Point3d
        Return New Point3d(TORTERIOPnt.X, TORTERIOPnt.Y, 0)
    End Function

    Public Function TORTERIOPntToP2D(TORTERIOPnt As TORTERIOPoint) As Point2d
        Return New Point2d(TORTERIOPnt.X, TORTERIOPnt.Y)
    End Function


End Class
