' Part of the stand-in for the xBIM toolkit, which no package registry here serves: copying entities
' from one model into another.
Namespace Xbim.Ifc
    Partial Public Class IfcStore
        Public Function InsertCopy(Of T As IPersistEntity)(toCopy As T, mappings As XbimInstanceHandleMap, propTransform As PropertyTranformDelegate, includeInverses As Boolean) As T
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
