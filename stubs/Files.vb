' Part of the stand-in for the xBIM toolkit, which no package registry here serves: saving and opening
' IFC files.
Namespace Xbim.Ifc
    Partial Public Class IfcStore
        Public Shared Function Open(fileName As String) As IfcStore
            Throw New NotImplementedException()
        End Function

        Public Sub SaveAs(fileName As String, storageType As StorageType, Optional progress As Object = Nothing)
            Throw New NotImplementedException()
        End Sub

        Public Function InsertCopy(Of T As IPersistEntity)(toCopy As T, mappings As XbimInstanceHandleMap, propTransform As PropertyTranformDelegate, includeInverses As Boolean) As T
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
