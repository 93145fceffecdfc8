' Builds and edits IFC2x3 building models in xbim stores: it creates projects, sites, buildings,
' storeys, geometry, elements, property sets and type styles, and reads properties back as text.
' The outer shared functions handle lookups, property parsing and attaching elements to the
' spatial tree. The nested Create class builds entities, from coordinates up to whole extruded
' shapes and typed elements. Transaction wraps xbim transactions, Convert maps between IFC and
' xbim geometry types, and Import copies elements between files while caching opened stores and
' instance maps in shared dictionaries. Most Create factories open no transaction themselves, so
' callers must already have one open on the store.
Imports TORTERIO_GeomKernel.GeometryClasses
Imports TORTERIO_GeomKernel.GeometryClassMethods
Imports TORTERIO_GeomKernel.GeometryStaticMethods
Imports Xbim.Common
Imports Xbim.Common.Exceptions
Imports Xbim.Common.Geometry
Imports Xbim.Ifc
Imports Xbim.Ifc2x3.Extensions
Imports Xbim.Ifc2x3.GeometricConstraintResource
Imports Xbim.Ifc2x3.GeometricModelResource
Imports Xbim.Ifc2x3.GeometryResource
Imports Xbim.Ifc2x3.Interfaces
Imports Xbim.Ifc2x3.Kernel
Imports Xbim.Ifc2x3.MaterialResource
Imports Xbim.Ifc2x3.MeasureResource
Imports Xbim.Ifc2x3.PresentationAppearanceResource
Imports Xbim.Ifc2x3.PresentationResource
Imports Xbim.Ifc2x3.ProductExtension
Imports Xbim.Ifc2x3.ProfileResource
Imports Xbim.Ifc2x3.PropertyResource
Imports Xbim.Ifc2x3.RepresentationResource
Imports Xbim.Ifc2x3.SharedBldgElements
Imports Xbim.Ifc2x3.TopologyResource
Imports Xbim.Ifc2x3.UtilityResource
Imports Xbim.IO

Public Class IFCHelper
    ''' <summary>
    ''' Used as the application and editor identity written into the credentials of every store made
    ''' by Create.IfcStore.
    ''' </summary>
    Public Const TORTERIO_PropertySetName As String = "TORTERIO"
    ''' <summary>
    ''' Fixed GUID text turned into an IFC GlobalId, so the default door style can be found again
    ''' and is created at most once per store by GetDefaultDoorStyle.
    ''' </summary>
    Public Const DefaultDoorStyleUid As String = "D6BE08C5-1E29-4A27-BC47-F828A4A1BA97"
    ''' <summary>
    ''' Fixed GUID for the shared default window style, looked up and created lazily by
    ''' GetDefaultWindowStyle.
    ''' </summary>
    Public Const DefaultWindowStyleUid As String = "976FFF07-ECB7-4B30-BE5B-C2D3DD93E1DF"
    ''' <summary>
    ''' Fixed GUID for the shared default wall type, looked up and created lazily by
    ''' GetDefaultWallStyle.
    ''' </summary>
    Public Const DefaultWallStyleUid As String = "55D9D5B8-ED40-4ADD-BDEA-79BC4C2B358B"

    ''' <summary>
    ''' Shared by every caller in the process; stays Nothing until first read through
    ''' NumericStringReplace or until SetDefaultNumericStringReplace runs.
    ''' </summary>
    Private Shared m_NumericStringReplace As Dictionary(Of String, String)

    ''' <summary>
    ''' Substring replacements used by GetRealIfcPosAndHeight to strip unit letters and markers from
    ''' property values before numeric parsing.
    ''' </summary>
    Public Shared Property NumericStringReplace As Dictionary(Of String, String)
        Get
            ' Lazy default: a fresh process, or one that assigned Nothing, gets the built-in table
            ' on the next read.
            If m_NumericStringReplace Is Nothing Then SetDefaultNumericStringReplace()
            Return m_NumericStringReplace
        End Get
        Set(value As Dictionary(Of String, String))
            ' Replaces the table for every later caller; assigning Nothing makes the next read
            ' restore the defaults.
            m_NumericStringReplace = value
        End Set
    End Property

#Region "Funktionen"

    ''' <summary> Return a List of IfcEntities </summary>
    Public Shared Function GetInstances(Of T As PersistEntity)(store As IfcStore) As List(Of T)
        ' A missing store gives an empty list instead of Nothing, so callers can loop over the
        ' result directly.
        If store IsNot Nothing Then
            Return store.Instances.OfType(Of T).ToList
        End If

        Return New List(Of T)
    End Function

    ''' <summary> Gets all IfcPropertySingleValues from an IfcProduct et all </summary>
    ''' <param name="product">IfcProduct</param>
    ''' <returns>Dictionary Key=PropertyName, Value=PropertyValue</returns>
    Public Shared Function GetProductProperties(product As Xbim.Ifc4.Interfaces.IIfcProduct) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)

        If product IsNot Nothing Then
            ' Flattens all property sets attached through IsDefinedBy and keeps only single-value
            ' properties; enumerated values, lists and other property kinds are dropped by OfType.
            Dim ifcPropSingleValues = (From r In product.IsDefinedBy Where TypeOf r.RelatingPropertyDefinition Is IIfcPropertySet From p In CType(r.RelatingPropertyDefinition, IIfcPropertySet).HasProperties Select p).OfType(Of IIfcPropertySingleValue)()
            For Each pr As IIfcPropertySingleValue In ifcPropSingleValues
                If pr IsNot Nothing Then
                    ' When two sets hold a property with the same name, the first one met wins and
                    ' later ones are ignored, which keeps Add from throwing on a duplicate key.
                    If Not dict.ContainsKey(pr.Name.ToString) Then
                        ' A property without a nominal value is kept with an empty string, so its
                        ' name still shows up in the dictionary.
                        Dim value As String = If(pr.NominalValue IsNot Nothing, pr.NominalValue.ToString, String.Empty)
                        dict.Add(pr.Name.ToString, value)
                    End If
                End If
            Next
        End If

        Return dict
    End Function

    ''' <summary> Gets GetProductPropertiesString from an IfcProduct et all </summary>
    ''' <param name="product">IfcProduct</param>
    ''' <returns></returns>
    Public Shared Function GetProductPropertiesString(product As Xbim.Ifc4.Interfaces.IIfcProduct) As String
        Dim result As String = ""
        ' GetProductProperties never returns Nothing, so the check below only guards against later
        ' changes; with no product the result is an empty string.
        Dim properties As Dictionary(Of String, String) = GetProductProperties(product)
        If properties IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, String) In properties
                ' Each pair becomes one line, for example "Property: Width, Value: 900" followed
                ' by a newline.
                result &= "Property: " & kv.Key & ", Value: " & kv.Value & vbNewLine
            Next
        End If

        Return result
    End Function

    ''' <summary> Gets a IfcPropertySingleValue NominalValue from an IfcProduct </summary>
    ''' <param name="product">IfcProduct</param>
    ''' <param name="propertyName">Exact PropertyName to find</param>
    ''' <returns></returns>
    Public Shared Function GetProductPropertyValue(product As Xbim.Ifc4.Interfaces.IIfcProduct, propertyName As String) As String
        Dim result As String = String.Empty

        If product IsNot Nothing Then
            ' Same flattening as GetProductProperties, but filtered by a case-insensitive name
            ' match; properties with no name fall out because the null-propagated comparison is
            ' not True.
            Dim ifcPropSingleValues = (From r In product.IsDefinedBy
                                       Where TypeOf r.RelatingPropertyDefinition Is IIfcPropertySet
                                       From p In CType(r.RelatingPropertyDefinition, IIfcPropertySet).HasProperties
                                       Where p.Name?.ToString.ToLower = propertyName.ToLower
                                       Select p).OfType(Of IIfcPropertySingleValue)()
            ' Only the first matching single-value property counts; later matches in other sets
            ' are ignored, and no match gives an empty string.
            If ifcPropSingleValues IsNot Nothing AndAlso ifcPropSingleValues.Count > 0 Then
                result = If(ifcPropSingleValues(0).NominalValue IsNot Nothing, ifcPropSingleValues(0).NominalValue.ToString, String.Empty)
            End If
        End If

        Return result
    End Function

    ''' <summary> Gets first available Building </summary>
    ''' <returns></returns>
    Public Shared Function GetBuildingDefault(store As IfcStore) As IfcBuilding
        Dim result As IfcBuilding = Nothing
        If store IsNot Nothing Then
            ' Takes the first building in the store's instance order; in a store with several
            ' buildings nothing here says which one that is.
            Dim buildings = (From b In store.Instances.OfType(Of IfcBuilding)
                Select b).ToList
            result = buildings.FirstOrDefault
        End If
        Return result
    End Function

    ''' <summary> Gets first available BuildingStorey </summary>
    ''' <returns></returns>
    Public Shared Function GetBuildingStoryDefault(store As IfcStore) As IfcBuildingStorey
        Dim result As IfcBuildingStorey = Nothing
        If store IsNot Nothing Then
            ' First storey in instance order, used by AddElement as the preferred parent for new
            ' elements.
            Dim stories = (From b In store.Instances.OfType(Of IfcBuildingStorey)
                Select b).ToList
            result = stories.FirstOrDefault
        End If
        Return result
    End Function

    ''' <summary> Gets first available IfcProject </summary>
    ''' <returns></returns>
    Public Shared Function GetProjectDefault(store As IfcStore) As IfcProject
        Dim result As IfcProject = Nothing

        If store IsNot Nothing Then
            ' First project in instance order; Create uses it as the owner of new sites and,
            ' without a site, of new buildings.
            Dim projects = (From b In store.Instances.OfType(Of IfcProject)
                Select b).ToList
            result = projects.FirstOrDefault
        End If

        Return result
    End Function

    ''' <summary> Gets the first Geometric Representation Context </summary>
    ''' <returns></returns>
    Public Shared Function GetIfcGeometricRepresentationContext(store As IfcStore) As IfcGeometricRepresentationContext
        Dim result = Nothing

        If store IsNot Nothing Then
            ' The first geometric context in the store becomes the context of every shape
            ' representation built by Create.IfcShapeRepresentation.
            Dim repContexts = (From b In store.Instances.OfType(Of IfcGeometricRepresentationContext)
                Select b).ToList
            result = repContexts.FirstOrDefault
        End If

        Return result
    End Function

    ''' <summary> Creates a New Globally UID </summary>
    ''' <returns></returns>
    Public Shared Function GetIfcUid() As IfcGloballyUniqueId
        ' Every call gives a new GUID in IFC's compressed GlobalId form, so each created entity
        ' gets its own identity.
        Return IfcGloballyUniqueId.FromGuid(Guid.NewGuid)
    End Function

    Public Shared Function GetDefaultDoorStyle(store As IfcStore) As IfcDoorStyle
        Dim result As IfcDoorStyle = Nothing
        If store IsNot Nothing Then
            ' Compares GlobalIds against the fixed door style GUID, so a style created earlier in
            ' this store is reused rather than duplicated.
            Dim doorStyles = (From ds In store.Instances.OfType(Of IfcDoorStyle)()
                Where ds.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultDoorStyleUid))).ToList
            result = doorStyles.FirstOrDefault
            If result Is Nothing Then
                ' Creating the style adds entities, so this branch needs an open transaction on
                ' the store, as xbim requires for any new instance.
                result = Create.DefaultDoorStyle(store)
            End If
        End If
        Return result
    End Function

    Public Shared Function GetDefaultWindowStyle(store As IfcStore) As IfcWindowStyle
        Dim result As IfcWindowStyle = Nothing
        If store IsNot Nothing Then
            ' Same find-or-create pattern as the door style, keyed by the fixed window style GUID.
            Dim windowStyles = (From ds In store.Instances.OfType(Of IfcWindowStyle)()
                Where ds.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultWindowStyleUid))).ToList
            result = windowStyles.FirstOrDefault
            If result Is Nothing Then
                result = Create.DefaultWindowStyle(store)
            End If
        End If
        Return result
    End Function

    Public Shared Function GetDefaultWallStyle(store As IfcStore) As IfcWallType
        Dim result As IfcWallType = Nothing
        If store IsNot Nothing Then
            ' Same find-or-create pattern, keyed by the fixed wall type GUID; Create.Wall links
            ' every new wall to this one type.
            Dim wallStyles = (From ds In store.Instances.OfType(Of IfcWallType)()
                Where ds.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultWallStyleUid))).ToList
            result = wallStyles.FirstOrDefault
            If result Is Nothing Then
                result = Create.DefaultWallStyle(store)
            End If
        End If
        Return result
    End Function

    Public Shared Sub SetDefaultNumericStringReplace()
        ' Replacements run in the dictionary's enumeration order, and "m2" comes before "m":
        ' "12m2" becomes "12", while applying "m" first would leave "122". Spaces go first, so "H
        ' = 250" reduces to "250".
        m_NumericStringReplace = New Dictionary(Of String, String) From {
            {" ", ""},
            {"h", ""},
            {"H", ""},
            {"=", ""},
            {"c", ""},
            {"C", ""},
            {"m2", ""},
            {"m", ""},
            {"M", ""}
           }
    End Sub

    ''' <summary>
    ''' Reads position offsets and heights from CAD-style properties and applies them to currentPos
    ''' and elementHeight. currentPos is changed in place, because result is the same point object,
    ''' and is also written back through ByRef. Values are divided by correctionScale: with scale
    ''' 1000, DIM_HOEHE "2500" gives a height of 2.5 and MOVE_POS_Z "100" raises Z by 0.1.
    ''' </summary>
    Public Shared Function GetRealIfcPosAndHeight(ByRef currentPos As IfcCartesianPoint,
                                                  ByRef elementHeight As Double,
                                                  properties As Dictionary(Of String, String),
                                                  Optional correctionScale As Double = 1.0) As IfcCartesianPoint
        Dim result As IfcCartesianPoint = currentPos
        Dim realElementHeight As Double = elementHeight

        ' An empty or missing property dictionary leaves both ByRef arguments untouched and
        ' returns the incoming point.
        If properties?.Count > 0 Then
            ' Tracks whether a height key has been seen: the first one replaces the incoming
            ' height, later ones add to it, so DIM_HOEHE 2.5 followed by RAUM_HOEHE 0.3 gives 2.8.
            Dim hasHScale As Boolean = False

            For Each [property] In properties
                If [property].Value <> String.Empty Then
                    ' Strips unit letters and markers with the shared replacement table; values
                    ' that still are not numeric, such as text labels, are skipped silently.
                    Dim value = CleanPropertyValueString([property].Value, NumericStringReplace)
                    If value <> String.Empty AndAlso IsNumeric(value) Then
                        ' A correctionScale of zero would make CDbl(value) / 0 an infinity or NaN,
                        ' since VB's "/" works in Double; callers pass a non-zero scale.
                        Dim pValue = CDbl(value) / correctionScale

                        ' Keys are upper-cased and compared to the enum member names, so
                        ' "move_pos_x" and "MOVE_POS_X" both match; any other key is ignored.
                        Select Case [property].Key.ToUpper
                            Case IFCHelper.CadAttributeNames.DIM_HOEHE.ToString,
                                 IFCHelper.CadAttributeNames.RAUM_HOEHE.ToString,
                                 IFCHelper.CadAttributeNames.MITTLERE_GESCHOSSHOEHE.ToString
                                If hasHScale Then
                                    realElementHeight += pValue
                                Else
                                    realElementHeight = pValue
                                    hasHScale = True
                                End If

                            ' MOVE_* keys are relative: they add to whatever the coordinate holds
                            ' at this point of the loop.
                            Case IFCHelper.FakeIfcAttributeNames.MOVE_POS_X.ToString
                                result.X += pValue
                            Case IFCHelper.FakeIfcAttributeNames.MOVE_POS_Y.ToString
                                result.Y += pValue
                            ' Parapet, installation and mounting heights all raise the element's
                            ' Z, the same as MOVE_POS_Z.
                            Case IFCHelper.CadAttributeNames.O_PARAPETHOEHE.ToString,
                                 IFCHelper.CadAttributeNames.EINBAUHOEHE.ToString,
                                 IFCHelper.CadAttributeNames.MONTAGE_HOEHE.ToString,
                                 IFCHelper.FakeIfcAttributeNames.MOVE_POS_Z.ToString
                                result.Z += pValue

                            ' REAL_* keys set the coordinate absolutely, so any MOVE on the same
                            ' axis applied before this point in the loop is discarded, while one
                            ' applied after still adds.
                            Case IFCHelper.FakeIfcAttributeNames.REAL_POS_X.ToString
                                result.X = pValue
                            Case IFCHelper.FakeIfcAttributeNames.REAL_POS_Y.ToString
                                result.Y = pValue
                            Case IFCHelper.FakeIfcAttributeNames.REAL_POS_Z.ToString
                                result.Z = pValue

                        End Select

                    End If
                End If
            Next

            elementHeight = realElementHeight
            currentPos = result
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns False without touching the model when either side is Nothing; otherwise the element
    ''' is placed in the parent's spatial containment.
    ''' </summary>
    Public Shared Function AddElement(parent As IfcSpatialStructureElement, element As IfcProduct) As Boolean
        Dim result As Boolean = False
        If parent IsNot Nothing AndAlso element IsNot Nothing Then
            parent.AddElement(element)
            result = True
        End If

        Return result
    End Function

    Public Shared Function AddElement(store As IfcStore, element As IfcProduct) As Boolean
        Dim result As Boolean = False
        If store IsNot Nothing AndAlso element IsNot Nothing Then
            ' Prefers the first storey and falls back to the first building; with neither in the
            ' store the call returns False.
            Dim location As IfcSpatialStructureElement = GetBuildingStoryDefault(store)
            If location Is Nothing Then
                location = GetBuildingDefault(store)
            End If

            result = AddElement(location, element)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Creates a single-value property holding the value as a label and appends it to the set; an
    ''' empty name adds nothing and returns False.
    ''' </summary>
    Public Shared Function AddPropertyToSet(store As IfcStore, propertySet As IIfcPropertySet, propertyName As String, Optional propertyValue As String = Nothing) As Boolean
        Dim result As Boolean = False
        If store IsNot Nothing AndAlso propertySet IsNot Nothing AndAlso propertyName <> String.Empty Then
            Dim prop = Create.CreateProperty(store, propertyName, propertyValue)
            result = AddPropertyToSet(store, propertySet, prop)

        End If

        Return result
    End Function

    ''' <summary>
    ''' Appends without checking names, so calling it twice with the same name leaves two properties
    ''' of that name in the set.
    ''' </summary>
    Public Shared Function AddPropertyToSet(store As IfcStore, propertySet As IIfcPropertySet, propertyToAdd As IfcPropertySingleValue) As Boolean
        Dim result As Boolean = False
        If store IsNot Nothing AndAlso propertySet IsNot Nothing AndAlso propertyToAdd IsNot Nothing Then
            propertySet.HasProperties.Add(propertyToAdd)
            result = True
        End If

        Return result
    End Function


    Public Shared Function AddOpening(parent As IfcElement, opening As IfcProduct) As Boolean
        Dim result As Boolean = False
        If parent IsNot Nothing AndAlso opening IsNot Nothing Then
            ' Links parent and opening through a voids relationship on the parent's model; True
            ' means the relationship entity was created.
            result = Create.IfcRelVoidsElement(parent.Model, parent, opening) IsNot Nothing
        End If

        Return result
    End Function


    ''' <summary>
    ''' Keeps only digits, commas, dots and minus signs, then turns commas into dots: "12,5 cm"
    ''' becomes "12.5".
    ''' </summary>
    Public Shared Function CleanDoubeString(str As String) As String
        If str <> String.Empty Then
            Dim pattern As String = "[^\d,.-]"
            str = System.Text.RegularExpressions.Regex.Replace(str, pattern, "")
            str = str.Replace(",", ".")
        End If
        Return str
    End Function

    ''' <summary>
    ''' Applies the optional replacements, trims, and only when the rest is numeric reduces it to a
    ''' dot-decimal number string; non-numeric text is returned after replacement and trimming only.
    ''' </summary>
    Public Shared Function CleanPropertyValueString(str As String,
                                                    Optional replaceStrs As Dictionary(Of String, String) = Nothing) As String
        ' Nothing and empty strings come back unchanged, since VB treats Nothing as equal to
        ' String.Empty here.
        If str <> String.Empty Then
            If replaceStrs?.Count > 0 Then
                For Each replace As KeyValuePair(Of String, String) In replaceStrs
                    str = str.Replace(replace.Key, replace.Value)
                Next
            End If

            str = str.Trim

            If IsNumeric(str) Then
                str = CleanDoubeString(str)
            End If
        End If

        Return str
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Factories for IFC2x3 entities in a given store; most return Nothing when the store is
    ''' Nothing and leave transactions to the caller, except the project, site, building and storey
    ''' builders, which open and commit their own.
    ''' </summary>
    Public Class Create

        ''' <summary>
        ''' Builds an empty in-memory IFC2x3 model holding one named project whose length unit is
        ''' set from the arguments; the default is metres with no prefix.
        ''' </summary>
        Public Shared Function IfcStore(name As String, Optional units As IfcSIUnitName = IfcSIUnitName.METRE, Optional unitPrefix As IfcSIPrefix? = Nothing) As IfcStore
            Dim us As New XbimEditorCredentials With {
                .ApplicationDevelopersName = TORTERIO_PropertySetName,
                .ApplicationFullName = TORTERIO_PropertySetName,
                .ApplicationIdentifier = TORTERIO_PropertySetName,
                .ApplicationVersion = "1.0",
                .EditorsFamilyName = TORTERIO_PropertySetName,
                .EditorsGivenName = TORTERIO_PropertySetName,
                .EditorsOrganisationName = TORTERIO_PropertySetName
            }

            ' The store is created in memory only; the caller decides if and where it is saved.
            Dim result As IfcStore = Xbim.Ifc.IfcStore.Create(us, Xbim.Common.Step21.XbimSchemaVersion.Ifc2X3, XbimStoreType.InMemoryModel)

            Using txn = Transaction.Create(result, "Initialise Model")
                Dim prj As IfcProject = result.Instances.New(Of IfcProject)()
                ' Initialize sets the standard unit assignment first; the length unit is then
                ' overwritten, so a call with unitPrefix MILLI gives millimetres.
                prj.Initialize(ProjectUnits.SIUnitsUK)
                prj.GlobalId = GetIfcUid()
                prj.SetOrChangeSiUnit(IfcUnitEnum.LENGTHUNIT, units, unitPrefix) ' Units default
                prj.Name = name

                Transaction.Submit(txn)
            End Using

            Return result
        End Function

        ''' <summary> Creates a new Ifc-Site that gets added to the default Ifc-Project </summary>
        ''' <param name="store"></param>
        ''' <param name="pos"></param>
        ''' <returns></returns>
        Public Shared Function IfcSite(store As IfcStore, name As String, Optional pos As IfcCartesianPoint = Nothing) As IfcSite
            Dim result As IfcSite = Nothing
            If store IsNot Nothing Then
                Using txn = Transaction.Create(store, "Create Site")
                    result = store.Instances.New(Of IfcSite)()
                    result.Name = name
                    result.CompositionType = IfcElementCompositionEnum.ELEMENT
                    result.GlobalId = GetIfcUid()
                    If pos Is Nothing Then
                        pos = IfcCartesianPoint(store, 0, 0, 0)
                    End If
                    ' The point's coordinates are copied into a new placement with no rotation, so
                    ' later changes to pos do not move the site.
                    result.ObjectPlacement = IfcLocalPlacement(store, pos)
                    Dim project = GetProjectDefault(store)
                    project?.AddSite(result)

                    Transaction.Submit(txn)
                End Using
            End If

            Return result
        End Function

        ''' <summary> Creates a new Ifc-Building that gets added to a given Ifc-Site or the default Ifc-Project </summary>
        ''' <param name="store"></param>
        ''' <param name="pos"></param>
        ''' <param name="site"></param>
        ''' <returns></returns>
        Public Shared Function IfcBuilding(store As IfcStore, name As String, Optional pos As IfcCartesianPoint = Nothing, Optional site As IfcSite = Nothing) As IfcBuilding
            Dim result As IfcBuilding = Nothing
            If store IsNot Nothing Then
                Using txn = Transaction.Create(store, "Create Building")
                    result = store.Instances.New(Of IfcBuilding)()
                    result.Name = name
                    result.CompositionType = IfcElementCompositionEnum.ELEMENT
                    result.GlobalId = GetIfcUid()
                    If pos Is Nothing Then
                        pos = IfcCartesianPoint(store, 0, 0, 0)
                    End If
                    result.ObjectPlacement = IfcLocalPlacement(store, pos)
                    If site IsNot Nothing Then
                        site.AddBuilding(result)
                    Else
                        Dim project = GetProjectDefault(store)
                        project?.AddBuilding(result)
                    End If

                    Transaction.Submit(txn)
                End Using
            End If

            Return result
        End Function

        ''' <summary> Creates a new Ifc-BuildingStory that gets added to a given Ifc-Building </summary>
        ''' <param name="store"></param>
        ''' <param name="name"></param>
        ''' <param name="building"></param>
        ''' <param name="pos"></param>
        ''' <returns></returns>
        Public Shared Function IfcBuildingStory(store As IfcStore, building As IfcBuilding, name As String, Optional pos As IfcCartesianPoint = Nothing) As IfcBuildingStorey
            Dim result As IfcBuildingStorey = Nothing
            If store IsNot Nothing AndAlso building IsNot Nothing Then
                Using txn = Transaction.Create(store, "Create BuildingStorey")
                    result = store.Instances.New(Of IfcBuildingStorey)()
                    result.Name = name
                    result.CompositionType = IfcElementCompositionEnum.ELEMENT
                    result.GlobalId = GetIfcUid()
                    If pos Is Nothing Then
                        pos = IfcCartesianPoint(store, 0, 0, 0)
                    End If
                    result.ObjectPlacement = IfcLocalPlacement(store, pos)
                    ' Puts the storey under the building through the same AddElement extension
                    ' used for products, so GetBuildingStoryDefault can find it as the default
                    ' parent.
                    building.AddElement(result)

                    Transaction.Submit(txn)
                End Using
            End If
            Return result
        End Function

        ''' <summary> Create a new IfcCartesianPoint Entity </summary>
        ''' <param name="x">Position X</param>
        ''' <param name="y">Position Y</param>
        ''' <param name="z">Position Z</param>
        ''' <returns></returns>
        Public Shared Function IfcCartesianPoint(store As IfcStore,
                                                 Optional x As Double = 0,
                                                 Optional y As Double = 0,
                                                 Optional z As Double = 0) As IfcCartesianPoint
            Dim result As IfcCartesianPoint = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcCartesianPoint)()
                ' All three coordinates are set, so the point is always three-dimensional.
                result.SetXYZ(x, y, z)
            End If

            Return result
        End Function

        Public Shared Function IfcAxis2Placement2D(store As IfcStore,
                                                   Optional x As Double = 0,
                                                   Optional y As Double = 0,
                                                   Optional z As Double = 0) As IfcAxis2Placement2D
            Dim result As IfcAxis2Placement2D = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcAxis2Placement2D)()
                ' The placement's location gets all three coordinates, including z, even though
                ' the placement is two-dimensional.
                result.Location = IfcCartesianPoint(store, x, y, z)
            End If

            Return result
        End Function

        Public Shared Function IfcAxis2Placement2D(store As IfcStore, point As IfcCartesianPoint) As IfcAxis2Placement2D
            ' point must not be Nothing; its coordinates are copied into a new point rather than
            ' sharing the entity.
            Return IfcAxis2Placement2D(store, point.X, point.Y, point.Z)
        End Function

        ''' <summary> Creates an IfcAxis2Placement3D entyty from a given </summary>
        ''' <param name="store"></param>
        ''' <param name="x">X</param>
        ''' <param name="y">Y</param>
        ''' <param name="z">Z</param>
        ''' <param name="rot">Rotation around Z-Axis</param>
        ''' <returns></returns>
        Public Shared Function IfcAxis2Placement3D(store As IfcStore,
                                                   Optional x As Double = 0,
                                                   Optional y As Double = 0,
                                                   Optional z As Double = 0,
                                                   Optional rot As Double = 0) As IfcAxis2Placement3D
            ' rot is in radians and turns only the X reference direction around Z; rot = π/2 turns
            ' (1,0,0) into (0,1,0), while the Z axis stays (0,0,1).
            Dim result As IfcAxis2Placement3D = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcAxis2Placement3D)()
                result.Location = IfcCartesianPoint(store, x, y, z)

                Dim refDir = New XbimPoint3D(1, 0, 0)
                Dim axis = New XbimPoint3D(0, 0, 1)

                ' With no rotation the reference direction stays on X and the matrix step is
                ' skipped.
                If rot <> 0 Then
                    Dim rotMatrix As New XbimMatrix3D
                    rotMatrix.RotateAroundZAxis(rot)
                    refDir = rotMatrix.Transform(refDir)
                End If

                ' Both directions are written explicitly, so every placement from here carries
                ' full axis information.
                result.RefDirection = IFCHelper.Create.IfcDirection(store, refDir)

                result.Axis = IFCHelper.Create.IfcDirection(store, axis)
            End If

            Return result
        End Function

        Public Shared Function IfcDirection(store As IfcStore, point As XbimPoint3D) As IfcDirection
            ' Copies the xbim point's components into a new IFC direction entity.
            Return IfcDirection(store, point.X, point.Y, point.Z)
        End Function

        Public Shared Function IfcDirection(store As IfcStore,
                                            Optional x As Double = 0,
                                            Optional y As Double = 0,
                                            Optional z As Double = 0) As IfcDirection
            Dim result As IfcDirection = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcDirection)()
                ' The components are stored as given; no normalisation happens here.
                result.SetXYZ(x, y, z)
            End If

            Return result
        End Function

        Public Shared Function IfcPolyline(store As IfcStore, Optional ifcPoints As List(Of IfcCartesianPoint) = Nothing) As IfcPolyline
            Dim result As IfcPolyline = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcPolyline)()
                ' Points are added by reference, so the same point entities may be shared by other
                ' curves; an empty or missing list gives a polyline with no points.
                If ifcPoints?.Count > 0 Then result.Points.AddRange(ifcPoints)
            End If

            Return result
        End Function

        Public Shared Function IfcCompositeCurveSegment(store As IfcStore,
                                                        Optional sameSense As Boolean = True,
                                                        Optional transition As IfcTransitionCode = IfcTransitionCode.CONTINUOUS) As IfcCompositeCurveSegment
            Dim result As IfcCompositeCurveSegment = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcCompositeCurveSegment)()
                ' The defaults give a continuous segment that runs in the curve's own direction,
                ' the form used for each segment of Create.IfcCompositeCurve.
                result.Transition = transition
                result.SameSense = sameSense
            End If

            Return result
        End Function

        ''' <summary>
        ''' Erstellt eine Lokale Platzierung für ein Ifc-Element
        ''' </summary>
        ''' <param name="store"></param>
        ''' <param name="x"></param>
        ''' <param name="y"></param>
        ''' <param name="z"></param>
        ''' <param name="rot"></param>
        ''' <returns></returns>
        Public Shared Function IfcLocalPlacement(store As IfcStore,
                                                 Optional x As Double = 0,
                                                 Optional y As Double = 0,
                                                 Optional z As Double = 0,
                                                 Optional rot As Double = 0) As IfcLocalPlacement
            ' Unlike the other factories there is no store check, so store must not be Nothing
            ' here.
            Dim result As IfcLocalPlacement = store.Instances.New(Of IfcLocalPlacement)
            ' The relative placement gets its own new location point built from x, y, z, and rot
            ' in radians turns its X direction about Z.
            result.RelativePlacement = IfcAxis2Placement3D(store, x, y, z, rot)

            Return result
        End Function

        Public Shared Function IfcLocalPlacement(store As IfcStore, pos As IfcCartesianPoint, Optional rot As Double = 0) As IfcLocalPlacement
            ' pos must not be Nothing; only its coordinates are used, so the point entity itself
            ' is not linked into the placement.
            Return IfcLocalPlacement(store, pos.X, pos.Y, pos.Z, rot)
        End Function

        ''' <summary>
        ''' Gibt einen Kreis einer bestimmten Position zurück
        ''' </summary>
        ''' <param name="store"></param>
        ''' <param name="radius">Radius</param>
        ''' <param name="position">Platzierung</param>
        ''' <returns></returns>
        Public Shared Function IfcCircle(store As IfcStore, radius As Double, position As IfcAxis2Placement3D) As IfcCircle
            Dim result As IfcCircle = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcCircle)
                ' The three-dimensional overload serves the arcs of Create.IfcCompositeCurve; the
                ' two-dimensional one serves profile use.
                result.Position = position
                result.Radius = radius
            End If

            Return result
        End Function

        Public Shared Function IfcCircle(store As IfcStore, radius As Double, position As IfcAxis2Placement2D) As IfcCircle
            Dim result As IfcCircle = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcCircle)
                result.Position = position
                result.Radius = radius
            End If

            Return result
        End Function

        Public Shared Function IfcCircleProfileDef(store As IfcStore, radius As Double, position As IfcAxis2Placement2D) As IfcCircleProfileDef
            Dim result As IfcCircleProfileDef = Nothing

            If store IsNot Nothing Then
                ' A circle profile centred on the given 2D placement; radius is taken as is with
                ' no range check.
                result = store.Instances.New(Of IfcCircleProfileDef)
                result.Position = position
                result.Radius = radius
            End If

            Return result
        End Function

        ''' <summary>
        ''' Turns each CurveHelper into one segment of a composite curve, in list order: arcs become
        ''' trimmed circles, everything else a straight two-point polyline from StartPoint to
        ''' EndPoint.
        ''' </summary>
        Public Shared Function IfcCompositeCurve(store As IfcStore, ifcCurves As List(Of CurveHelper)) As IfcCompositeCurve
            Dim result As IfcCompositeCurve = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcCompositeCurve)()
                If ifcCurves?.Count > 0 Then
                    For Each curve In ifcCurves
                        Dim compositeCurveSegment = IfcCompositeCurveSegment(store)
                        If curve.IsArc Then
                            Dim trimmedCurve = store.Instances.New(Of IfcTrimmedCurve)()
                            ' The circle is centred on the curve's centre with an unrotated
                            ' placement, so angle zero lies along +X.
                            Dim circlePosition = IfcAxis2Placement3D(store, curve.Center.X, curve.Center.Y, curve.Center.Z)
                            Dim circle = IfcCircle(store, curve.Radius, circlePosition)
                            ' Angles arrive in degrees and are trimmed as parameters in radians:
                            ' 90 degrees becomes π/2, about 1.5708.
                            Dim startAngle As IfcParameterValue = IFCMath.DegreeToRad(curve.EndAngle)
                            Dim endAngle As IfcParameterValue = IFCMath.DegreeToRad(curve.StartAngle)
                            trimmedCurve.Trim1.Add(startAngle)
                            trimmedCurve.Trim2.Add(endAngle)
                            trimmedCurve.BasisCurve = circle
                            ' PARAMETER tells readers to trust the angle trims over any point
                            ' trims, since only angles are given.
                            trimmedCurve.MasterRepresentation = IfcTrimmingPreference.PARAMETER
                            compositeCurveSegment.SameSense = True
                            compositeCurveSegment.ParentCurve = trimmedCurve
                        Else
                            ' Each straight piece gets its own new endpoints, so neighbouring
                            ' segments do not share point entities.
                            Dim polyLine = IfcPolyline(store, {Convert.CreateIfcCartesianPoint(store, curve.StartPoint), Convert.CreateIfcCartesianPoint(store, curve.EndPoint)}.ToList)
                            compositeCurveSegment.ParentCurve = polyLine
                        End If

                        result.Segments.Add(compositeCurveSegment)

                    Next

                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds a rectangle profile of width by height centred on a 2D placement at x, y, z, with
        ''' its X direction turned by rotation plus π radians.
        ''' </summary>
        Public Shared Function IfcRectangleProfileDef(store As IfcStore,
                                                      Optional width As Double = 0,
                                                      Optional height As Double = 0,
                                                      Optional profileType As IfcProfileTypeEnum = IfcProfileTypeEnum.AREA,
                                                      Optional x As Double = 0,
                                                      Optional y As Double = 0,
                                                      Optional z As Double = 0,
                                                      Optional rotation As Double = 0) As IfcRectangleProfileDef
            Dim result As IfcRectangleProfileDef = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcRectangleProfileDef)
                result.ProfileType = profileType
                result.XDim = width
                result.YDim = height
                result.Position = IfcAxis2Placement2D(store, x, y, z)
                Dim Rotate As New XbimMatrix3D
                ' Adding π flips the direction: with rotation 0 the reference direction becomes
                ' (-1,0,0), and with rotation π/2 it becomes (0,-1,0).
                Rotate.RotateAroundZAxis(rotation + Math.PI)
                ' P(1) reads the placement's current X axis, which is the default (1,0,0) because
                ' RefDirection has not been set yet; that is what gets rotated.
                Dim refdirToMove As XbimVector3D = Rotate.Transform(result.Position.P(1))
                result.Position.RefDirection = IfcDirection(store, refdirToMove.X, refdirToMove.Y, refdirToMove.Z)
            End If

            Return result
        End Function

        ''' <summary>
        ''' An empty profile whose outer curve must be assigned afterwards; the overloads below do
        ''' that.
        ''' </summary>
        Public Shared Function IfcArbitraryClosedProfileDef(store As IfcStore, Optional profileType As IfcProfileTypeEnum = IfcProfileTypeEnum.CURVE) As IfcArbitraryClosedProfileDef
            Dim result As IfcArbitraryClosedProfileDef = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcArbitraryClosedProfileDef)
                result.ProfileType = profileType
            End If

            Return result
        End Function

        Public Shared Function IfcArbitraryClosedProfileDef(store As IfcStore,
                                                            curve As IfcCurve,
                                                            Optional profileType As IfcProfileTypeEnum = IfcProfileTypeEnum.CURVE) As IfcArbitraryClosedProfileDef
            ' Reuses the empty overload, so a Nothing store passes Nothing straight through.
            Dim result As IfcArbitraryClosedProfileDef = IfcArbitraryClosedProfileDef(store, profileType)

            If result IsNot Nothing Then
                result.OuterCurve = curve
            End If

            Return result
        End Function

        Public Shared Function IfcArbitraryClosedProfileDef(store As IfcStore,
                                                            ifcPoints As List(Of IfcCartesianPoint),
                                                            Optional profileType As IfcProfileTypeEnum = IfcProfileTypeEnum.CURVE) As IfcArbitraryClosedProfileDef
            Dim result As IfcArbitraryClosedProfileDef = Nothing

            If store IsNot Nothing Then
                ' No points means no profile; the caller gets Nothing rather than an empty
                ' polyline.
                If ifcPoints?.Count > 0 Then
                    Dim polyline = IfcPolyline(store, ifcPoints)
                    result = IfcArbitraryClosedProfileDef(store, polyline, profileType)
                End If
            End If

            Return result
        End Function

        Public Shared Function IfcArbitraryClosedProfileDef(store As IfcStore,
                                                            ifcCurves As List(Of CurveHelper),
                                                            Optional profileType As IfcProfileTypeEnum = IfcProfileTypeEnum.CURVE) As IfcArbitraryClosedProfileDef
            Dim result As IfcArbitraryClosedProfileDef = Nothing

            If store IsNot Nothing Then
                ' Builds the outer boundary as a composite curve so profiles may mix arcs and
                ' straight segments.
                If ifcCurves?.Count > 0 Then
                    Dim profile = IfcCompositeCurve(store, ifcCurves)
                    result = IfcArbitraryClosedProfileDef(store, profile, profileType)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Extrudes sweptArea by height along extrudedDirection, defaulting to +Z, with the solid
        ''' placed at position, defaulting to the origin; a Nothing sweptArea leaves the solid
        ''' without an area.
        ''' </summary>
        Public Shared Function IfcExtrudedAreaSolid(store As IfcStore,
                                                    height As Double,
                                                    Optional extrudedDirection As IfcDirection = Nothing,
                                                    Optional position As IfcCartesianPoint = Nothing,
                                                    Optional sweptArea As IfcProfileDef = Nothing) As IfcExtrudedAreaSolid
            Dim result As IfcExtrudedAreaSolid = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcExtrudedAreaSolid)()
                If extrudedDirection Is Nothing Then extrudedDirection = IfcDirection(store, 0, 0, 1)
                If position Is Nothing Then position = IfcCartesianPoint(store, 0, 0, 0)
                If sweptArea IsNot Nothing Then
                    result.SweptArea = sweptArea
                End If

                result.Depth = height
                result.ExtrudedDirection = extrudedDirection
                ' Only the position's coordinates are used: a new unrotated placement is made, so
                ' the solid shares no point with the caller.
                result.Position = IfcAxis2Placement3D(store, position.X, position.Y, position.Z)
            End If

            Return result
        End Function

        Public Shared Function IfcProductDefinitionShape(store As IfcStore) As IfcProductDefinitionShape
            Dim result As IfcProductDefinitionShape = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcProductDefinitionShape)()
            End If

            Return result
        End Function

        Public Shared Function IfcShapeRepresentation(store As IfcStore,
                                                      Optional representationType As String = Nothing,
                                                      Optional representationIdentifier As String = "Body") As IfcShapeRepresentation
            Dim result As IfcShapeRepresentation = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcShapeRepresentation)()
                ' The store must already hold a geometric representation context, such as the one
                ' created with the project, because the line after this one writes to it.
                result.ContextOfItems = GetIfcGeometricRepresentationContext(store)
                If representationType <> String.Empty Then result.RepresentationType = representationType
                If representationIdentifier <> String.Empty Then
                    result.RepresentationIdentifier = representationIdentifier
                End If
                ' The identifier is written on the shared context itself, so every representation
                ' using that context sees "Body".
                result.ContextOfItems.ContextIdentifier = "Body"
            End If

            Return result
        End Function


        ''' <summary>
        ''' Chains the builders: point list to closed polyline profile, profile to solid extruded
        ''' upward by height, solid to "Body" representation, representation to product shape; an
        ''' empty point list gives Nothing.
        ''' </summary>
        Public Shared Function IfcProductDefinitionShape(store As IfcStore,
                                                         height As Double,
                                                         points As List(Of IfcCartesianPoint),
                                                         Optional position As IfcCartesianPoint = Nothing) As IfcProductDefinitionShape
            Dim result As IfcProductDefinitionShape = Nothing

            If store IsNot Nothing Then
                If points?.Count > 0 Then
                    If position Is Nothing Then position = IfcCartesianPoint(store, 0, 0, 0)
                    Dim closedProfile = IfcArbitraryClosedProfileDef(store, points)
                    Dim solid = IfcExtrudedAreaSolid(store, height, IfcDirection(store, 0, 0, 1), position, closedProfile)
                    Dim shape = IfcShapeRepresentation(store)

                    shape.Items.Add(solid)
                    result = IfcProductDefinitionShape(store)
                    result.Representations.Add(shape)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Same chain as the point-list overload, but the profile boundary is a composite curve, so
        ''' arcs stay arcs in the extruded solid.
        ''' </summary>
        Public Shared Function IfcProductDefinitionShape(store As IfcStore,
                                                         height As Double,
                                                         curves As List(Of CurveHelper),
                                                         Optional position As IfcCartesianPoint = Nothing) As IfcProductDefinitionShape
            Dim result As IfcProductDefinitionShape = Nothing

            If store IsNot Nothing Then
                If curves?.Count > 0 Then
                    If position Is Nothing Then position = IfcCartesianPoint(store, 0, 0, 0)
                    Dim closedProfile = IfcArbitraryClosedProfileDef(store, curves)
                    Dim solid = IfcExtrudedAreaSolid(store, height, IfcDirection(store, 0, 0, 1), position, closedProfile)
                    Dim shape = IfcShapeRepresentation(store)

                    shape.Items.Add(solid)
                    result = IfcProductDefinitionShape(store)
                    result.Representations.Add(shape)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Builds a faceted B-rep from the curves' endpoints: one loop at the curves' own height
        ''' and a copy raised by height, each becoming one face of the closed shell.
        ''' </summary>
        Public Shared Function IfcProductDefinitionShapeBrep(store As IfcStore,
                                                             height As Double,
                                                             curves As List(Of CurveHelper),
                                                             Optional position As IfcCartesianPoint = Nothing) As IfcFacetedBrep
            Dim result As IfcFacetedBrep = Nothing

            If store IsNot Nothing Then
                If curves?.Count > 0 Then
                    If position Is Nothing Then position = IfcCartesianPoint(store, 0, 0, 0)
                    Dim closedProfile = IfcArbitraryClosedProfileDef(store, curves)
                    Dim solid = IfcExtrudedAreaSolid(store, height, IfcDirection(store, 0, 0, 1), position, closedProfile)

                    result = store.Instances.New(Of IfcFacetedBrep)()
                    result.Outer = store.Instances.New(Of IfcClosedShell)()
                    Dim bottomPoly As IfcPolyLoop = store.Instances.New(Of IfcPolyLoop)()
                    Dim topPoly As IfcPolyLoop = store.Instances.New(Of IfcPolyLoop)()

                    ' Each curve contributes its start point then its end point to both loops, so
                    ' a chain of n curves gives loops of 2n points.
                    For Each axisCurve As CurveHelper In curves

                        bottomPoly.Polygon.Add(Convert.CreateIfcCartesianPoint(store, axisCurve.StartPoint))
                        bottomPoly.Polygon.Add(Convert.CreateIfcCartesianPoint(store, axisCurve.EndPoint))
                        ' The top loop copies the coordinates with Z lifted by height; position is
                        ' not applied to either loop.
                        topPoly.Polygon.Add(IfcCartesianPoint(store, axisCurve.StartPoint.X, axisCurve.StartPoint.Y, axisCurve.StartPoint.Z + height))
                        topPoly.Polygon.Add(IfcCartesianPoint(store, axisCurve.EndPoint.X, axisCurve.EndPoint.Y, axisCurve.EndPoint.Z + height))
                    Next

                    Dim bottomFace = store.Instances.New(Of IfcFace)()
                    Dim topFace = store.Instances.New(Of IfcFace)()
                    Dim bottomBound = store.Instances.New(Of IfcFaceBound)()
                    bottomBound.Bound = bottomPoly
                    Dim topBound = store.Instances.New(Of IfcFaceBound)()
                    topBound.Bound = topPoly
                    bottomFace.Bounds.Add(bottomBound)
                    topFace.Bounds.Add(topBound)


                    result.Outer.CfsFaces.Add(bottomFace)
                    result.Outer.CfsFaces.Add(topFace)
                End If
            End If

            Return result
        End Function

        ''' <summary> Creates an RectangularProfile based IfcProductDefinitionShape for an Ifc-Objcect or allready attached to an Ifc-Object type </summary>
        ''' <param name="store">IfcStore</param>
        ''' <param name="length">Length belongs to X to be rotated</param>
        ''' <param name="width">Width belongs to Y</param>
        ''' <param name="height">Height belongs to Z (IfcExtrusion)</param>
        ''' <param name="position">Optional IfcCartesianPoint located the profile in 3D space</param>
        ''' <param name="rotation">Optional Rotation on Z</param>
        ''' <returns>IfcProductDefinitionShape</returns>
        Public Shared Function IfcProductDefinitionShape(store As IfcStore,
                                                         length As Double, width As Double, height As Double,
                                                         position As IfcCartesianPoint,
                                                         Optional rotation As Double = 0) As IfcProductDefinitionShape
            Dim result As IfcProductDefinitionShape = Nothing
            If store IsNot Nothing Then
                ' Profile centred at 0,0,0 inside the solid; the solid's own placement then moves
                ' it to position.
                Dim rectProfile = IfcRectangleProfileDef(store, width, length, IfcProfileTypeEnum.AREA, 0, 0, 0, rotation)
                Dim solid = IfcExtrudedAreaSolid(store, height, IfcDirection(store, 0, 0, 1), position, rectProfile)
                Dim shape = IfcShapeRepresentation(store)
                shape.Items.Add(solid)
                result = IfcProductDefinitionShape(store)
                result.Representations.Add(shape)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Links an opening with the element filling it, such as a door or window; neither argument
        ''' is checked for Nothing.
        ''' </summary>
        Public Shared Function IfcRelFillsElement(store As IfcStore, relatingOpeningElement As IfcOpeningElement, relatedBuildingElement As IfcElement) As IfcRelFillsElement
            Dim result As IfcRelFillsElement = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcRelFillsElement)()
                result.RelatedBuildingElement = relatedBuildingElement
                result.RelatingOpeningElement = relatingOpeningElement
            End If

            Return result
        End Function

        ''' <summary>
        ''' Types every listed product with relatingType; an empty list or no type gives Nothing and
        ''' creates nothing.
        ''' </summary>
        Public Shared Function IfcRelDefinesByType(store As IfcStore, relatedObjects As List(Of IfcProduct), relatingType As IfcTypeObject) As IfcRelDefinesByType
            Dim result As IfcRelDefinesByType = Nothing

            If store IsNot Nothing AndAlso relatedObjects?.Count > 0 AndAlso relatingType IsNot Nothing Then
                result = store.Instances.New(Of IfcRelDefinesByType)()
                result.RelatedObjects.AddRange(relatedObjects)
                result.RelatingType = relatingType
            End If

            Return result
        End Function

        ''' <summary>
        ''' Creates the relationship that cuts an opening out of an element; both ends are required.
        ''' </summary>
        Public Shared Function IfcRelVoidsElement(store As IfcStore, relatingBuildingElement As IfcElement, relatedOpeningElement As IfcFeatureElementSubtraction) As IfcRelVoidsElement
            Dim result As IfcRelVoidsElement = Nothing

            If store IsNot Nothing Then
                If relatingBuildingElement IsNot Nothing AndAlso relatedOpeningElement IsNot Nothing Then
                    result = store.Instances.New(Of IfcRelVoidsElement)()
                    result.RelatingBuildingElement = relatingBuildingElement
                    result.RelatedOpeningElement = relatedOpeningElement
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gives a representation item a surface colour by chaining colour, rendering, surface
        ''' style, style assignment and styled item; store must not be Nothing.
        ''' </summary>
        Public Shared Sub IfcColorItem(store As IfcStore, elementColor As Drawing.Color, representationItem As IfcRepresentationItem)
            Dim color = store.Instances.New(Of IfcColourRgb)()
            ' Byte channels 0 to 255 become 0 to 1 by division in Double: R = 255 gives 1.0, R =
            ' 128 gives about 0.502.
            color.Red = elementColor.R / 255
            color.Green = elementColor.G / 255
            color.Blue = elementColor.B / 255

            Dim SurfaceRendering = store.Instances.New(Of IfcSurfaceStyleRendering)
            SurfaceRendering.SurfaceColour = color

            Dim SurfaceStyle = store.Instances.New(Of IfcSurfaceStyle)
            SurfaceStyle.Styles.Add(SurfaceRendering)

            Dim PresentationStyleAssignment = store.Instances.New(Of IfcPresentationStyleAssignment)
            PresentationStyleAssignment.Styles.Add(SurfaceStyle)

            ' The styled item is what ties the style chain to the geometry; nothing is returned
            ' because the link lives only in this entity.
            Dim StyledItem = store.Instances.New(Of IfcStyledItem)
            StyledItem.Item = representationItem
            StyledItem.Styles.Add(PresentationStyleAssignment)


        End Sub

        ''' <summary>
        ''' Creates a B-rep with an empty closed shell, optionally seeded with one face; further
        ''' faces go into Outer.CfsFaces.
        ''' </summary>
        Public Shared Function IfcFacetedBrep(store As IfcStore, Optional face As IfcFace = Nothing) As IfcFacetedBrep
            Dim result As IfcFacetedBrep = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcFacetedBrep)
                result.Outer = store.Instances.New(Of IfcClosedShell)

                If face IsNot Nothing Then
                    result.Outer.CfsFaces.Add(face)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' A face with one bound when given; further bounds are added to Bounds by the caller.
        ''' </summary>
        Public Shared Function IfcFace(store As IfcStore, Optional faceBound As IfcFaceBound = Nothing) As IfcFace
            Dim result As IfcFace = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcFace)()
                If faceBound IsNot Nothing Then
                    result.Bounds.Add(faceBound)
                End If
            End If

            Return result
        End Function

        Public Shared Function IfcFaceBound(store As IfcStore, Optional polyLoop As IfcPolyLoop = Nothing) As IfcFaceBound
            Dim result As IfcFaceBound = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcFaceBound)()
                If polyLoop IsNot Nothing Then
                    result.Bound = polyLoop
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Same as IfcFaceBound but marks the loop as the outer boundary of its face.
        ''' </summary>
        Public Shared Function IfcFaceOuterBound(store As IfcStore, Optional polyLoop As IfcPolyLoop = Nothing) As IfcFaceOuterBound
            Dim result As IfcFaceOuterBound = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcFaceOuterBound)()
                If polyLoop IsNot Nothing Then
                    result.Bound = polyLoop
                End If
            End If

            Return result

        End Function

        Public Shared Function IfcPolyLoop(store As IfcStore, Optional points As List(Of IfcCartesianPoint) = Nothing) As IfcPolyLoop
            Dim result As IfcPolyLoop = Nothing

            If store IsNot Nothing Then
                result = store.Instances.New(Of IfcPolyLoop)()
                ' Points are added in list order, which fixes the loop's winding and so which way
                ' its face points.
                If points?.Count > 0 Then
                    For Each point In points
                        result.Polygon.Add(point)
                    Next
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Shared creation path for typed elements: creates T, names it, gives it a new GlobalId,
        ''' the representation and a local placement at position with rot in radians. result is
        ''' typed Object, so the property sets are late-bound; T must have Name, GlobalId,
        ''' Representation and ObjectPlacement, or they fail at run time.
        ''' </summary>
        Public Shared Function IFCElement(Of T As IInstantiableEntity)(store As IfcStore,
                                                                       representation As IfcProductRepresentation,
                                                                       Optional position As IfcCartesianPoint = Nothing,
                                                                       Optional name As String = "A IFCElement",
                                                                       Optional rot As Double = 0) As T
            Dim result As Object = Nothing
            If store IsNot Nothing Then
                result = store.Instances.New(Of T)()
                ' An empty name falls back to the default label, so every element gets a name.
                If name = String.Empty Then name = "A IFCElement"
                ' A new instance usually has no name yet, so the first branch wraps the text in a
                ' label; the second relies on implicit conversion.
                If result.Name Is Nothing Then
                    result.Name = New IfcLabel(name)
                Else
                    result.Name = name
                End If
                result.GlobalId = GetIfcUid()
                If representation IsNot Nothing Then
                    result.Representation = representation
                End If

                ' A missing position places the element at the origin; the point's coordinates are
                ' copied into a new placement.
                If position Is Nothing Then position = IfcCartesianPoint(store, 0, 0, 0)

                result.ObjectPlacement = IfcLocalPlacement(store, position, rot)
            End If

            Return result
        End Function

        Public Shared Function Wall(store As IfcStore,
                                    representation As IfcProductRepresentation,
                                    Optional position As IfcCartesianPoint = Nothing,
                                    Optional name As String = "A Standard Wall") As IfcWallStandardCase
            Dim result As IfcWallStandardCase = IFCElement(Of IfcWallStandardCase)(store, representation, position, name)
            If result IsNot Nothing Then
                ' Every wall is linked to the one shared default wall type, which is created on
                ' first use with its fixed GUID.
                Dim wallStyle = GetDefaultWallStyle(store)
                If wallStyle IsNot Nothing Then
                    ' A new relationship is created per wall rather than adding the wall to an
                    ' existing one, so the type gains one relationship per call.
                    IfcRelDefinesByType(store, New List(Of IfcProduct)({result}), wallStyle)
                End If

            End If

            Return result
        End Function

        Public Shared Function Space(store As IfcStore,
                                     representation As IfcProductRepresentation,
                                     Optional position As IfcCartesianPoint = Nothing,
                                     Optional name As String = "A Standard Room",
                                     Optional nameLong As String = "") As IfcSpace
            Dim result As IfcSpace = IFCElement(Of IfcSpace)(store, representation, position, name)
            If result IsNot Nothing Then
                ' LongName first gets the name plus a new GUID, for example "Room 1_<guid>", which
                ' keeps it unique when no long name is given.
                result.LongName = result.Name.ToString & "_" & Guid.NewGuid.ToString

                If nameLong <> String.Empty Then
                    result.LongName = nameLong
                End If
            End If

            Return result
        End Function

        Public Shared Function Door(store As IfcStore,
                                    representation As IfcProductRepresentation,
                                    Optional position As IfcCartesianPoint = Nothing,
                                    Optional name As String = "IFCDoor") As IfcDoor
            Dim result As IfcDoor = IFCElement(Of IfcDoor)(store, representation, position, name)
            If result IsNot Nothing Then
                ' Doors are typed with the shared default door style, found by its fixed GUID or
                ' created on first use.
                Dim dStyle = GetDefaultDoorStyle(store)
                If dStyle IsNot Nothing Then
                    IfcRelDefinesByType(store, New List(Of IfcProduct)({result}), dStyle)
                End If
            End If

            Return result
        End Function

        Public Shared Function Window(store As IfcStore,
                                      representation As IfcProductRepresentation,
                                      Optional position As IfcCartesianPoint = Nothing,
                                      Optional name As String = "IFCWindow") As IfcWindow
            Dim result As IfcWindow = IFCElement(Of IfcWindow)(store, representation, position, name)
            If result IsNot Nothing Then
                ' Windows are typed with the shared default window style in the same way.
                Dim wStyle = GetDefaultWindowStyle(store)
                If wStyle IsNot Nothing Then
                    IfcRelDefinesByType(store, New List(Of IfcProduct)({result}), wStyle)
                End If
            End If

            Return result
        End Function

        Public Shared Function Slab(store As IfcStore,
                                    representation As IfcProductRepresentation,
                                    Optional position As IfcCartesianPoint = Nothing,
                                    Optional name As String = "IFCSlab") As IfcSlab
            ' Slabs get no type link, unlike walls, doors and windows.
            Dim result As IfcSlab = IFCElement(Of IfcSlab)(store, representation, position, name)

            Return result
        End Function

        Public Shared Function ElementProxy(store As IfcStore,
                                            representation As IfcProductRepresentation,
                                            Optional position As IfcCartesianPoint = Nothing,
                                            Optional name As String = "A Standard IFCElement",
                                            Optional rot As Double = 0) As IfcBuildingElementProxy
            ' The only element factory that passes rot through; Import relies on it to place
            ' copied elements rotated.
            Return IFCElement(Of IfcBuildingElementProxy)(store, representation, position, name, rot)
        End Function

        Public Shared Function OpeningElement(store As IfcStore,
                                              representation As IfcProductRepresentation,
                                              Optional position As IfcCartesianPoint = Nothing,
                                              Optional name As String = "OpeningElement") As IfcOpeningElement
            ' Opening elements carry no type; they are tied to walls separately through AddOpening
            ' or IfcRelVoidsElement.
            Return IFCElement(Of IfcOpeningElement)(store, representation, position, name)
        End Function

        ''' <summary>
        ''' Creates the shared door style under its fixed GlobalId, which is what later lookups in
        ''' GetDefaultDoorStyle match on; store must not be Nothing.
        ''' </summary>
        Public Shared Function DefaultDoorStyle(store As IfcStore) As IfcDoorStyle
            Dim result As IfcDoorStyle = store.Instances.New(Of IfcDoorStyle)()
            result.Name = "Tür-Stil"
            result.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultDoorStyleUid))

            ' With ParameterTakesPrecedence set, the panel and lining parameters below describe
            ' the door's shape, not any attached geometry.
            result.ParameterTakesPrecedence = True
            result.ConstructionType = IfcDoorStyleConstructionEnum.NOTDEFINED
            result.OperationType = IfcDoorStyleOperationEnum.SINGLE_SWING_LEFT

            Dim panel As IfcDoorPanelProperties = store.Instances.New(Of IfcDoorPanelProperties)()

            panel.Description = "Türblatt-Sachmerkmale - Panel1"
            panel.PanelOperation = IfcDoorPanelOperationEnum.SWINGING
            panel.PanelPosition = IfcDoorPanelPositionEnum.MIDDLE
            panel.PanelWidth = 1
            panel.PanelDepth = 40.0

            Dim lining As IfcDoorLiningProperties = store.Instances.New(Of IfcDoorLiningProperties)()

            lining.LiningOffset = 300.0
            lining.LiningThickness = 50.0

            ' Panel and lining properties are attached as the style's property sets.
            result.AddPropertySet(panel)
            result.AddPropertySet(lining)

            Return result
        End Function

        Public Shared Function DefaultWindowStyle(store As IfcStore) As IfcWindowStyle
            Dim result As IfcWindowStyle = store.Instances.New(Of IfcWindowStyle)()
            result.Name = "Fenster-Stil"
            ' The fixed GUID makes this style the one GetDefaultWindowStyle finds on later calls.
            result.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultWindowStyleUid))
            result.ConstructionType = IfcWindowStyleConstructionEnum.NOTDEFINED
            result.OperationType = IfcWindowStyleOperationEnum.SINGLE_PANEL

            Return result
        End Function

        Public Shared Function DefaultWallStyle(store As IfcStore) As IfcWallType
            Dim result As IfcWallType = store.Instances.New(Of IfcWallType)()
            result.Name = "Wand-Stil"
            ' Only name and fixed GlobalId are set; GetDefaultWallStyle finds the type again
            ' through that id.
            result.GlobalId = IfcGloballyUniqueId.FromGuid(New Guid(DefaultWallStyleUid))

            Return result
        End Function

        ''' <summary>
        ''' Creates a named, unattached property set with a new GlobalId; AddPropertySetToProduct
        ''' links it to a product.
        ''' </summary>
        Public Shared Function PropertySet(store As IfcStore, propertySetName As String) As IIfcPropertySet
            Dim result As IIfcPropertySet = Nothing

            If store IsNot Nothing AndAlso propertySetName IsNot String.Empty Then
                result = store.Instances.New(Of IfcPropertySet)()
                result.Name = propertySetName
                result.GlobalId = GetIfcUid()
            End If

            Return result
        End Function


        ''' <summary>
        ''' Finds a property set on the product by case-insensitive name, or creates one under that
        ''' name and relates it to the product, so repeated calls reuse the same set.
        ''' </summary>
        Public Shared Function CreateAndAddPropertySet(store As IfcStore, product As Xbim.Ifc4.Interfaces.IIfcProduct, propertySetName As String) As IIfcPropertySet
            Dim result As IIfcPropertySet = Nothing

            If store IsNot Nothing AndAlso product IsNot Nothing AndAlso propertySetName IsNot String.Empty Then
                Dim vPropSet = (From r In product.IsDefinedBy Where TypeOf r.RelatingPropertyDefinition Is IIfcPropertySet AndAlso CType(r.RelatingPropertyDefinition, IIfcPropertySet).Name.ToString.ToLower = propertySetName.ToLower)
                If vPropSet IsNot Nothing Then
                    If vPropSet.Count > 0 Then
                        ' When several sets share the name, the first one found through
                        ' IsDefinedBy is returned.
                        result = CType(vPropSet(0).RelatingPropertyDefinition, IIfcPropertySet)
                    Else
                        result = PropertySet(store, propertySetName)
                        AddPropertySetToProduct(store, product, result)
                    End If
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Creates a new relationship per call, so relating the same set twice adds a second
        ''' relationship rather than reusing the first.
        ''' </summary>
        Public Shared Function AddPropertySetToProduct(store As IfcStore, product As Xbim.Ifc4.Interfaces.IIfcProduct, propertySet As IIfcPropertySet) As Boolean
            Dim result As Boolean = False
            If store IsNot Nothing AndAlso product IsNot Nothing AndAlso propertySet IsNot Nothing Then
                Dim relDefPropSet As IfcRelDefinesByProperties = store.Instances.New(Of IfcRelDefinesByProperties)()
                relDefPropSet.RelatingPropertyDefinition = propertySet
                relDefPropSet.RelatedObjects.Add(product)

                result = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Every value is stored as a label, even when it holds a number; Nothing is passed to the
        ''' label unchanged.
        ''' </summary>
        Public Shared Function CreateProperty(store As IfcStore, propertyName As String, Optional value As String = Nothing) As IfcPropertySingleValue
            Dim result As IfcPropertySingleValue = Nothing
            If store IsNot Nothing AndAlso propertyName IsNot String.Empty Then
                result = store.Instances.New(Of IfcPropertySingleValue)()
                result.Name = propertyName
                result.NominalValue = New IfcLabel(value)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds one single-value property per dictionary entry, all as labels, without attaching
        ''' them to any set; the caller adds them where needed.
        ''' </summary>
        Public Shared Function Propert(store As IfcStore, properties As Dictionary(Of String, String)) As List(Of IfcPropertySingleValue)
            Dim result As List(Of IfcPropertySingleValue) = New List(Of IfcPropertySingleValue)
            If store IsNot Nothing AndAlso properties?.Count > 0 Then
                For Each prop In properties
                    If prop.Key IsNot String.Empty Then
                        Dim cProp = store.Instances.New(Of IfcPropertySingleValue)()
                        cProp.Name = prop.Key
                        cProp.NominalValue = New IfcLabel(prop.Value)

                        result.Add(cProp)
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Merges the dictionary into the set: names already present, compared case-insensitively,
        ''' get the new value as a label, and missing names are appended as new properties. product
        ''' is only checked for Nothing.
        ''' </summary>
        Public Shared Function AddProductProperties(store As IfcStore, product As Xbim.Ifc4.Interfaces.IIfcProduct, propertySet As IIfcPropertySet, properties As Dictionary(Of String, String)) As Boolean
            Dim result As Boolean = False

            If store IsNot Nothing AndAlso product IsNot Nothing AndAlso properties IsNot Nothing AndAlso propertySet IsNot Nothing Then
                For Each kv In properties
                    ' Several properties in one set may match the same key; all single-value ones
                    ' among them get the new value.
                    Dim vProp = propertySet.HasProperties.Where(Function(p) p.Name.ToString.ToLower = kv.Key.ToLower)
                    If vProp IsNot Nothing AndAlso vProp.Count > 0 Then
                        'Vorhandenes Property ersetzen
                        For Each prop As IIfcProperty In vProp
                            ' Only single-value properties can take a nominal value; other
                            ' property kinds with that name are left as they are.
                            If TypeOf prop Is IfcPropertySingleValue Then CType(prop, IfcPropertySingleValue).NominalValue = New IfcLabel(kv.Value)
                        Next
                    Else
                        'Neues Property anlegen
                        IFCHelper.AddPropertyToSet(store, propertySet, kv.Key, kv.Value)

                    End If
                Next

                ' True means the arguments were present; it does not report how many properties
                ' changed.
                result = True
            End If

            Return result
        End Function

        Public Shared Function AddProductProperties(store As IfcStore, product As Xbim.Ifc4.Interfaces.IIfcProduct, propertySetName As String, properties As Dictionary(Of String, String)) As Boolean
            ' Resolves the set by name first, creating and relating it if needed, then merges the
            ' values into it.
            Return AddProductProperties(store, product, CreateAndAddPropertySet(store, product, propertySetName), properties)
        End Function

    End Class

#End Region

#Region "Transactions"

    ''' <summary>
    ''' Thin wrappers around xbim transactions that turn a missing store or transaction into Nothing
    ''' or False instead of an exception.
    ''' </summary>
    Public Class Transaction
        Public Shared Function Create(store As IfcStore, Optional name As String = "DefaultTransaction") As ITransaction
            Dim result As ITransaction = Nothing

            If store IsNot Nothing Then
                ' Begins a named transaction; the Create builders for project, site, building and
                ' storey use this and commit with Submit.
                result = store.BeginTransaction(name)
            End If

            Return result
        End Function

        Public Shared Function Submit(ta As ITransaction) As Boolean
            Dim result As Boolean = False

            If ta IsNot Nothing Then
                ' Committing applies every change made since Create; with no transaction it
                ' returns False and does nothing.
                ta.Commit()
                result = True
            End If

            Return result
        End Function

        Public Shared Function RollBack(ta As ITransaction) As Boolean
            Dim result As Boolean = False

            If ta IsNot Nothing Then
                ' Rolls back the changes made in this transaction; False means there was no
                ' transaction to roll back.
                ta.RollBack()
                result = True
            End If

            Return result
        End Function

    End Class

#End Region

    ''' <summary>
    ''' Conversions between IFC geometric entities and xbim's value types.
    ''' </summary>
    Public Class Convert

        ''' <summary>
        ''' Converts a IfcCartesianPoint to an XbimPoint3D
        ''' </summary>
        ''' <param name="point">IfcCartesianPoint, source to convert</param>
        ''' <returns>XbimPoint3D</returns>
        Public Shared Function IFCCartPointToIfcPoint3d(point As IfcCartesianPoint) As XbimPoint3D
            ' A coordinate the point lacks reads as NaN, such as Z of a 2D point, and is mapped to
            ' 0 so the result is always a usable 3D point.
            Dim x As Double = If(Double.IsNaN(point.X), 0, point.X)
            Dim y As Double = If(Double.IsNaN(point.Y), 0, point.Y)
            Dim z As Double = If(Double.IsNaN(point.Z), 0, point.Z)

            Return New XbimPoint3D(x, y, z)
        End Function

        Public Shared Function IFCDirectionToVector3d(direction As IfcDirection) As XbimVector3D
            ' Missing components become 0 the same way, so a 2D direction (1,0) turns into the
            ' vector (1,0,0).
            Dim x = If(Double.IsNaN(direction.X), 0, direction.X)
            Dim y = If(Double.IsNaN(direction.Y), 0, direction.Y)
            Dim z = If(Double.IsNaN(direction.Z), 0, direction.Z)
            Return New XbimVector3D(x, y, z)
        End Function

        Public Shared Function CreateIfcCartesianPoint(store As IfcStore, point3D As XbimPoint3D) As IfcCartesianPoint
            ' Creates a new point entity in the store from the value's three coordinates.
            Return Create.IfcCartesianPoint(store, point3D.X, point3D.Y, point3D.Z)
        End Function

    End Class

#Region "Set XBimInstanceHandleMap"

    ''' <summary>
    ''' Copies elements from other IFC files into a store, keeping opened stores and xbim instance
    ''' maps in shared dictionaries keyed by file path so later imports from the same pair of files
    ''' reuse them.
    ''' </summary>
    Public Class Import

        ''' <summary>
        ''' Outer key is the destination file path, inner key the source file path; each map records
        ''' which source entities were already copied into that destination.
        ''' </summary>
        Protected Shared m_XbimInstanceHandleMaps As Dictionary(Of String, Dictionary(Of String, XbimInstanceHandleMap))
        ''' <summary>
        ''' Stores by file path, either opened here or registered through AddImportedIfcStores; they
        ''' stay open and cached until ClearXbimInstanceHandleMaps.
        ''' </summary>
        Protected Shared m_ImportedIFCStores As Dictionary(Of String, IfcStore)

        ''' <summary>
        ''' Returns the instance map for one destination and source pair, opening either file on
        ''' first use. Reusing the map lets InsertCopy hand back entities already copied instead of
        ''' duplicating them.
        ''' </summary>
        Public Shared Function GetOrCreateXbimInstanceHandleMap(destinationIfc As String, sourceIfc As String) As XbimInstanceHandleMap

            If m_XbimInstanceHandleMaps Is Nothing Then m_XbimInstanceHandleMaps = New Dictionary(Of String, Dictionary(Of String, XbimInstanceHandleMap))
            If m_ImportedIFCStores Is Nothing Then m_ImportedIFCStores = New Dictionary(Of String, IfcStore)

            If Not m_ImportedIFCStores.ContainsKey(destinationIfc) Then
                ' A destination already registered under its path, such as the live store passed
                ' to ImportIfcElements, is reused rather than reopened from disk.
                m_ImportedIFCStores.Add(destinationIfc, IfcStore.Open(destinationIfc))
            End If

            If Not m_ImportedIFCStores.ContainsKey(sourceIfc) Then
                m_ImportedIFCStores.Add(sourceIfc, IfcStore.Open(sourceIfc))
            End If

            If Not m_XbimInstanceHandleMaps.ContainsKey(destinationIfc) Then
                m_XbimInstanceHandleMaps.Add(destinationIfc, New Dictionary(Of String, XbimInstanceHandleMap))
            End If

            If Not m_XbimInstanceHandleMaps(destinationIfc).ContainsKey(sourceIfc) Then
                ' The map is built from the two cached stores, so every later import between the
                ' same two paths goes through this one map.
                m_XbimInstanceHandleMaps(destinationIfc).Add(sourceIfc, New XbimInstanceHandleMap(m_ImportedIFCStores(sourceIfc), m_ImportedIFCStores(destinationIfc)))
            End If

            Return m_XbimInstanceHandleMaps(destinationIfc)(sourceIfc)
        End Function

        Public Shared Sub AddImportedIfcStores(store As IfcStore)
            ' Registers the store under its own FileName, the key that
            ' GetOrCreateXbimInstanceHandleMap looks up for the destination.
            AddImportedIfcStores(store.FileName, store)
        End Sub

        Public Shared Sub AddImportedIfcStores(ifcPath As String, store As IfcStore)
            If m_ImportedIFCStores Is Nothing Then m_ImportedIFCStores = New Dictionary(Of String, IfcStore)
            ' The first store registered for a path stays; a later store for the same path is
            ' ignored.
            If Not m_ImportedIFCStores.ContainsKey(ifcPath) Then
                m_ImportedIFCStores.Add(ifcPath, store)
            End If
        End Sub

        ''' <summary>
        ''' Drops every cached map and store reference together, so maps never outlive the stores
        ''' they point into; the stores themselves are not closed here.
        ''' </summary>
        Public Shared Sub ClearXbimInstanceHandleMaps()
            If m_XbimInstanceHandleMaps IsNot Nothing Then
                m_XbimInstanceHandleMaps.Clear()
            End If
            If m_ImportedIFCStores IsNot Nothing Then
                m_ImportedIFCStores.Clear()
            End If
        End Sub

        ''' <summary> IfcTypeProduct or Ifc4.IfcProduct BuildingElementProxy exists with a given name in the given Ifc-File </summary>
        ''' <param name="blkName">Name</param>
        ''' <param name="ifcFile">IFC-File</param>
        ''' <returns></returns>
        Public Shared Function ExistsIfcElement(blkName As String, ifcFile As String) As Boolean
            Dim result As Boolean = False

            If System.IO.File.Exists(ifcFile) AndAlso blkName <> String.Empty Then
                Using existingStore = IfcStore.Open(ifcFile)
                    Dim element = (From tProduct In existingStore.Instances.OfType(Of Xbim.Ifc4.Interfaces.IIfcProduct)()
                                   Where tProduct IsNot Nothing AndAlso
                                         tProduct.Name.HasValue AndAlso
                                         tProduct.Name.Value.ToString.ToLower = blkName.ToLower).ToList
                    ' A match on a product name ends the search; the type check below runs only
                    ' when none is found.
                    If element?.Count > 0 Then result = True

                    If Not result Then
                        ' ObjectTypeOf?(0) takes the type's first typing relationship; types
                        ' without one, or with no related objects, do not count.
                        Dim prodTypes As IEnumerable(Of IfcBuildingElementProxyType) = (From tProduct In existingStore.Instances.OfType(Of IfcBuildingElementProxyType)()
                                                                                        Where tProduct IsNot Nothing AndAlso
                                         tProduct.Name.HasValue AndAlso
                                         tProduct.Name.Value.ToString.ToLower = blkName.ToLower AndAlso
                                         tProduct.ObjectTypeOf?(0).RelatedObjects?.Count > 0)
                        Dim typeObjectList As List(Of IfcObject) = (From tProduct In prodTypes
                                                                    Select tProduct.ObjectTypeOf(0).RelatedObjects(0)).ToList

                        If typeObjectList?.Count > 0 Then result = True
                    End If

                End Using
            End If

            Return result
        End Function

        ''' <summary> Importiert ein oder mehrere IfcElemente </summary>
        ''' <param name="store"></param>
        ''' <param name="ifcParent"></param>
        ''' <param name="positions">Kann mehrer IfcCartesianPoints enthalten => Import mehrerer gleicher IfcElemente an Pos1..n</param>
        ''' <param name="importBlkName"></param>
        ''' <param name="importIfcPath"></param>
        ''' <param name="rot"></param>
        ''' <returns></returns>
        Public Shared Function ImportIfcElements(store As IfcStore, ifcParent As IfcSpatialStructureElement, positions As List(Of IfcCartesianPoint), importBlkName As String, importIfcPath As String, Optional rot As Double = 0) As List(Of IfcProduct)
            Dim resultList As List(Of IfcProduct) = New List(Of IfcProduct)

            If System.IO.File.Exists(importIfcPath) AndAlso positions?.Count > 0 Then

                ' Copy filter for InsertCopy: products get a fresh GlobalId so copies do not clash
                ' with the source, and their placement is dropped because each placed proxy gets
                ' its own placement later.
                Dim propFunc As PropertyTranformDelegate = Function(property_, parentObject)
                                                               If TypeOf parentObject Is Xbim.Ifc4.Interfaces.IIfcProduct AndAlso property_.PropertyInfo.Name = "GlobalId" Then
                                                                   Return GetIfcUid()
                                                               ElseIf TypeOf parentObject Is Xbim.Ifc4.Interfaces.IIfcProduct AndAlso property_.PropertyInfo.Name = "ObjectPlacement" Then 'neue Objectplazierung in der IFC-Datei an event. weitere Stelle
                                                                   Return Nothing
                                                               End If
                                                               Return property_.PropertyInfo.GetValue(parentObject, Nothing)
                                                           End Function
                '############################## IMPORTIEREN ##############################

                AddImportedIfcStores(store)
                'Import
                ' Versuchen vorhandenes IfcElement über den Namen zu finden
                Dim map As XbimInstanceHandleMap = GetOrCreateXbimInstanceHandleMap(store.FileName, importIfcPath)
                ' Always present here, because GetOrCreateXbimInstanceHandleMap just opened or
                ' reused it under this path.
                Dim importedStore As IfcStore = m_ImportedIFCStores(importIfcPath)

                ' The name is first searched, case-insensitively, among products already in the
                ' destination store.
                Dim element = (From tProduct In store.Instances.OfType(Of Xbim.Ifc4.Interfaces.IIfcProduct)().ToList
                               Where tProduct IsNot Nothing AndAlso
                                     tProduct.Name.HasValue AndAlso
                                     tProduct.Name.Value.ToString.ToLower = importBlkName.ToLower
                               Select tProduct).ToList()

                ' Without a match, the first typed object of a proxy type with that name in the
                ' source file is taken instead.
                If element?.Count = 0 Then
                    'Versuch den IfcElementType zu finden
                    Dim prodTypes As IEnumerable(Of IfcBuildingElementProxyType) = (From tProduct In importedStore.Instances.OfType(Of IfcBuildingElementProxyType)().ToList
                                                                                    Where tProduct IsNot Nothing AndAlso
                                     tProduct.Name.HasValue AndAlso
                                     tProduct.Name.Value.ToString.ToLower = importBlkName.ToLower AndAlso
                                     tProduct.ObjectTypeOf?(0).RelatedObjects?.Count > 0)

                    Dim typeObjectList As List(Of IfcObject) = (From tProduct In prodTypes
                                                                Select tProduct.ObjectTypeOf(0).RelatedObjects(0)).ToList

                    ' Only the first typed object of the first matching type is used.
                    If typeObjectList?.Count > 0 Then element.Add(typeObjectList(0))

                End If

                ' Nothing matched by name or type: no copy is made and the list stays empty.
                If element?.Count > 0 Then

                    For Each result In element
                        ' InsertCopy follows the map, so entities copied in earlier imports from
                        ' the same file are reused rather than copied again.
                        Dim copy As IfcProduct = store.InsertCopy(result, map, propFunc, True)

                        If copy IsNot Nothing Then
                            'Namen setzen
                            copy.Name = importBlkName

                            'Element an Positionen kopieren
                            For Each ifcPos As IfcCartesianPoint In positions
                                ' Each position yields its own proxy that shares the copied
                                ' representation, so one imported geometry serves every placement.
                                Dim ifcElement = CopyIfcElement(store, ifcParent, copy, ifcPos, rot)
                                resultList.Add(ifcElement)
                            Next

                            ' Only the first candidate element is copied; the loop exists only to
                            ' reach it.
                            Exit For
                        Else
                            ' InsertCopy returned Nothing, so the import is reported as failed
                            ' with the source path.
                            Throw New Exception("Fehler beim Importieren der IFC-Darstellung!" & vbNewLine & """" & importIfcPath & """")
                        End If
                    Next

                End If

            Else
                If importIfcPath <> String.Empty Then Throw New Exception("Die zu importierende IFC wurde nicht gefunden!" & vbNewLine & """" & importIfcPath & """")

            End If


            Return resultList
        End Function

        ''' <summary>
        ''' Makes a building element proxy at pos with rot that shares toCopyElement's
        ''' representation and name, relates property sets of the original to it, and adds it to
        ''' ifcParent. Property sets are linked, not copied, so edits to a set show on both
        ''' elements.
        ''' </summary>
        Public Shared Function CopyIfcElement(store As IfcStore, ifcParent As IfcSpatialStructureElement, toCopyElement As IfcProduct, pos As IfcCartesianPoint, rot As Double, Optional propertySetNames As List(Of String) = Nothing) As IfcProduct
            Dim result As IfcProduct = Nothing

            If toCopyElement IsNot Nothing Then

                Dim cpyElement As IfcProduct = Create.ElementProxy(store, toCopyElement.Representation, pos, toCopyElement.Name?.Value?.ToString, rot)

                'Cadproperties an neues Element anhängen
                If toCopyElement.PropertySets?.Count > 0 Then
                    ' Walks the sets from last to first, so the relationships are created in
                    ' reverse order.
                    For pi = toCopyElement.PropertySets.Count - 1 To 0 Step -1

                        ' propertySetNames Nothing means every set is linked; a given list links
                        ' only sets whose names it contains, so an empty list links none.
                        If propertySetNames IsNot Nothing Then  'Gewünschte Properties einfügen

                            If propertySetNames?.Count > 0 AndAlso
                               propertySetNames.Contains(toCopyElement.PropertySets(pi).Name) Then
                                Create.AddPropertySetToProduct(store, cpyElement, toCopyElement.PropertySets(pi))
                            End If

                        Else 'Alle hinzufügen

                            Create.AddPropertySetToProduct(store, cpyElement, toCopyElement.PropertySets(pi))

                        End If
                    Next
                End If

                ' ifcParent must not be Nothing; the proxy joins its spatial containment.
                ifcParent.AddElement(cpyElement)

                result = cpyElement
            End If

            Return result
        End Function

        ''' <summary>
        ''' Copies the first product from the source file matching blkName, case-insensitively, or a
        ''' given GlobalId into store, then wraps it in a new proxy at position with the copy's
        ''' property sets. The result is a Boolean returned as Object, True once one copy was
        ''' placed.
        ''' </summary>
        Public Shared Function TestImportIfc(store As IfcStore, ifcParent As IfcSpatialStructureElement, position As IfcCartesianPoint, blkName As String, importIfc As String) As Object
            Dim result As Boolean = False

            If System.IO.File.Exists(importIfc) Then

                Dim propFunc As PropertyTranformDelegate = Function(property_, parentObject)
                                                               If TypeOf parentObject Is Xbim.Ifc4.Interfaces.IIfcProduct AndAlso property_.PropertyInfo.Name = "GlobalId" Then
                                                                   Return GetIfcUid()
                                                               ElseIf TypeOf parentObject Is Xbim.Ifc4.Interfaces.IIfcProduct AndAlso property_.PropertyInfo.Name = "ObjectPlacement" Then 'neue Objectplazierung in der IFC-Datei an event. weitere Stelle
                                                                   Return Nothing
                                                               End If
                                                               Return property_.PropertyInfo.GetValue(parentObject, Nothing)
                                                           End Function
                '############################## IMPORTIEREN ##############################

                AddImportedIfcStores(store)
                'Import
                Dim map As XbimInstanceHandleMap = GetOrCreateXbimInstanceHandleMap(store.FileName, importIfc)
                ' Taken from the cache just filled by GetOrCreateXbimInstanceHandleMap.
                Dim importedStore As IfcStore = m_ImportedIFCStores(importIfc)

                Dim typeElements As IEnumerable(Of Xbim.Ifc4.Interfaces.IIfcProduct) = importedStore.Instances.OfType(Of Xbim.Ifc4.Interfaces.IIfcProduct)()

                For Each element In typeElements
                    ' A product matches on a case-insensitive name or on one fixed GlobalId; the
                    ' first match that copies successfully ends the loop.
                    If element?.Name?.Value?.ToString.ToLower = blkName.ToLower OrElse element?.GlobalId.Value?.ToString = "0F5a9P_1vD3elus1Wp_yhO" Then
                        Dim copy As IfcProduct = store.InsertCopy(element, map, propFunc, True)

                        If copy IsNot Nothing Then
                            'Mit Standard IFC_Proxy bauen!

                            Dim elementP As IfcBuildingElementProxy = Create.ElementProxy(store, copy.Representation, Nothing)
                            elementP.ObjectPlacement = Create.IfcLocalPlacement(store, position)
                            ' Sets are linked, not duplicated, so the copy and the proxy share
                            ' them.
                            For Each pset In copy.PropertySets
                                Create.AddPropertySetToProduct(store, elementP, pset)
                            Next

                            ifcParent.AddElement(elementP)
                            result = True

                            Exit For
                        End If

                    End If
                Next

            Else
                ' Unlike ImportIfcElements, a missing file throws here even when the path is
                ' empty.
                Throw New Exception("Die zu importierende IFC wurde nicht gefunden!" & vbNewLine & """" & importIfc & """")
            End If
            Return result
        End Function

    End Class

#End Region


    ''' <summary>
    ''' Kinds of element the helper can build, with None for anything else.
    ''' </summary>
    Public Enum ElementType
        Door
        ElementProxy
        Wall
        Window
        Space
        Opening
        None
    End Enum

    ''' <summary>
    ''' Property keys understood by GetRealIfcPosAndHeight, matched against upper-cased property
    ''' names: MOVE_* add to a coordinate, REAL_* set it absolutely.
    ''' </summary>
    Public Enum FakeIfcAttributeNames
        MOVE_POS_X
        MOVE_POS_Y
        MOVE_POS_Z
        REAL_POS_X
        REAL_POS_Y
        REAL_POS_Z
        BLK_ROT
        BOX_WIDTH
        BOX_HEIGHT
        BOX_DEPTH
    End Enum
    ''' <summary>
    ''' CAD property keys: the first three count as heights in GetRealIfcPosAndHeight, the next
    ''' three raise Z.
    ''' </summary>
    Public Enum CadAttributeNames
        DIM_HOEHE
        RAUM_HOEHE
        MITTLERE_GESCHOSSHOEHE
        O_PARAPETHOEHE
        EINBAUHOEHE
        MONTAGE_HOEHE
        VERORTUNG
        HANDLE
        MODEL
    End Enum

End Class
