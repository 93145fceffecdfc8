' Part of the stand-in for the xBIM toolkit, which no package registry here serves: copying entities
' from one model into another.
Namespace Xbim.Ifc
    Partial Public Class IfcStore
        ''' <summary>
        ''' Copies the entity into this model with every entity it references, deeply, each once per map.
        ''' An entity that is already one of the map's copies in this model is returned as it is.
        ''' </summary>
        Public Function InsertCopy(Of T As IPersistEntity)(toCopy As T, mappings As XbimInstanceHandleMap, propTransform As PropertyTranformDelegate, includeInverses As Boolean) As T
            If toCopy.Model Is Me AndAlso mappings.Copies.ContainsValue(toCopy) Then Return toCopy
            If CurrentTransaction Is Nothing Then Throw New InvalidOperationException("Model edits need an open transaction.")
            Dim source = CType(CObj(toCopy), PersistEntity)
            Dim copiedBefore = mappings.Copies.ContainsKey(source.EntityLabel)
            Dim result = Copy(source, mappings, propTransform, Nothing)
            If includeInverses AndAlso Not copiedBefore Then
                ' The property and type relationships of the source, each made anew relating the copy alone.
                For Each rel In CType(source.Model, IfcStore).Instances.OfType(Of IfcRoot)()
                    Dim related As IList = If(TryCast(rel, IfcRelDefinesByProperties)?.RelatedObjects, TryCast(rel, IfcRelDefinesByType)?.RelatedObjects)
                    If related IsNot Nothing AndAlso related.Contains(source) Then Copy(rel, mappings, propTransform, result)
                Next
            End If
            Return CType(CObj(result), T)
        End Function

        ''' <summary>
        ''' The map's copy of source, else a new one with each attribute copied; with relatedOnly, source is a
        ''' relationship that is made anew (not mapped) and relates relatedOnly alone.
        ''' </summary>
        Private Function Copy(source As PersistEntity, map As XbimInstanceHandleMap, transform As PropertyTranformDelegate, relatedOnly As PersistEntity) As PersistEntity
            Dim made As IPersistEntity = Nothing
            If relatedOnly Is Nothing AndAlso map.Copies.TryGetValue(source.EntityLabel, made) Then Return made
            Dim type = source.GetType()
            Dim result = CType(Activator.CreateInstance(type), PersistEntity)
            Instances.Add(result, Instances.NextLabel)
            If relatedOnly Is Nothing Then map.Copies.Add(source.EntityLabel, result)
            For Each name In StepFile.AttributeNames(type)
                If Not StepFile.IsModelled(name) Then Continue For
                Dim info = type.GetProperty(name)
                Dim value = If(transform Is Nothing, info.GetValue(source), transform(New ExpressMetaProperty With {.PropertyInfo = info}, source))
                If TypeOf value Is IList Then
                    ' Lists are filled in place, as some are read-only properties.
                    Dim items = CType(info.GetValue(result), IList)
                    For Each item In If(relatedOnly IsNot Nothing AndAlso name = "RelatedObjects", New Object() {relatedOnly}, CType(value, IList))
                        items.Add(CopyValue(item, map, transform))
                    Next
                Else
                    info.SetValue(result, CopyValue(value, map, transform))
                End If
            Next
            Return result
        End Function

        ''' <summary> Entities of another model are copied through the map; values and this model's entities are kept. </summary>
        Private Function CopyValue(value As Object, map As XbimInstanceHandleMap, transform As PropertyTranformDelegate) As Object
            Dim entity = TryCast(value, PersistEntity)
            Return If(entity Is Nothing OrElse entity.Model Is Me, value, Copy(entity, map, transform, Nothing))
        End Function
    End Class
End Namespace
