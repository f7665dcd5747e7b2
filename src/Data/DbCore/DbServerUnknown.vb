' Fallback definition for a caller-given server type: only the name is set, and the type table is
' created without any types added.
Imports System.Data.Common
Imports Galtario.Data.DbCore

Namespace Data.DbCore

Friend Class DbServerUnknown
    Inherits DbServer

    Friend Sub New(ByVal serverType As DbServerType)
        MyBase.New(serverType)

        Name = "Unknown"

        RegisterDataTypes()
    End Sub

    Protected Overrides Sub RegisterDataTypes()
        CreateDataTypes()
    End Sub

End Class

End Namespace
