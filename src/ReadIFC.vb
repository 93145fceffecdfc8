' Reads an IFC file through Xbim and turns the elements of each building storey into
' TorterioPolygon outlines, grouped by element category. ReadIFC2D opens the model and collects
' each storey's descendants through GetAllElementsStoreyChilds and the recursive
' GetChildrenFromViewModel. For each product with a representation it builds a TorterioIfcElement
' and sends every IfcRepresentation through IfcRepresentaionToPolys and
' IfcRepresentaionItemToPolys. These dispatch by item type to the extruded-solid, mapped-item,
' brep, composite-curve and surface-model converters. Each converter receives the product's world
' matrix from a TransformGraph and applies it to every point, and mapped items add their own
' mapping matrix on top. Each storey is given an extra 500000 of Y offset, recorded on its
' elements, and failures are reported in modal message boxes.
Imports TORTERIO_GeomKernCAD
Imports TORTERIO.IFCMath
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc
Imports Xbim.Ifc.ViewModels
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.GeometricModelResource
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.TopologyResource
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc4.Interfaces
Imports Xbim.ModelGeometry.Scene

''' <summary>
''' Holds only Shared functions and no fields, so each call works solely on its arguments and on the
''' model that ReadIFC2D opens.
''' </summary>
Public Class ReadIFC

    ''' <summary>
    ''' Maps every storey in the store to the distinct entities found anywhere beneath it in the
    ''' spatial tree. Storey entities are left out of the lists, but elements inside a nested storey
    ''' are still gathered, so such an element appears in its own storey's list and in the list of
    ''' each enclosing storey.
    ''' </summary>
    Public Shared Function GetAllElementsStoreyChilds(ifcstore As Xbim.Ifc.IfcStore) As Dictionary(Of Xbim.Ifc4.Interfaces.IIfcBuildingStorey, List(Of Xbim.Common.IPersistEntity))

        Dim ls As New Dictionary(Of IIfcBuildingStorey, List(Of Xbim.Common.IPersistEntity))

        ' The enumeration order of this query decides the key order of the returned dictionary,
        ' and with it the order in which ReadIFC2D assigns Y offsets.
        Dim bldstoreys = ifcstore.Instances.OfType(Of IIfcBuildingStorey)
        For Each currentstorey As IIfcBuildingStorey In bldstoreys


            ' The view model is rooted at the storey with no parent, so the walk starts at this
            ' storey and does not climb above it.
            Dim structureViewModel = New SpatialViewModel(currentstorey, Nothing)

            'get list of spatialviewmodel objects and their children - children are only elements, but no other storeyobjects etc.
            Dim result = GetChildrenFromViewModel(structureViewModel)

            ' The iterator is lazy and only runs here. Distinct drops an entity reached more than
            ' once through the tree.
            Dim distinctList = result.Distinct.ToList

            ls.Add(currentstorey, distinctList)

        Next

        Return ls

    End Function

    ''' <summary>
    ''' Method to read IFC file to 2D (using only x and y part of coordinates - no matrix usage)
    ''' </summary>
    Public Shared Function ReadIFC2D(filename As String, Optional typeFilter As List(Of Type) = Nothing) As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
        ' Creating the result before the Try means that, when the outer catch fires, the caller
        ' still gets whatever was collected up to the failure (possibly an empty dictionary),
        ' never Nothing.
        ReadIFC2D = New Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
        Try

            ' Records every product that passes the type filter by runtime type and then
            ' EntityLabel, so a product listed under several storeys is stored once.
            Dim ifcdict As New Dictionary(Of Type, Dictionary(Of Integer, IfcProduct))

            Dim m As IfcStore = IfcStore.Open(filename)

            ' SingleOrDefault throws when the file holds more than one Ifc2x3 IfcProject. That
            ' exception ends the whole import through the outer catch.
            Dim project As Xbim.Ifc2x3.Kernel.IfcProject = m.Instances.OfType(Of Xbim.Ifc2x3.Kernel.IfcProject)().SingleOrDefault()

            '#1293 = IFCPROJECT('1iDw$f9515ewNmr9ypCk7v',$,'Test2',$,$,$,'Kein Projekt vorhanden',(#7),#1290)

            'alle spatials durchgehen und eigenen punkt mit höhenangabe festlegen
            Dim allStoreyChilds = GetAllElementsStoreyChilds(m)

            'storeyOffsetY - alle elemente von einem geschoss bekommen diese y-verschiebung - so können mehrere geschosse in die zeichnungsebene verschoben werden und sind so übersichtlicher
            Dim storeyOffsetY As Double = 0.0

            'alle Geschossebenen durchgehen
            'die enthaltenen elemente werden mit Geschoss-Offsets gelegt (pro Geschoss)
            For Each currentStorey As IIfcBuildingStorey In allStoreyChilds.Keys

                ' The lists come straight from GetAllElementsStoreyChilds, so the same product can
                ' be met again under a later storey and then yields a second element with the
                ' later storey's Y offset.
                Dim childs = allStoreyChilds(currentStorey)

                ' The transform graph is rebuilt with all products for every storey, so
                ' graph(product) normally finds a node without the fallback below.
                Dim graph As New TransformGraph(m)
                graph.AddAllProducts()

                ' A Nothing list makes the comparison Nothing, which counts as False, so the
                ' storey is skipped but still advances the offset.
                If childs?.Count > 0 Then

                    For Each childEntity As Object In childs
                        Try
                            ' The Object-to-IfcProduct conversion is implicit. Any child that is
                            ' not an Ifc2x3 IfcProduct throws here and ends up in the per-product
                            ' catch.
                            Dim product As IfcProduct = childEntity

                            'welche typen sollen exportiert werden?
                            ' With typeFilter Nothing or empty, neither side is True, so every
                            ' type passes. Otherwise only the exact runtime types in the list
                            ' pass, and subclasses are not matched.
                            If typeFilter?.Contains(product.GetType) = False AndAlso typeFilter?.Count > 0 Then
                                'nicht diesen Typ erstellen
                                Continue For
                            End If

                            If Not ifcdict.ContainsKey(product.GetType()) Then
                                ifcdict.Add(product.GetType(), New Dictionary(Of Integer, Xbim.Ifc2x3.Kernel.IfcProduct))
                            End If

                            If Not ifcdict.Item(product.GetType()).ContainsKey(product.EntityLabel) Then
                                ifcdict.Item(product.GetType()).Add(product.EntityLabel, product)
                            End If

                            ' Products without a representation still enter ifcdict but get no
                            ' TorterioIfcElement.
                            If product?.Representation IsNot Nothing Then

                                Dim trafo = graph(product)

                                ' When the prebuilt graph has no node, the product is added on its
                                ' own. If there is still no node, the product is skipped silently.
                                If trafo Is Nothing Then
                                    graph.AddProduct(product)
                                    trafo = graph(product)
                                    If trafo Is Nothing Then Continue For
                                End If

                                Dim newIFCelement As New TorterioIfcElement()
                                ' X is always 0 and Y grows per storey, so the first storey gets
                                ' 0, the second 500000, the third 1000000.
                                newIFCelement.StoreyXOffset = 0
                                newIFCelement.StoreyYOffset = storeyOffsetY

                                newIFCelement.Properties = IFCHelper.GetProductProperties(product)

                                newIFCelement.Friendlyname = product.FriendlyName
                                newIFCelement.IFCTypename = product.ToString()
                                ' Keeps only the text after the last '.'. If there is no dot,
                                ' LastIndexOf gives -1, the start index becomes 0 and the whole
                                ' string is kept.
                                newIFCelement.IFCTypename = newIFCelement.IFCTypename.Substring(newIFCelement.IFCTypename.LastIndexOf(".") + 1)

                                'zu geschoss ebene zuordnen
                                If allStoreyChilds?.Count > 0 Then
                                    ' This finds the storey whose child list holds this very
                                    ' instance, compared by reference, and stores that storey's
                                    ' GlobalId on the element. The first such storey wins.
                                    For Each treeElement As KeyValuePair(Of IIfcBuildingStorey, List(Of Xbim.Common.IPersistEntity)) In allStoreyChilds
                                        If treeElement.Value?.Count > 0 Then
                                            For Each element As IPersistEntity In treeElement.Value
                                                If product Is element Then
                                                    newIFCelement.Properties.Add("TORTERIO_BUILDING_STOREY", "")
                                                    newIFCelement.Properties("TORTERIO_BUILDING_STOREY") = treeElement.Key.GlobalId.ToString
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ' Once one storey has supplied the key, the outer loop
                                        ' ends so that no later storey can overwrite it.
                                        If newIFCelement.Properties.ContainsKey("TORTERIO_BUILDING_STOREY") Then Exit For
                                    Next
                                End If

                                If product.GlobalId.ToString = "3OwWiRDaz4M90BVKSG3FaJ" Then
                                    Debug.Print("")
                                End If

                                ' EntityLabel is the instance number of the entity in the model,
                                ' so it identifies the element within this file.
                                newIFCelement.IFCID = product.EntityLabel

                                newIFCelement.Properties.Add("Globalid", product.GlobalId.ToString)

                                ' The key is the runtime type's full name from its last '.'
                                ' onward, including the dot. For example,
                                ' Xbim.Ifc2x3.SharedBldgElements.IfcDoor gives ".IfcDoor".
                                ' Matching is therefore by simple class name, and a subtype needs
                                ' its own Case, as IfcWallStandardCase has.
                                Select Case product.GetType().FullName.Substring(product.GetType().FullName.LastIndexOf("."))
                                    Case GetType(IfcDoor).FullName.Substring(GetType(IfcDoor).FullName.LastIndexOf("."))
                                        newIFCelement.ElementType = IFCHelper.ElementType.Door
                                        ' Name and Description are nullable, and ToString on an
                                        ' unset nullable gives an empty string, so missing values
                                        ' are stored as "".
                                        newIFCelement.Properties.Add("Name", product.Name.ToString)
                                        newIFCelement.Properties.Add("FriendlyName", product.FriendlyName)
                                        newIFCelement.Properties.Add("Description", product.Description.ToString)
                                    Case GetType(IfcWindow).FullName.Substring(GetType(IfcWindow).FullName.LastIndexOf("."))
                                        newIFCelement.ElementType = IFCHelper.ElementType.Window
                                        newIFCelement.Properties.Add("Name", product.Name.ToString)
                                        newIFCelement.Properties.Add("FriendlyName", product.FriendlyName)
                                        newIFCelement.Properties.Add("Description", product.Description.ToString)
                                    Case GetType(IfcSpace).FullName.Substring(GetType(IfcSpace).FullName.LastIndexOf("."))
                                        ' LongName.Value throws when LongName is unset. The empty
                                        ' catch keeps the element as a Space with the properties
                                        ' added before the failure.
                                        Try
                                            newIFCelement.ElementType = IFCHelper.ElementType.Space
                                            newIFCelement.Properties.Add("Name", product.Name.ToString)
                                            newIFCelement.Properties.Add("FriendlyName", product.FriendlyName)
                                            newIFCelement.Properties.Add("Description", product.Description.ToString)

                                            Dim spaceElement As IfcSpace = product

                                            newIFCelement.Properties.Add("LongName", spaceElement.LongName.Value)

                                        Catch ex As Exception

                                        End Try
                                    Case GetType(IfcWall).FullName.Substring(GetType(IfcWall).FullName.LastIndexOf("."))
                                        newIFCelement.ElementType = IFCHelper.ElementType.Wall
                                    Case GetType(IfcWallStandardCase).FullName.Substring(GetType(IfcWallStandardCase).FullName.LastIndexOf("."))
                                        newIFCelement.ElementType = IFCHelper.ElementType.Wall
                                    Case Else
                                        ' Every product type not listed above, such as slabs,
                                        ' columns or stairs, falls into this group.
                                        newIFCelement.ElementType = IFCHelper.ElementType.ElementProxy

                                End Select

                                ' The same world matrix, built from the product's placement chain,
                                ' is handed to every converter of this product.
                                Dim matrix = graph(product).WorldMatrix()

                                'representations
                                'IfcProductRepresentation - koennen mehrere vorhanden sein
                                'IfcRepresentation - koennen mehrere vorhanden sein
                                'IfcRepresentationItems - koennen mehrere vorhanden sein
                                For Each ir As IfcRepresentation In product.Representation.Representations

                                    Dim polys As List(Of TorterioPolygon) = IfcRepresentaionToPolys(product, ir, matrix)

                                    If polys?.Count > 0 Then

                                        newIFCelement.Polygons.AddRange(polys)

                                    End If
                                Next

                                ' Result lists are created lazily, so the dictionary only has keys
                                ' for categories that produced at least one element.
                                If Not ReadIFC2D.ContainsKey(newIFCelement.ElementType) Then
                                    ReadIFC2D.Add(newIFCelement.ElementType, New List(Of TorterioIfcElement))
                                End If
                                ReadIFC2D.Item(newIFCelement.ElementType).Add(newIFCelement)
                            End If


                        Catch ex As Exception
                            ' A failing product shows its own modal box and is left out, then the
                            ' loop goes on with the next child of the same storey.
                            MsgBox("Fehler beim Erstellen eines Produkts!" & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)
                            Continue For
                        End Try

                    Next

                End If

                ' The increment also runs for storeys without children, so the n-th storey in key
                ' order (counting from 0) is placed at n times 500000.
                storeyOffsetY += 500000.0
            Next

            ' The store is released here, after every element has read what it needs from the
            ' model.
            m.Dispose()

        Catch ex As Exception

            ' Any failure outside the per-product handler, such as opening the file, ends the
            ' import and returns the partial result.
            MsgBox("Fehler beim Import!" & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)

        End Try

    End Function

    ''' <summary>
    ''' Concatenates the polygons of every non-null item of one representation, in item order. The
    ''' result is an empty list rather than Nothing when nothing converts.
    ''' </summary>
    Public Shared Function IfcRepresentaionToPolys(product As IfcProduct, representationItem As IfcRepresentation, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        IfcRepresentaionToPolys = New List(Of TorterioPolygon)

        If Not representationItem Is Nothing Then

            For Each item As Object In representationItem.Items
                If Not item Is Nothing Then

                    Dim polys As List(Of TorterioPolygon) = IfcRepresentaionItemToPolys(product, item, matrix)

                    If polys?.Count > 0 Then
                        IfcRepresentaionToPolys.AddRange(polys)

                    End If

                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Chooses a converter by the item's runtime type, checked from top to bottom, and appends its
    ''' polygons. Types with no branch add nothing, so the returned list can be empty but is never
    ''' Nothing.
    ''' </summary>
    Public Shared Function IfcRepresentaionItemToPolys(product As IfcProduct, item As IfcRepresentationItem, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        IfcRepresentaionItemToPolys = New List(Of TorterioPolygon)

        If product.GlobalId.ToString = "2kpIR1toPiGQqMnfQqosa5" Then
            Debug.Print("XXX")
        End If

        If Not item Is Nothing Then
            If TypeOf item Is IIfcExtrudedAreaSolid Then
                ' Converters can return Nothing (IfcMappedItemToPolys on any error, IfcBrepToPolys
                ' when the brep has no faces), and the ?.Count test skips those results as well as
                ' empty lists.
                Dim polys As List(Of TorterioPolygon) = IfcAreaSolidToPolys(product, item, matrix)
                If polys?.Count > 0 Then
                    IfcRepresentaionItemToPolys.AddRange(polys)
                End If
            ElseIf TypeOf item Is IIfcMappedItem Then
                Dim polys As List(Of TorterioPolygon) = IfcMappedItemToPolys(product, item, matrix)
                If polys?.Count > 0 Then
                    IfcRepresentaionItemToPolys.AddRange(polys)
                End If
            ElseIf TypeOf item Is IIfcPolyline Then
            ElseIf TypeOf item Is IIfcFacetedBrep Then
                Dim polys As List(Of TorterioPolygon) = IfcBrepToPolys(product, item, matrix)
                If polys?.Count > 0 Then
                    IfcRepresentaionItemToPolys.AddRange(polys)
                End If
            ElseIf TypeOf item Is IfcCompositeCurve Then
                Dim polys As List(Of TorterioPolygon) = IfcCompositeCurveToPolys(product, item, matrix)
                If polys?.Count > 0 Then
                    IfcRepresentaionItemToPolys.AddRange(polys)
                End If
            ElseIf TypeOf item Is IfcTrimmedCurve Then
            ElseIf TypeOf item Is IfcShellBasedSurfaceModel Then
                Dim polys As List(Of TorterioPolygon) = IfcShellBasedSurfaceModelToPolys(product, item, matrix)
                If polys?.Count > 0 Then
                    IfcRepresentaionItemToPolys.AddRange(polys)
                End If
            ElseIf TypeOf item Is IfcBooleanClippingResult Then
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds one polygon from a polyline by transforming each point with the matrix. A point is
    ''' dropped when IFCMath.CmpPoint, with tolerance 0.001, matches it to the last kept point. Only
    ''' neighbouring points are compared, so a closing point equal to the first one stays. The
    ''' result is never Nothing, though it can hold no points.
    ''' </summary>
    Public Shared Function IfcPolyToPolys(poly As IIfcPolyline, matrix As XbimMatrix3D) As TorterioPolygon
        IfcPolyToPolys = New TorterioPolygon
        Dim polyPoints As New List(Of XbimPoint3D)

        For Each cartP As IIfcCartesianPoint In poly.Points
            Dim p As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(cartP))
            If polyPoints.Count = 0 OrElse Not IFCMath.CmpPoint(p, polyPoints(polyPoints.Count - 1), 0.001) Then
                polyPoints.Add(p)
            End If

        Next

        IfcPolyToPolys.AddPoints(polyPoints)
    End Function

    ''' <summary>
    ''' Produces the outline of the swept profile only: depth and direction do not change the
    ''' points. Only these profile kinds give polygons: arbitrary closed (composite or polyline
    ''' outer curve), rectangle, circle and I-shape. Any other profile returns an empty list.
    ''' </summary>
    Public Shared Function IfcAreaSolidToPolys(product As IfcProduct, areaSolid As IIfcExtrudedAreaSolid, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        IfcAreaSolidToPolys = New List(Of TorterioPolygon)

        'dir zu width und depth bestimmen
        Dim vpath As XbimVector3D = XbimVector3D.Multiply(areaSolid.Depth, IFCHelper.Convert.IFCDirectionToVector3d(areaSolid.ExtrudedDirection))

        ' zmatrix takes only the X and Y of the solid's Position location as translation and is
        ' combined with the incoming matrix. The Position's Z and its axis directions are not
        ' applied.
        Dim zmatrix As New XbimMatrix3D
        zmatrix.OffsetX = areaSolid.Position.Location.X
        zmatrix.OffsetY = areaSolid.Position.Location.Y
        zmatrix *= matrix

        If TypeOf areaSolid.SweptArea Is IfcArbitraryClosedProfileDef Then

            'arbitrary closed Profile

            'einzelne punkte extrahieren und der reihe nach erzeugen
            'dabei die werte von der matrix verwenden pro Punkt - aber nur x und y - z wird 0.0 verwendet

            Dim ifcProfile As IfcArbitraryClosedProfileDef = areaSolid.SweptArea

            ' Only OuterCurve is read, so for a profile with voids the inner curves add nothing.
            ' Outer curves other than composite curves and polylines give no polygon.
            If TypeOf ifcProfile.OuterCurve Is IfcCompositeCurve Then

                Dim polys As List(Of TorterioPolygon) = IfcCompositeCurveToPolys(product, ifcProfile.OuterCurve, zmatrix)
                If polys?.Count > 0 Then
                    IfcAreaSolidToPolys.AddRange(polys)
                End If

            ElseIf TypeOf ifcProfile.OuterCurve Is IfcPolyline Then
                Dim newPolygon As TorterioPolygon = IfcPolyToPolys(CType(ifcProfile.OuterCurve, IfcPolyline), zmatrix)

                If newPolygon IsNot Nothing Then
                    IfcAreaSolidToPolys.Add(newPolygon)
                End If
            End If

        ElseIf TypeOf areaSolid.SweptArea Is IfcRectangleProfileDef Then
            'Profile Problem mit Location -Location wirkt auf Z Richtung(Extruded Wert) ??
            '767#=IFCEXTRUDEDAREASOLID(#765,#766,#12,79.99638);
            Dim rect As IfcRectangleProfileDef = areaSolid.SweptArea
            ' Corners are laid around the profile's own location with half sizes, and the
            ' profile's rotation is not applied. For example, XDim 4, YDim 2 and location (10,5)
            ' give corners (8,4), (12,4), (12,6) and (8,6) before zmatrix is applied.
            Dim location As XbimPoint3D = IFCHelper.Convert.IFCCartPointToIfcPoint3d(rect.Position.Location)
            Dim l As Double = rect.XDim.Value
            Dim w As Double = rect.YDim.Value
            Dim p1 As XbimPoint3D = New XbimPoint3D(location.X - l / 2.0, location.Y - w / 2.0, location.Z)
            Dim p2 As XbimPoint3D = New XbimPoint3D(location.X + l / 2.0, location.Y - w / 2.0, location.Z)
            Dim p3 As XbimPoint3D = New XbimPoint3D(location.X + l / 2.0, location.Y + w / 2.0, location.Z)
            Dim p4 As XbimPoint3D = New XbimPoint3D(location.X - l / 2.0, location.Y + w / 2.0, location.Z)
            ' Corners are built in profile coordinates first and only then moved to world space,
            ' so the half-size arithmetic above stays in local units.
            p1 = zmatrix.Transform(p1)
            p2 = zmatrix.Transform(p2)
            p3 = zmatrix.Transform(p3)
            p4 = zmatrix.Transform(p4)
            Dim rectPoly As New TorterioPolygon
            rectPoly.AddSegment(New CurveHelper(p1, p2))
            rectPoly.AddSegment(New CurveHelper(p2, p3))
            rectPoly.AddSegment(New CurveHelper(p3, p4))
            ' The fourth segment runs back to p1, so the rectangle is closed explicitly.
            rectPoly.AddSegment(New CurveHelper(p4, p1))

            IfcAreaSolidToPolys.Add(rectPoly)
        ElseIf TypeOf areaSolid.SweptArea Is IfcCircleProfileDef Then
            'Profile Problem mit Location -Location wirkt auf Z Richtung(Extruded Wert) ??
            Dim circle As IfcCircleProfileDef = areaSolid.SweptArea
            ' Only the centre is transformed. The radius goes into the CurveHelper unchanged,
            ' together with the angle values 0.0 and 360.0 that describe a full circle.
            Dim location As XbimPoint3D = IFCHelper.Convert.IFCCartPointToIfcPoint3d(circle.Position.Location)
            Dim radius As Double = circle.Radius.Value
            Dim locP As XbimPoint3D = zmatrix.Transform(location)
            Dim circlePoly As New TorterioPolygon
            circlePoly.AddSegment(New CurveHelper(New XbimPoint3D, New XbimPoint3D, locP, 0.0, 360.0, radius))

            IfcAreaSolidToPolys.Add(circlePoly)

        ElseIf TypeOf areaSolid.SweptArea Is IfcIShapeProfileDef Then

            Dim iProfile As IfcIShapeProfileDef = areaSolid.SweptArea
            Dim ifd As Double = iProfile.FlangeThickness
            Dim iod As Double = iProfile.OverallDepth
            Dim iow As Double = iProfile.OverallWidth
            Dim iwt As Double = iProfile.WebThickness

            'ohne berücksichtigung von radiuse (entfällt fürs erste)

            Dim p1 As New XbimPoint3D(iProfile.Position.Location.X - iow / 2, iProfile.Position.Location.Y - iod / 2, 0)
            Dim p2 As New XbimPoint3D(p1.X + iow, p1.Y, 0)
            Dim p3 As New XbimPoint3D(p2.X, p2.Y + ifd, 0)
            Dim p4 As New XbimPoint3D(p3.X - iow / 2 + iwt / 2, p3.Y, 0)
            Dim p5 As New XbimPoint3D(p4.X, p4.Y + (iod - 2 * ifd), 0)
            Dim p6 As New XbimPoint3D(p5.X + iow / 2 - iwt / 2, p5.Y, 0)
            Dim p7 As New XbimPoint3D(p6.X, p6.Y + ifd, 0)
            Dim p8 As New XbimPoint3D(p7.X - iow, p7.Y, 0)
            Dim p9 As New XbimPoint3D(p8.X, p8.Y - ifd, 0)
            Dim p10 As New XbimPoint3D(p9.X + iow / 2 - iwt / 2, p9.Y, 0)
            Dim p11 As New XbimPoint3D(p10.X, p10.Y - iod + 2 * ifd, 0)
            Dim p12 As New XbimPoint3D(p11.X - iow / 2 + iwt / 2, p11.Y, 0)

            ' All corners are moved into world space before segments are made, because CurveHelper
            ' receives final coordinates.
            p1 = zmatrix.Transform(p1) : p2 = zmatrix.Transform(p2) : p3 = zmatrix.Transform(p3)
            p4 = zmatrix.Transform(p4) : p5 = zmatrix.Transform(p5) : p6 = zmatrix.Transform(p6)
            p7 = zmatrix.Transform(p7) : p8 = zmatrix.Transform(p8) : p9 = zmatrix.Transform(p9)
            p10 = zmatrix.Transform(p10) : p11 = zmatrix.Transform(p11) : p12 = zmatrix.Transform(p12)

            Dim poly1 As New TorterioPolygon

            poly1.AddSegment(New CurveHelper(p1, p2))
            poly1.AddSegment(New CurveHelper(p2, p3))
            poly1.AddSegment(New CurveHelper(p3, p4))
            poly1.AddSegment(New CurveHelper(p4, p5))
            poly1.AddSegment(New CurveHelper(p5, p6))
            poly1.AddSegment(New CurveHelper(p6, p7))
            poly1.AddSegment(New CurveHelper(p7, p8))
            poly1.AddSegment(New CurveHelper(p8, p9))
            poly1.AddSegment(New CurveHelper(p9, p10))
            poly1.AddSegment(New CurveHelper(p10, p11))
            poly1.AddSegment(New CurveHelper(p11, p12))

            ' The closing segment from p12 back to p1 completes the outline.
            poly1.AddSegment(New CurveHelper(p12, p1))

            IfcAreaSolidToPolys.Add(poly1)

        End If

    End Function

    ''' <summary>
    ''' Joins all segments of a composite curve into one polygon. Polyline segments give straight
    ''' segments and trimmed circles give arcs, while other parent curves are skipped. The list
    ''' always holds exactly that one polygon, even when it is empty or when an error stopped the
    ''' loop early.
    ''' </summary>
    Public Shared Function IfcCompositeCurveToPolys(product As IfcProduct, curve As IfcCompositeCurve, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        IfcCompositeCurveToPolys = New List(Of TorterioPolygon)
        Dim poly As New TorterioPolygon
        '#142= IFCCOMPOSITECURVE((#144), .F.);
        'CompositeCurve has segments and segments have parentCurve property

        Dim points As New List(Of XbimPoint3D)
        Dim tangents As New Dictionary(Of Integer, Double)

        Try
            For Each segment As IfcCompositeCurveSegment In curve.Segments

                ' Near-duplicate points are removed only inside each polyline, not where two
                ' segments meet.
                If TypeOf segment.ParentCurve Is IfcPolyline Then
                    Dim newPolygon As TorterioPolygon = IfcPolyToPolys(CType(segment.ParentCurve, IfcPolyline), matrix)


                    If newPolygon?.SegmentsCount > 0 Then
                        poly.Segments.AddRange(newPolygon.Segments)
                    End If
                ElseIf TypeOf segment.ParentCurve Is IfcTrimmedCurve Then

                    Dim tp As IfcTrimmedCurve = CType(segment.ParentCurve, IfcTrimmedCurve)

                    If TypeOf tp.BasisCurve Is IfcCircle Then

                        Dim basisCircle As IfcCircle = CType(tp.BasisCurve, IfcCircle)
                        Dim basisAxis As IfcAxis2Placement2D = CType(basisCircle.Position, IfcAxis2Placement2D)

                        ' Only the circle centre is transformed. The radius is used as stored in
                        ' the file.
                        Dim centerP As XbimPoint3D = matrix.Transform(IFCHelper.Convert.IFCCartPointToIfcPoint3d(basisAxis.Location))

                        Dim startWinkel As Double = 0.0
                        Dim endWinkel As Double = 0.0

                        ' With CARTESIAN trimming a message is shown and both angles stay 0. With
                        ' any preference other than CARTESIAN or PARAMETER the angles also stay 0.
                        If tp.MasterRepresentation = IfcTrimmingPreference.CARTESIAN Then
                            MsgBox("not implemented (GeometryResource.IfcTrimmingPreference.CARTESIAN)")
                        ElseIf tp.MasterRepresentation = IfcTrimmingPreference.PARAMETER Then
                            ' The first trim value must be a parameter value. When it is a
                            ' cartesian point, the cast throws and the outer catch ends the loop,
                            ' keeping the segments gathered so far. Parameters are read as
                            ' degrees, so 90 becomes about 1.5708 rad.
                            Dim valueStart As IfcParameterValue = CType(tp.Trim1(0), IfcParameterValue)
                            startWinkel = IFCMath.DegreeToRad(CDbl(valueStart.Value))
                            Dim valueEnd As IfcParameterValue = CType(tp.Trim2(0), IfcParameterValue)
                            endWinkel = IFCMath.DegreeToRad(CDbl(valueEnd.Value))

                        End If

                        ' This needs an exact match. A RefDirection of (-1, 0) adds 180° to both
                        ' angles, one of (0, -1) adds -90°, and any other direction, or none,
                        ' leaves the angles unchanged.
                        If basisAxis.RefDirection?.X = -1 Then
                            'oben oder unten links - umdrehen um 180° = pi im rad
                            startWinkel += IFCMath.DegreeToRad(180.0)
                            ' For example, trims of 0 and 90 with RefDirection (-1,0) become 180°
                            ' and 270°, that is π and 3π/2 rad.
                            endWinkel += IFCMath.DegreeToRad(180.0)
                        End If

                        ' For example, trims of 0 and 90 with RefDirection (0,-1) become -90° and
                        ' 0°, that is -π/2 and 0 rad.
                        If basisAxis.RefDirection?.Y = -1 Then
                            'rechts
                            startWinkel += IFCMath.DegreeToRad(-90.0)
                            endWinkel += IFCMath.DegreeToRad(-90.0)
                        End If

                        ' The arc gets the transformed centre in all three point arguments, with
                        ' start and end angles in radians and the untransformed radius.
                        poly.AddSegment(New CurveHelper(centerP, centerP, centerP, startWinkel, endWinkel, basisCircle.Radius.Value))

                    End If

                End If


            Next

        Catch ex As Exception
            ' The message is shown once per failing curve, and the polygon built so far is still
            ' added below.
            MsgBox("Fehler beim Erstellen einer 3D Poly von einer Curve!" & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation)

        End Try

        IfcCompositeCurveToPolys.Add(poly)

    End Function

    ''' <summary>
    ''' Makes one polygon for each face bound, both outer and inner, with every vertex transformed
    ''' in full X, Y and Z. When the brep, its Outer shell or its face list is Nothing, the function
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function IfcBrepToPolys(product As IfcProduct, brep As IfcFacetedBrep, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        If brep?.Outer?.CfsFaces IsNot Nothing Then
            IfcBrepToPolys = New List(Of TorterioPolygon)
            For Each f As IfcFace In brep.Outer.CfsFaces
                If f?.Bounds IsNot Nothing Then
                    For Each bnd As IfcFaceBound In f.Bounds
                        Dim newPolygon As New TorterioPolygon

                        If bnd?.Bound IsNot Nothing Then
                            ' A bound that is not an IfcPolyLoop makes this cast throw. Nothing
                            ' here catches it, so the exception reaches the product handler in
                            ' ReadIFC2D, or makes IfcMappedItemToPolys return Nothing.
                            Dim fb As IfcPolyLoop = CType(bnd.Bound, IfcPolyLoop)

                            If TypeOf bnd Is IfcFaceOuterBound Then
                                'do something with outer bound

                            ElseIf TypeOf bnd Is IfcFaceBound Then
                                'do something with inner bound

                            End If

                            If fb?.Polygon IsNot Nothing Then
                                'fillface in revit benötigt 3dpoly

                                Dim pc As New List(Of XbimPoint3D)

                                For Each cp As IfcCartesianPoint In fb.Polygon

                                    If cp IsNot Nothing Then

                                        Dim p As XbimPoint3D = matrix.Transform(New XbimPoint3D(cp.X, cp.Y, cp.Z))
                                        pc.Add(p)

                                    End If
                                Next

                                ' No minimum point count applies here, unlike IfcFaceToCad, so
                                ' bounds with one or two points also become polygons.
                                newPolygon.AddPoints(pc)
                                IfcBrepToPolys.Add(newPolygon)

                            End If
                        End If
                    Next
                End If

            Next

        End If

    End Function

    ''' <summary>
    ''' Converts the items of a mapped item's source representation into world-space polygons. The
    ''' matrix used is the product matrix multiplied by the mapping target, whose X/Y offsets are
    ''' first adjusted to the orientation of the placement two levels above the product. Any
    ''' exception, including a product whose ObjectPlacement is not an IfcLocalPlacement, returns
    ''' Nothing, which callers skip.
    ''' </summary>
    Public Shared Function IfcMappedItemToPolys(product As IfcProduct, item As IfcMappedItem, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        Try
            IfcMappedItemToPolys = New List(Of TorterioPolygon)


            'zuerst mal die platzierung des mapped items anlegen
            Dim cartMatrix As XbimMatrix3D
            ' The mapping target, an IfcCartesianTransformationOperator, is turned into a matrix
            ' that holds the item's offset within the product.
            cartMatrix = Xbim.ModelGeometry.Scene.Extensions.IIfcCartesianTransformExtensions.ToMatrix3D(item.MappingTarget)

            'von der ifcproduct auch die koordinaten bestimmen!
            Dim productMatrix As XbimMatrix3D
            productMatrix = Xbim.Ifc2x3.GeometryResource.IfcAxis2PlacementExtensions.ToMatrix3D(CType(product.ObjectPlacement, IfcLocalPlacement).RelativePlacement)
            Dim cm As XbimMatrix3D = cartMatrix

            'Global placement zusammenbauen - return type is ifc axis2placement 3d
            ' The axes stay zero, and so match none of the turns below, when the product's
            ' placement is not two local placements deep.
            Dim m_x, m_y, m_z As XbimVector3D
            ' P lists the X, Y and Z axes of the IfcAxis2Placement3D found two PlacementRelTo
            ' steps above the product. The three chains are evaluated independently.
            Try
                m_x = CType(CType(CType(CType(product.ObjectPlacement, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).RelativePlacement, IfcAxis2Placement3D).P(0)
                m_y = CType(CType(CType(CType(product.ObjectPlacement, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).RelativePlacement, IfcAxis2Placement3D).P(1)
                m_z = CType(CType(CType(CType(product.ObjectPlacement, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).PlacementRelTo, IfcLocalPlacement).RelativePlacement, IfcAxis2Placement3D).P(2)
            Catch ex As Exception

            End Try
            Dim rd As Double = 1
            Try
                ' rd stays 1 when the placement is not 3D or its RefDirection is unset, because
                ' the resulting exception is swallowed.
                rd = CType(CType(product.ObjectPlacement, IfcLocalPlacement).RelativePlacement, IfcAxis2Placement3D).RefDirection.X
            Catch ex As Exception

            End Try

            If product.GlobalId.ToString = "2gPUwPRj4kIuyibn85P6IG" Then
                Debug.Print("XX")
            End If
            If product.GlobalId.ToString = "3fO4cPBniIJvE$lFVIE5Dr" Then
                Debug.Print("XX")
            End If

            'revit
            '1# = x(0, 1, 0)
            '1# = y(-1, 0, 0)
            '1# = z(0, 0, 1)
            '486.0376364176189   - x -
            '260.5110554103235   - y -
            '18.29999999999999    - z -
            '0.7071067811865476   - px(cos(45°)  0,707)
            '0.7071067811865475   - py()
            '0                    - pz()

            '2# = x(0, -1, 0)
            '2# = y(1, 0, 0)
            '2# = z(0, 0, 1)
            '260.5110554103233                    - x
            '-486.0376364176189                   - y
            '18.29999999999999                    - z
            '-0.7071067811865475   - px(cos(135°) -0,707)
            '0.7071067811865479    - py()
            '0.000000000000000                    - pz()


            If (m_x.X = 0 AndAlso m_x.Y = 1 AndAlso m_y.X = -1 AndAlso m_y.Y = 0) And rd = -1 Then
                ' Grandparent X axis (0,1), Y axis (-1,0) and rd -1 turn the offset (x,y) into
                ' (y,-x). For example, (3,4) becomes (4,-3). The comparisons are exact, so an axis
                ' such as (6e-17,1) does not match.
                Dim offsetX As Double = cm.OffsetY
                Dim offsetY As Double = cm.OffsetX * -1
                cm.OffsetX = offsetX
                cm.OffsetY = offsetY
            ElseIf (m_x.X = 0 AndAlso m_x.Y = 1 AndAlso m_y.X = -1 AndAlso m_y.Y = 0) And rd = 1 Then
                ' Same grandparent axes but rd 1: (x,y) becomes (-y,x), so (3,4) becomes (-4,3).
                Dim offsetX As Double = cm.OffsetY * -1
                Dim offsetY As Double = cm.OffsetX
                cm.OffsetX = offsetX
                cm.OffsetY = offsetY
            ElseIf (m_x.X = 0 AndAlso m_x.Y = -1 AndAlso m_y.X = 1 AndAlso m_y.Y = 0) And rd = 1 Then
                ' Grandparent X axis (0,-1), Y axis (1,0) and rd 1 give (y,-x), so (3,4) becomes
                ' (4,-3).
                Dim offsetX As Double = cm.OffsetY
                Dim offsetY As Double = cm.OffsetX * -1
                cm.OffsetX = offsetX
                cm.OffsetY = offsetY
            Else
                ' For every other orientation only the X offset is scaled by the product's
                ' RefDirection.X (rd), and Y is left as it is.
                Debug.Print("XX")
                ' For example, rd -1 turns an X offset of 3 into -3, and rd 0.7071 turns it into
                ' about 2.12.
                cm.OffsetX = cm.OffsetX * rd
            End If


            ' The product matrix comes first in the product and the adjusted mapping matrix
            ' second, and every point of the mapped items goes through this one combined matrix.
            Dim matrixFinally As XbimMatrix3D = matrix * cm

            ' When the source, its representation or its item list is missing, the empty list is
            ' returned rather than Nothing.
            If Not item.MappingSource Is Nothing AndAlso Not item.MappingSource.MappedRepresentation Is Nothing AndAlso Not item.MappingSource.MappedRepresentation.Items Is Nothing Then

                For Each i As IfcRepresentationItem In item.MappingSource.MappedRepresentation.Items
                    If Not i Is Nothing Then

                        ' Dispatch uses concrete Ifc2x3 types, so nested mapped items and other
                        ' item kinds add nothing here.
                        If TypeOf i Is Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep Then

                            Dim brep As Xbim.Ifc2x3.GeometricModelResource.IfcFacetedBrep = i
                            Dim polys As List(Of TorterioPolygon) = IfcBrepToPolys(product, brep, matrixFinally)
                            If polys?.Count > 0 Then
                                IfcMappedItemToPolys.AddRange(polys)
                            End If

                        ElseIf TypeOf i Is Xbim.Ifc2x3.GeometricModelResource.IfcExtrudedAreaSolid Then
                            Dim areaSolid As IIfcExtrudedAreaSolid = i
                            Dim polys As List(Of TorterioPolygon) = IfcAreaSolidToPolys(product, areaSolid, matrixFinally)
                            If polys?.Count > 0 Then
                                IfcMappedItemToPolys.AddRange(polys)
                            End If

                        ElseIf TypeOf i Is Xbim.Ifc2x3.GeometricModelResource.IfcShellBasedSurfaceModel Then

                            Dim polys As List(Of TorterioPolygon) = IfcShellBasedSurfaceModelToPolys(product, i, matrixFinally)
                            If polys?.Count > 0 Then
                                IfcMappedItemToPolys.AddRange(polys)
                            End If

                        ElseIf TypeOf i Is Xbim.Ifc2x3.GeometricModelResource.IfcFaceBasedSurfaceModel Then
                            Dim polys As List(Of TorterioPolygon) = IfcFaceBasedSurfaceModelToPolys(product, i, matrixFinally)
                            If polys?.Count > 0 Then
                                IfcMappedItemToPolys.AddRange(polys)
                            End If

                        ElseIf TypeOf i Is Xbim.Ifc2x3.GeometricModelResource.IfcGeometricSet Then
                            'handle in higher level route
                            Continue For

                        Else
                            'unknown representation
                        End If
                    End If
                Next

            End If

            Return IfcMappedItemToPolys

        Catch ex As Exception
            ' Any failure throws away every polygon already gathered for this mapped item.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Flattens all faces of all connected face sets into one list through IfcFaceToCad, keeping
    ''' their order.
    ''' </summary>
    Public Shared Function IfcFaceBasedSurfaceModelToPolys(product As IfcProduct, item As IfcFaceBasedSurfaceModel, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        Dim polys As New List(Of TorterioPolygon)
        For Each faceSet As IfcConnectedFaceSet In item.FbsmFaces
            For Each f As IfcFace In faceSet.CfsFaces
                polys.AddRange(IfcFaceToCad(product, f, matrix))
            Next
        Next
        Return polys
    End Function

    ''' <summary>
    ''' Reads faces from closed and open shells alike. Other shell kinds and null entries are
    ''' skipped, and a missing boundary list gives an empty result.
    ''' </summary>
    Public Shared Function IfcShellBasedSurfaceModelToPolys(product As IfcProduct, item As IfcShellBasedSurfaceModel, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        Dim polys As New List(Of TorterioPolygon)
        If item.SbsmBoundary IsNot Nothing Then
            For Each sbsmBoundary As IfcShell In item.SbsmBoundary
                If sbsmBoundary IsNot Nothing Then
                    If TypeOf sbsmBoundary Is IIfcClosedShell Then
                        Dim cs As IIfcClosedShell = sbsmBoundary

                        For Each f As IIfcFace In cs.CfsFaces
                            polys.AddRange(IfcFaceToCad(product, f, matrix))
                        Next

                    ElseIf TypeOf sbsmBoundary Is IIfcOpenShell Then
                        Dim cs As IIfcOpenShell = sbsmBoundary

                        For Each f As IIfcFace In cs.CfsFaces
                            polys.AddRange(IfcFaceToCad(product, f, matrix))
                        Next

                    End If
                End If
            Next

        End If
        Return polys
    End Function

    ''' <summary>
    ''' Makes one polygon for each polyloop bound of a face, outer and inner alike, and keeps only
    ''' bounds with at least three points. The result is an empty list rather than Nothing when
    ''' there is no usable bound.
    ''' </summary>
    Public Shared Function IfcFaceToCad(product As IfcProduct, face As IfcFace, matrix As XbimMatrix3D) As List(Of TorterioPolygon)
        Dim polys As New List(Of TorterioPolygon)
        If face IsNot Nothing AndAlso face.Bounds IsNot Nothing Then

            For Each b As IfcFaceBound In face.Bounds

                If b IsNot Nothing AndAlso b.Bound IsNot Nothing Then
                    ' This implicit cast throws for bounds that are not polyloops, and the
                    ' exception goes to the caller.
                    Dim fb As IfcPolyLoop = b.Bound
                    If fb.Polygon IsNot Nothing Then
                        Dim poly As New TorterioPolygon

                        Dim points As New List(Of XbimPoint3D)
                        For Each p As IfcCartesianPoint In fb.Polygon

                            ' Z is set to 0 before the transform, so the loop is projected onto
                            ' its local XY plane. A vertical face such as (0,0,0), (5,0,0),
                            ' (5,0,3), (0,0,3) becomes (0,0), (5,0), (5,0), (0,0).
                            Dim p2 As New XbimPoint3D(p.X, p.Y, 0)

                            p2 = matrix.Transform(p2)
                            points.Add(p2)

                        Next
                        ' Two or fewer points cannot enclose an area, so such bounds are dropped.
                        If points.Count > 2 Then
                            poly.AddPoints(points)
                            polys.Add(poly)
                        End If

                    End If

                End If

            Next
        End If
        Return polys
    End Function


    ''' <summary>
    ''' Walks the view-model tree depth first and yields each child's descendants before the child
    ''' itself. For example, storey → space S → wall W yields W and then S. Storey entities are
    ''' never yielded, but their subtrees are still walked, so elements of a nested storey reach the
    ''' caller.
    ''' </summary>
    Private Shared Iterator Function GetChildrenFromViewModel(vm As IXbimViewModel) As IEnumerable(Of IPersistEntity)

        Dim _entity As IPersistEntity

        For Each child In vm.Children

            For Each _entity In GetChildrenFromViewModel(child)

                ' Filters storeys coming back from the recursion, so no storey entity from a
                ' deeper level is passed on.
                If TypeOf _entity Is IIfcBuildingStorey Then
                    Continue For 'eliminate the child storeys
                End If

                Yield _entity

            Next


            ' The child's own entity is yielded only after its subtree, and only when it is not a
            ' storey.
            If TypeOf child.Entity Is IIfcBuildingStorey Then
                Continue For
            End If

            Yield child.Entity

        Next

    End Function

End Class
