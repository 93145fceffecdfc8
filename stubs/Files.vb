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
    End Class
End Namespace
