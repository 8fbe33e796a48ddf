' Turns the AutoCAD Architecture spaces in model space into plain drawing objects: each space gets
' a new closed polyline for every ring of its base profile, and a label block whose attributes are
' filled from property set values. GenBlockFromMVBlock picks where the block goes. When it is
' false, the block sits at a point computed inside the space outline. When it is true, the block
' replaces each anchored multi-view block reference whose style is named RAUM, at that reference's
' position and rotation, and the reference is then erased. The public properties supply the layer
' names, the block name and the property-to-attribute map that executeFunction reads, and
' GetValueFromPropertySetByName fetches each value. All edits share one transaction, committed
' only after every model space entity has been handled.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.Aec.Constants

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports TORTERIO.GeomKernel

<Serializable()>
Public Class AcScriptObjects_CADDIV_ArchitectureSpace_To_CAD
    Inherits CBoxBase

    ''' <summary>
    ''' Layer for the generated polylines; executeFunction passes it to createLayer before the
    ''' entity loop, so a changed name takes effect on the next run.
    ''' </summary>
    Private pPolyLayerName As String = "ARRARAID-G-------0--"
    ''' <summary>
    ''' Layer for the inserted label blocks, prepared the same way as the polyline layer.
    ''' </summary>
    Private pBlockLayerName As String = "ARRAEINF-B-------0--"
    ''' <summary>
    ''' Name of the block definition to insert; no block is placed in either branch unless
    ''' getBlockDefByBlockName returns a valid id for it.
    ''' </summary>
    Private pBlockName As String = "AR_RA_RAUMBLOCK"
    ''' <summary>
    ''' Semicolon-separated pairs of property name and attribute name, written as
    ''' "Property|Attribute". An empty string means every attribute of the inserted block stays
    ''' blank.
    ''' </summary>
    Private pVal2Att As String = ""
    Private pPositionAttributeMVBlock As String = ""
    Private pPositionAttributeCADBlock As String = ""
    ''' <summary>
    ''' Chooses the label source: true places blocks from the anchored multi-view block references,
    ''' false places them at a computed point for each space. The polylines are created in both
    ''' cases.
    ''' </summary>
    Private pGenBlockFromMVBlock As Boolean = True

    Sub New()
    End Sub

#Region " Properties "
    ''' <summary>
    ''' Each localized text here and below is German when LanguageCodeShort starts with "DE" in any
    ''' case, and English otherwise.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Architecture Raum auf CAD"
            Else
                Return "Architecture Room to CAD"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Wandelt ArchitecturSpaces in Polylinie + Block"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Converts Architecturelements to Polyline + Block"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is picked from a per-language collection indexed by
            ' LanguageCodeAsInt.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ARCHDIV.Item(LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Architecture Raum auf CAD"
            Else
                Return "Architecture Room to CAD"
            End If
        End Get
    End Property

    Overrides Function AcScriptItemDescriptionsLong() As String
        Dim txt As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            txt = "Diese Funktion konvertiert Räume von Architecture nach CAD(Poly + block)."
            txt = txt & vbCrLf & "Erfordert AutoCAD Architecture."
        Else
            txt = "Converts Architecturespaces to CAD(Poly + Block)."
            txt = txt & vbCrLf & "Requires Autodesk Architecture."
        End If
        Return txt
    End Function

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.Xml.Serialization.XmlIgnore()> _
    <System.ComponentModel.Category("Global")> _
    Overrides ReadOnly Property missingBaseSoftwareName() As String
        Get
            ' Starts with the names of the required host products; an empty result means the
            ' running host qualifies.
            Dim retVal As String = "AutoCAD Architecture, AutoCAD MEP"
            Try

                Dim sProd As String = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.MachineRegistryProductRootKey
                ' The product name is read from the machine registry under the host's product root
                ' key.
                Dim ProductName As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" & sProd, "ProductName", "").ToString
                ' The upper-cased name must contain " MEP " or " ARCH". Any exception while
                ' reading the registry leaves the non-empty default in place.
                If ProductName.ToUpper.Contains(" MEP ") OrElse ProductName.ToUpper.Contains(" ARCH") Then

                    retVal = ""
                End If

            Catch ex As System.Exception

            End Try
            Return retVal
        End Get

    End Property

    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim retVal As Boolean = False
        Try

            ' Nothing in the try can fail, so this always reports success.
            retVal = True
        Catch ex As System.Exception
            Debug.Print("")
        End Try
        Return retVal
    End Function

    Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2018-11-26"
        End Get
    End Property

    Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2018-11-26"
        End Get
    End Property

    Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property

#End Region

#Region " Execute_Function "
    ''' <summary>
    ''' Runs the conversion over model space, returns False on any exception, and keeps the drawing
    ''' unchanged in that case.
    ''' </summary>
    Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim ret As Boolean = True

        Dim AcTA As Transaction = Nothing
        Dim doclock As DocumentLock = Nothing

        Try
            ' The transaction is started before the lock is taken, and the Finally block disposes
            ' them in that same order.
            AcTA = AcadDoc.TransactionManager.StartTransaction
            doclock = AcadDoc.LockDocument

            ' Model space is opened for write because polylines and block references are appended
            ' to it inside the loop.
            Dim BTR_MS As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcTA, AcadDoc.Database, OpenMode.ForWrite)
            Dim PolylinieLayer As ObjectId = CBoxToolsCAD.createLayer(AcTA, AcadDoc.Database, pPolyLayerName, False)
            Dim BlockLayer As ObjectId = CBoxToolsCAD.createLayer(AcTA, AcadDoc.Database, pBlockLayerName, False)

            For Each ID As ObjectId In BTR_MS

                ' The last two arguments skip erased objects and force-open entities on locked
                ' layers, so spaces and tags on locked layers are converted too.
                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = CType(AcTA.GetObject(ID, OpenMode.ForWrite, False, True), Autodesk.AutoCAD.DatabaseServices.Entity)

                'Architecture Space --> Block + Polylinie
                If TypeOf ent Is Autodesk.Aec.Arch.DatabaseServices.Space Then

                    Dim Raum As Autodesk.Aec.Arch.DatabaseServices.Space = CType(ent, Autodesk.Aec.Arch.DatabaseServices.Space)
                    ' The base curve is cast to Polyline; a space whose base curve is another
                    ' curve type throws here, and the whole run is rolled back.
                    Dim RaumExakt As Polyline = CType(Raum.BaseCurve, Polyline)
                    RaumExakt.LayerId = PolylinieLayer
                    RaumExakt.Closed = True

                    ' A space whose profile has several rings, such as an outline with a hole,
                    ' yields one polyline per ring.
                    For Each ring As Autodesk.Aec.Geometry.Ring In Raum.BaseProfile.Rings
                        Dim RaumPoly As Polyline = New Polyline
                        ' The first vertex takes the start point and bulge of segment 0; the loop
                        ' below supplies the remaining vertices.
                        RaumPoly.AddVertexAt(0, ring.Segments.Item(0).StartPoint, ring.Segments.Item(0).Bulge, 0.0, 0.0)
                        For z = 0 To ring.SegmentCount - 2
                            ' Each later vertex sits at the end of segment z and carries the bulge
                            ' of the following segment, because a polyline bulge shapes the
                            ' segment that starts at its vertex. The last segment ends on the
                            ' start point, so it gets no vertex: Closed draws it with the bulge of
                            ' the last vertex. With 4 segments this gives 4 vertices.
                            RaumPoly.AddVertexAt(z + 1, ring.Segments.Item(z).EndPoint, ring.Segments.Item(z + 1).Bulge, 0.0, 0.0)
                        Next
                        RaumPoly.LayerId = PolylinieLayer
                        RaumPoly.Closed = True
                        ' Ring coordinates are in the space's own coordinate system, so the
                        ' polyline is moved into world coordinates with the space's Ecs matrix.
                        RaumPoly.TransformBy(Raum.Ecs)

                        ' A new entity must be both appended and registered with the transaction,
                        ' or it would not be committed with the others.
                        BTR_MS.AppendEntity(RaumPoly)
                        AcTA.AddNewlyCreatedDBObject(RaumPoly, True)
                    Next

                    If Not pGenBlockFromMVBlock Then

                        ' Builds a point-only polygon from the base curve vertices with Z set to
                        ' 0; bulges are not carried over, so arcs count as straight edges when the
                        ' label point is computed.
                        Dim Polyg As GeomKernel.TORTERIOPolygon = New GeomKernel.TORTERIOPolygon
                        For i = 0 To RaumExakt.NumberOfVertices - 1
                            Polyg.Points.Add(New TORTERIOPoint(RaumExakt.GetPoint3dAt(i).X, RaumExakt.GetPoint3dAt(i).Y, 0.0))
                        Next

                        ' The tolerance is set on the type, so it stays in effect for later
                        ' callers of TORTERIOMath.
                        TORTERIOMath.Tolerance = 0.01
                        ' The returned point is where the label block is inserted; when the helper
                        ' returns Nothing, this space gets no block.
                        Dim pInSchriftAP As TORTERIOPoint = TORTERIOMath.GetPolygonAnnpoint(Polyg, Nothing)

                        If Not pInSchriftAP Is Nothing Then
                            'Insert Roombubble Block
                            If CBoxToolsCAD.getBlockDefByBlockName(pBlockName, True, True, AcadDoc.Database, AcTA).IsValid Then

                                ' Inserted at the computed point with Z = 0, unit scale and no
                                ' rotation, then reopened for write so its attributes can be
                                ' changed.
                                Dim RoomBlock As BlockReference = CType(AcTA.GetObject(TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(AcTA, BTR_MS, pBlockName, New Point3d(pInSchriftAP.x, pInSchriftAP.y, 0.0), BlockLayer, New Scale3d(1.0, 1.0, 1.0), 0.0, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error), OpenMode.ForWrite), BlockReference)

                                ' Every attribute is cleared first, so attributes not named in the
                                ' map end up empty instead of keeping their defined defaults.
                                For Each attInstRefId As ObjectId In RoomBlock.AttributeCollection

                                    Dim attInstRef As AttributeReference = CType(AcTA.GetObject(attInstRefId, OpenMode.ForWrite), AttributeReference)
                                    attInstRef.TextString = ""

                                Next
                                If Not pVal2Att = String.Empty Then
                                    ' For "Number|NO;Area|R-FLAECHE" this gives two pairs. Entries
                                    ' without "|" are skipped, and only the first two
                                    ' "|"-separated parts of an entry are used.
                                    For Each Val2Att As String In pVal2Att.Split(";".ToCharArray)
                                        If Val2Att.Contains("|") Then
                                            Dim PropertyName As String = Val2Att.Split("|".ToCharArray)(0)
                                            Dim AttName As String = Val2Att.Split("|".ToCharArray)(1)
                                            ' In this branch the values come from the property
                                            ' sets attached to the space itself.
                                            Dim EntPropVal As String = GetValueFromPropertySetByName(PropertyName, Raum, AcTA)
                                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcTA, RoomBlock.AttributeCollection, AttName, EntPropVal, False, False)
                                        End If
                                    Next
                                End If

                            End If
                        End If
                    End If


                    'MV change to Block + Poly
                ElseIf TypeOf ent Is Autodesk.Aec.DatabaseServices.MultiViewBlockReference Then

                    ' With the flag off, multi-view block references are left untouched.
                    If pGenBlockFromMVBlock Then
                        Dim RaumTag As Autodesk.Aec.DatabaseServices.MultiViewBlockReference = CType(ent, Autodesk.Aec.DatabaseServices.MultiViewBlockReference)

                        If RaumTag.AnchorId.IsValid Then
                            ' Only references whose anchor is an AnchorExtendedTagToEntity are
                            ' handled; other anchors, or none, leave the reference as it is.
                            If TypeOf AcTA.GetObject(RaumTag.AnchorId, OpenMode.ForWrite) Is Autodesk.Aec.PropertyData.DatabaseServices.AnchorExtendedTagToEntity Then
                                Dim anchor As Autodesk.Aec.PropertyData.DatabaseServices.AnchorExtendedTagToEntity = _
                                    CType(AcTA.GetObject(RaumTag.AnchorId, OpenMode.ForWrite), Autodesk.Aec.PropertyData.DatabaseServices.AnchorExtendedTagToEntity)
                                ' The anchored entity is the source of the attribute values below,
                                ' not the reference itself.
                                Dim anchTarg As Autodesk.AutoCAD.DatabaseServices.Entity = CType(AcTA.GetObject(anchor.ReferencedEntityId, OpenMode.ForWrite, False, True), Autodesk.AutoCAD.DatabaseServices.Entity)


                                Dim mvBlockDef As MultiViewBlockDefinition = CType(AcTA.GetObject(RaumTag.StyleId, OpenMode.ForRead), MultiViewBlockDefinition)

                                ' The style name is compared in upper case, so any casing of RAUM
                                ' matches.
                                If mvBlockDef.Name.ToUpper = "RAUM" Then

                                    If CBoxToolsCAD.getBlockDefByBlockName(pBlockName, True, True, AcadDoc.Database, AcTA).IsValid Then

                                        ' The block takes the reference's StartPoint and Rotation,
                                        ' so the label keeps the position and direction of the
                                        ' object it replaces.
                                        Dim RoomBlock As BlockReference = CType(AcTA.GetObject(TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(AcTA, BTR_MS, pBlockName, RaumTag.StartPoint, BlockLayer, New Scale3d(1.0, 1.0, 1.0), RaumTag.Rotation, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error), OpenMode.ForWrite), BlockReference)
                                        ' Dynamic properties are matched by exact name; any other
                                        ' properties, and non-dynamic blocks, are left as
                                        ' inserted.
                                        If RoomBlock.IsDynamicBlock Then

                                            Dim propertyCollection As DynamicBlockReferencePropertyCollection = RoomBlock.DynamicBlockReferencePropertyCollection

                                            For Each _prop As Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferenceProperty In propertyCollection
                                                Select Case _prop.PropertyName
                                                    Case "Position2 X"
                                                        _prop.Value = -0.4 '-0.40
                                                    Case "Position2 Y"
                                                        _prop.Value = -0.16 '-0.16
                                                    Case "Sichtbarkeit"
                                                        ' The visibility is set to the third allowed value;
                                                        ' a block offering fewer than three values throws,
                                                        ' and the run is rolled back.
                                                        _prop.Value = _prop.GetAllowedValues(2)
                                                End Select

                                            Next
                                        End If


                                        ' Attributes are blanked for the same reason as in the
                                        ' space branch.
                                        For Each attInstRefId As ObjectId In RoomBlock.AttributeCollection

                                            Dim attInstRef As AttributeReference = CType(AcTA.GetObject(attInstRefId, OpenMode.ForWrite), AttributeReference)
                                            attInstRef.TextString = ""

                                        Next

                                        If Not pVal2Att = String.Empty Then
                                            For Each Val2Att As String In pVal2Att.Split(";".ToCharArray)
                                                If Val2Att.Contains("|") Then
                                                    Dim PropertyName As String = Val2Att.Split("|".ToCharArray)(0)
                                                    Dim AttName As String = Val2Att.Split("|".ToCharArray)(1)
                                                    Dim EntPropVal As String = GetValueFromPropertySetByName(PropertyName, anchTarg, AcTA)
                                                    ' The attribute name is matched without regard to
                                                    ' case; the same holds for the check below.
                                                    If AttName.ToUpper = "R-FLAECHE" AndAlso IsNumeric(EntPropVal) Then
                                                        ' Turns an area of 23.456 into "23.46m2". The parse
                                                        ' and the format both follow the current culture;
                                                        ' an empty or non-numeric value is written as it is.
                                                        EntPropVal = CType(EntPropVal, Double).ToString("0.00") & "m2"
                                                    End If
                                                    If AttName.ToUpper = "R-UMFANG" AndAlso IsNumeric(EntPropVal) Then
                                                        ' Same culture-dependent parse as the area, giving
                                                        ' for example "41.20m".
                                                        EntPropVal = CType(EntPropVal, Double).ToString("0.00") & "m"
                                                    End If
                                                    ' Each pair writes its value into the attribute
                                                    ' named in the map.
                                                    TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcTA, RoomBlock.AttributeCollection, AttName, EntPropVal, False, False)
                                                End If
                                            Next
                                        End If


                                        ' The tag is erased only once its label is placed.
                                        RaumTag.Erase()

                                    Else
                                        ' When the block definition is missing, an error message
                                        ' is logged and the reference is kept, so it is not lost
                                        ' without a replacement.
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Blockdefinition nicht verfügbar(" & pBlockName & ")", "AcScriptObjects_CADDIV_ArchitectureSpace_To_CAD", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                    End If

                                End If
                            End If
                        End If
                    End If

                End If
            Next

            ' Commit happens once, after the loop. An exception anywhere skips it, and disposing
            ' the uncommitted transaction in Finally discards every change made in this run.
            AcTA.Commit()

            ret = True
        Catch ex As System.Exception
            ' The message language follows the same "DE" prefix test as the display texts.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ausführung von 'executeFunction'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while 'executeFunction'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End If
            ret = False
        Finally
            ' Dispose runs on both the success and failure paths, so the document lock is always
            ' released after the transaction.
            If AcTA IsNot Nothing Then AcTA.Dispose()
            If doclock IsNot Nothing Then doclock.Dispose()
        End Try

        Return ret
    End Function

#End Region

#Region " Properties "


    ''' <summary>
    ''' This and the following settings appear in the property grid under "Function-Details". Their
    ''' setters accept any value without checking it.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Poly-Layername")> _
    <System.ComponentModel.Description("Layer for the polyline" & vbCrLf & "Layer, auf den die Polylinie kommt")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property PolyLayerName() As String
        Get
            Return pPolyLayerName
        End Get
        Set(ByVal value As String)
            pPolyLayerName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block-Name")> _
    <System.ComponentModel.Description("Name of block to be inserted" & vbCrLf & "Block der eingesetzt werden soll")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockName() As String
        Get
            Return pBlockName
        End Get
        Set(ByVal value As String)
            pBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block-Layer")> _
    <System.ComponentModel.Description("Layer for the block" & vbCrLf & "Layer auf dem der block eingefügt wird")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockLayerName() As String
        Get
            Return pBlockLayerName
        End Get
        Set(ByVal value As String)
            pBlockLayerName = value
        End Set
    End Property

    ''' <summary>
    ''' The value is split on ";" and "|" by executeFunction, so the property itself does no
    ''' parsing.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Value 2 Att")> _
    <System.ComponentModel.Description("AEC Values 2 Atts(AEC|Att;AEC|Att)" & vbCrLf & "AEC Werte zu Attributen (AEC|Att;AEC|Att")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property Val2Att() As String
        Get
            Return pVal2Att
        End Get
        Set(ByVal value As String)
            pVal2Att = value
        End Set
    End Property

    ''' <summary>
    ''' Switches executeFunction between the computed-point and multi-view-reference label
    ''' placement.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block from MV-Block")> _
    <System.ComponentModel.Description("Generate roomblock @ MV-BlockPosition" & vbCrLf & "Raumblock aus MV-Block generieren")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property GenBlockFromMVBlock() As Boolean
        Get
            Return pGenBlockFromMVBlock
        End Get
        Set(ByVal value As Boolean)
            pGenBlockFromMVBlock = value
        End Set
    End Property

    ''' <summary>
    ''' Walks the property sets attached to dbobj in order and returns the value, as text, from the
    ''' first set that knows PropertyName and is write-enabled; returns "" when no set matches.
    ''' </summary>
    Public Shared Function GetValueFromPropertySetByName(ByVal PropertyName As String, ByVal dbobj As DBObject, ByVal ta As Transaction) As String
        For Each IdPropertySet As ObjectId In PropertyDataServices.GetPropertySets(dbobj)
            ' Each set is opened for write through the caller's transaction, so it stays bound to
            ' that transaction's lifetime.
            Dim PropertySetInstance As PropertySet = TryCast(ta.GetObject(IdPropertySet, OpenMode.ForWrite, False, False), PropertySet)
            Try
                ' A set that lacks the property raises an AutoCAD runtime exception here, and the
                ' Catch below moves on to the next set.
                Dim propId As Integer = PropertySetInstance.PropertyNameToId(PropertyName)
                If PropertySetInstance.IsWriteEnabled = True Then
                    Return PropertySetInstance.GetAt(propId).ToString
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' Setting the function's value does not leave the loop, and the final Return below
                ' also yields "" when nothing matches.
                GetValueFromPropertySetByName = ""
            End Try
        Next
        Return ""
    End Function

#End Region

End Class
