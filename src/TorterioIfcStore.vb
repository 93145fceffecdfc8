' Builds an IFC model in memory through the IFCHelper wrappers and writes it to disk. The
' constructor creates the store in m_IfcStore, which every other method shares. Buildings are
' created by addBuilding, and each element method finds its target building by name through
' getBuilding, throwing when none matches. Each element method checks its input, opens a
' transaction, turns the polygon into closed Cartesian points, extrudes them into a shape, creates
' the IFC entity, attaches properties, links it to the building and submits. Save writes whatever
' has been added so far.
Imports Xbim.Ifc
Imports Xbim.Ifc2x3.Interfaces
Imports Xbim.Ifc2x3.SharedComponentElements
Imports Xbim.Common
Imports Xbim.Ifc4.Interfaces
Imports Xbim.Ifc4
Imports Microsoft.VisualBasic.Devices
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.IO

Public Class TORTERIOIfcStore
    Private Const IfcFileFormat As IfcStorageType = IfcStorageType.Ifc

    ''' <summary>
    ''' The single store shared by all methods; if the constructor throws, no usable instance
    ''' exists.
    ''' </summary>
    Dim m_IfcStore As Xbim.Ifc.IfcStore = Nothing

    ''' <summary>
    ''' Creates the store with metre as the length unit. Any failure is rethrown as a plain
    ''' Exception whose message is prefixed with the assembly name, so the original exception type
    ''' is not passed on.
    ''' </summary>
    Public Sub New(Name As String)
        Try
            m_IfcStore = IFCHelper.Create.IfcStore(Name, Xbim.Ifc2x3.MeasureResource.IfcSIUnitName.METRE, Nothing)
        Catch ex As Exception
            Throw New Exception(My.Application.Info.AssemblyName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With Overwrite False an existing file makes the method throw. With Overwrite True the delete
    ''' is attempted and its errors are swallowed, because the FileExists check that follows turns
    ''' any failed delete into the "Can't delete/overwrite File" exception. The folder check uses
    ''' the directory part of the given path.
    ''' </summary>
    Public Sub Save(FileName As String, Overwrite As Boolean)
        If String.IsNullOrEmpty(FileName) Then Throw New Exception("Invalid Filename")
        If Not My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName) Then Throw New Exception("Invalid folder in Filename")
        If My.Computer.FileSystem.FileExists(FileName) Then
            If Overwrite Then
                Try
                    My.Computer.FileSystem.DeleteFile(FileName)
                Catch ex As Exception
                    ' Nothing
                End Try
            End If
        End If
        If My.Computer.FileSystem.FileExists(FileName) Then Throw New Exception("Can't delete/overwrite File")
        m_IfcStore.SaveAs(FileName, StorageType.Ifc, Nothing)
    End Sub

    ''' <summary>
    ''' Failures are rethrown with the assembly-name prefix, as in the constructor. No
    ''' duplicate-name check is made here, and getBuilding returns the first building whose name
    ''' matches.
    ''' </summary>
    Public Sub addBuilding(BuildingName As String)
        Try
            IFCHelper.Create.IfcBuilding(m_IfcStore, BuildingName, Nothing, Nothing)
        Catch ex As Exception
            Throw New Exception(My.Application.Info.AssemblyName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a polygon of at least three points and a positive height. Each point keeps its own z,
    ''' so the footprint lies at the elevation the caller gives.
    ''' </summary>
    Public Sub addRoom(BuildingName As String, ByRef Poly As GeomKernel.TORTERIOPolygon, Height As Double, ByRef Properties As Dictionary(Of String, String))
        If Poly Is Nothing OrElse Poly.Points Is Nothing OrElse Poly.Points.Count < 3 Then Throw New Exception("Polygon invalid")
        If Height <= 0.0 Then Throw New Exception("Height invalid (<= 0.0)")
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            ' Every entity below is created inside this transaction. If any step throws before
            ' Submit, the Finally block only disposes the transaction.
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim PolyPoints As New List(Of IfcCartesianPoint)
            For Each p In Poly.Points
                PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, p.x, p.y, p.z))
            Next
            ' Repeats the first point to close the profile loop, e.g. four corners become five
            ' Cartesian points.
            PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Poly.Points.Item(0).x, Poly.Points.Item(0).y, Poly.Points.Item(0).z))
            If Not Poly.ChildPolygons Is Nothing AndAlso Poly.ChildPolygons.Count > 0 Then
            End If
            ' The profile is placed at the origin, so the polygon coordinates are used as given.
            Dim profilePosition As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, 0.0, 0.0, 0.0)
            ' The closed profile is extruded by Height to form the room volume.
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, Height, PolyPoints, profilePosition)
            Dim Ifc_Space As IfcSpace = IFCHelper.Create.Space(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "A Standard Room", "")
            ' Name example: RAUM_BEZEICHNUNG "Office" and RAUM_ID " 12 " give "Office (12)".
            ' Without RAUM_BEZEICHNUNG the name starts as "TORTERIO_FM_RAUM", and an empty or
            ' blank RAUM_ID adds nothing.
            If Not Properties Is Nothing Then
                Dim RoomName As String = "TORTERIO_FM_RAUM"
                If Properties.ContainsKey("RAUM_BEZEICHNUNG") Then RoomName = Properties.Item("RAUM_BEZEICHNUNG")
                If Properties.ContainsKey("RAUM_ID") AndAlso Properties.Item("RAUM_ID").Trim.Length > 0 Then RoomName &= " (" & Properties.Item("RAUM_ID").Trim & ")"
                Ifc_Space.Name = RoomName
            End If
            ' Called whether or not Properties is Nothing, unlike addDoor, addWindow and addSlab,
            ' which skip it for Nothing.
            IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_Space, IFCHelper.TORTERIO_PropertySetName, Properties)
            IFCHelper.AddElement(Building, Ifc_Space)
            ' Submit is reached only when every earlier step succeeded.
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as addRoom, but every footprint point is flattened to ElevMin and the point z
    ''' values are ignored.
    ''' </summary>
    Public Sub addWall(BuildingName As String, ByRef Poly As GeomKernel.TORTERIOPolygon, ElevMin As Double, ElevMax As Double, ByRef Properties As Dictionary(Of String, String))
        If Poly Is Nothing OrElse Poly.Points Is Nothing OrElse Poly.Points.Count < 3 Then Throw New Exception("Polygon invalid")
        ' Rejecting ElevMin >= ElevMax keeps the extrusion depth ElevMax - ElevMin positive.
        If ElevMax - ElevMin <= 0.0 Then Throw New Exception("Height invalid (<= 0.0)")
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim PolyPoints As New List(Of IfcCartesianPoint)
            For Each p In Poly.Points
                PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, p.x, p.y, ElevMin))
            Next
            PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Poly.Points.Item(0).x, Poly.Points.Item(0).y, ElevMin))
            If Not Poly.ChildPolygons Is Nothing AndAlso Poly.ChildPolygons.Count > 0 Then
            End If
            Dim profilePosition As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, 0.0, 0.0, 0.0)
            ' Example: ElevMin 2.5 and ElevMax 5.5 give an extrusion depth of 3.0 above the
            ' ElevMin plane.
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, ElevMax - ElevMin, PolyPoints, profilePosition)
            Dim Ifc_Wall As IfcWallStandardCase = IFCHelper.Create.Wall(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "A Standard Wall")
            ' The fixed name "TORTERIO_FM_WAND" is set only when Properties is given; otherwise
            ' the name stays whatever the Wall helper assigned.
            If Not Properties Is Nothing Then
                Dim WallName As String = "TORTERIO_FM_WAND"
                Ifc_Wall.Name = WallName
            End If
            IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_Wall, IFCHelper.TORTERIO_PropertySetName, Properties)
            IFCHelper.AddElement(Building, Ifc_Wall)
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as addRoom, keeping each point's own z, but properties are attached only when a
    ''' dictionary is given.
    ''' </summary>
    Public Sub addDoor(BuildingName As String, ByRef Poly As GeomKernel.TORTERIOPolygon, Height As Double, ByRef Properties As Dictionary(Of String, String))
        If Poly Is Nothing OrElse Poly.Points Is Nothing OrElse Poly.Points.Count < 3 Then Throw New Exception("Polygon invalid")
        If Height <= 0.0 Then Throw New Exception("Height invalid (<= 0.0)")
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim PolyPoints As New List(Of IfcCartesianPoint)
            For Each p In Poly.Points
                PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, p.x, p.y, p.z))
            Next
            PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Poly.Points.Item(0).x, Poly.Points.Item(0).y, Poly.Points.Item(0).z))
            If Not Poly.ChildPolygons Is Nothing AndAlso Poly.ChildPolygons.Count > 0 Then
            End If
            Dim profilePosition As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, 0.0, 0.0, 0.0)
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, Height, PolyPoints, profilePosition)
            Dim Ifc_Door As IfcDoor = IFCHelper.Create.Door(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "IFCDoor")
            If Not Properties Is Nothing Then
                IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_Door, IFCHelper.TORTERIO_PropertySetName, Properties)
            End If
            IFCHelper.AddElement(Building, Ifc_Door)
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Equal or reversed heights are rejected. The footprint is placed at HeightMin and extruded by
    ''' HeightMax - HeightMin, e.g. 0.9 and 2.1 give a 1.2 deep window body.
    ''' </summary>
    Public Sub addWindow(BuildingName As String, ByRef Poly As GeomKernel.TORTERIOPolygon, HeightMin As Double, HeightMax As Double, ByRef Properties As Dictionary(Of String, String))
        If Poly Is Nothing OrElse Poly.Points Is Nothing OrElse Poly.Points.Count < 3 Then Throw New Exception("Polygon invalid")
        If HeightMin >= HeightMax Then Throw New Exception("Invalid height values")
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim PolyPoints As New List(Of IfcCartesianPoint)
            For Each p In Poly.Points
                PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, p.x, p.y, HeightMin))
            Next
            PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Poly.Points.Item(0).x, Poly.Points.Item(0).y, HeightMin))
            If Not Poly.ChildPolygons Is Nothing AndAlso Poly.ChildPolygons.Count > 0 Then
            End If
            Dim profilePosition As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, 0.0, 0.0, 0.0)
            Dim Height As Double = HeightMax - HeightMin
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, Height, PolyPoints, profilePosition)
            Dim Ifc_Window As IfcWindow = IFCHelper.Create.Window(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "IFCWindow")
            If Not Properties Is Nothing Then
                IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_Window, IFCHelper.TORTERIO_PropertySetName, Properties)
            End If
            IFCHelper.AddElement(Building, Ifc_Window)
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as addWindow: the footprint is flattened to HeightMin and extruded by the
    ''' difference between the two heights.
    ''' </summary>
    Public Sub addSlab(BuildingName As String, ByRef Poly As GeomKernel.TORTERIOPolygon, HeightMin As Double, HeightMax As Double, ByRef Properties As Dictionary(Of String, String))
        If Poly Is Nothing OrElse Poly.Points Is Nothing OrElse Poly.Points.Count < 3 Then Throw New Exception("Polygon invalid")
        If HeightMin >= HeightMax Then Throw New Exception("Invalid height values")
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim PolyPoints As New List(Of IfcCartesianPoint)
            For Each p In Poly.Points
                PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, p.x, p.y, HeightMin))
            Next
            PolyPoints.Add(IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Poly.Points.Item(0).x, Poly.Points.Item(0).y, HeightMin))
            If Not Poly.ChildPolygons Is Nothing AndAlso Poly.ChildPolygons.Count > 0 Then
            End If
            Dim profilePosition As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, 0.0, 0.0, 0.0)
            Dim Height As Double = HeightMax - HeightMin
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, Height, PolyPoints, profilePosition)
            Dim Ifc_Slab As IfcSlab = IFCHelper.Create.Slab(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "IFCSlab")
            If Not Properties Is Nothing Then
                IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_Slab, IFCHelper.TORTERIO_PropertySetName, Properties)
            End If
            IFCHelper.AddElement(Building, Ifc_Slab)
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses no polygon: it builds a fixed 1.2 by 0.8 box of the given Height, inserted at Pos, as a
    ''' building element proxy. Pos and Height are not checked here.
    ''' </summary>
    Public Sub addTableTest(BuildingName As String, Pos As GeomKernel.TORTERIOPoint, Rot As Double, Height As Double, ByRef Properties As Dictionary(Of String, String))
        Dim Building As IfcBuilding = getBuilding(BuildingName)
        If Building Is Nothing Then Throw New Exception("Building-Name invalid")
        Dim txn As ITransaction = Nothing
        Try
            txn = IFCHelper.Transaction.Create(m_IfcStore, "DefaultTransaction")
            Dim Insertpoint As IfcCartesianPoint = IFCHelper.Create.IfcCartesianPoint(m_IfcStore, Pos.x, Pos.y, Pos.z)
            Dim Ifc_IfcProductDefinitionShape As IfcProductDefinitionShape = IFCHelper.Create.IfcProductDefinitionShape(m_IfcStore, 1.2, 0.8, Height, Insertpoint, 0.0)
            Dim Ifc_IfcBuildingElementProxy As IfcBuildingElementProxy = IFCHelper.Create.ElementProxy(m_IfcStore, Ifc_IfcProductDefinitionShape, Nothing, "A Standard IFCElement", 0.0)
            If Not Properties Is Nothing Then
                IFCHelper.Create.AddProductProperties(m_IfcStore, Ifc_IfcBuildingElementProxy, IFCHelper.TORTERIO_PropertySetName, Properties)
            End If
            IFCHelper.AddElement(Building, Ifc_IfcBuildingElementProxy)
            IFCHelper.Transaction.Submit(txn)
        Finally
            If Not txn Is Nothing Then
                txn.Dispose()
                txn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty name, or when no building matches.
    ''' </summary>
    Public Function getBuilding(BuildingName As String) As IfcBuilding
        getBuilding = Nothing
        If Not String.IsNullOrEmpty(BuildingName) Then
            ' SingleOrDefault throws if the model holds more than one IfcProject.
            Dim project As IfcProject = m_IfcStore.Instances.OfType(Of IfcProject).SingleOrDefault()
            For Each building As IfcBuilding In project.Buildings
                ' The comparison ignores case through ToUpper, e.g. "haus a" finds "HAUS A"; the
                ' loop stops at the first match.
                If building.Name.ToString.ToUpper = BuildingName.ToUpper Then
                    getBuilding = building
                    Exit For
                End If
            Next
        End If
    End Function
End Class
