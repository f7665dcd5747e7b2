' Reuses every DBF setting and data type through the DbServerDbf constructor, passing the FoxPro
' type and then replacing only the name and file filter.
#Region " Imports "

Imports System

#End Region

Namespace Data.DbCore

    ''' <summary>
    ''' FoxPro tables (.dbf, .dbc)
    ''' </summary>
    Friend Class DbServerFoxPro
        Inherits DbServerDbf

        Friend Sub New()
            MyBase.New(DbServerType.FoxPro)

            Me.Name = "FoxPro"

            'FileName
            Me.FileNameFilter = "FoxPro Files (*.dbf;*.dbc)|*.dbf;*.dbc|All files (*.*)|*.*"

        End Sub

    End Class

End Namespace
