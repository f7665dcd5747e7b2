' Resolves object type strings to DbObjectTypeKind values through a case-insensitive lookup in
' which several spellings, including the one-letter codes T, V, P and F, fold onto the same kind.
' It also separately tests whether a type string names one of the updatable or triggered view
' variants. GetTypeKind never throws for a missing or unmatched string; both give Unknown.
Namespace Data.DbCore

    Friend Class DbObjectTypes
        ''' <summary>
        ''' Keys compare with OrdinalIgnoreCase, so "v" and "V" both give View. The initializer
        ''' calls Add for each pair, so two keys that are equal ignoring case would throw when the
        ''' class is first used; every key must stay distinct.
        ''' </summary>
        Private Shared ReadOnly TypeKinds As New Dictionary(Of String, DbObjectTypeKind)(StringComparer.OrdinalIgnoreCase) From {
            {DbObjectTypeNames.TABLE, DbObjectTypeKind.Table},
            {DbObjectTypeNames.VIEW, DbObjectTypeKind.View},
            {DbObjectTypeNames.PROCEDURE, DbObjectTypeKind.Procedure},
            {DbObjectTypeNames.FUNCTION, DbObjectTypeKind.Function},
            {DbObjectTypeNames.CODE, DbObjectTypeKind.Code},
            {DbObjectTypeNames.HTTP, DbObjectTypeKind.Http},
            {DbObjectTypeNames.TEXT, DbObjectTypeKind.Text},
            {DbObjectTypeNames.ENTITYSET, DbObjectTypeKind.EntitySet},
            {DbObjectTypeNames.ACTIONIMPORT, DbObjectTypeKind.ActionImport},
            {DbObjectTypeNames.FUNCTIONIMPORT, DbObjectTypeKind.FunctionImport},
            {DbObjectTypeNames.HIDDEN, DbObjectTypeKind.Hidden},
            {DbObjectTypeNames.CUSTOMCODE, DbObjectTypeKind.CustomCode},
            {DbObjectTypeNames.QUERY, DbObjectTypeKind.Query},
            {DbObjectTypeNames.RANGE, DbObjectTypeKind.Range},
            {DbObjectTypeNames.VALUES, DbObjectTypeKind.Values},
            {DbObjectTypeNames.MENUSEPARATOR, DbObjectTypeKind.MenuSeparator},
            {DbObjectTypeNames.CMD, DbObjectTypeKind.Cmd},
            {DbObjectTypeNames.MACRO, DbObjectTypeKind.Macro},
            {DbObjectTypeNames.SHOWSHEETS, DbObjectTypeKind.ShowSheets},
            {DbObjectTypeNames.HIDESHEETS, DbObjectTypeKind.HideSheets},
            {DbObjectTypeNames.SELECTSHEET, DbObjectTypeKind.SelectSheet},
            {DbObjectTypeNames.REFRESH, DbObjectTypeKind.Refresh},
            {DbObjectTypeNames.PDF, DbObjectTypeKind.Pdf},
            {DbObjectTypeNames.REPORT, DbObjectTypeKind.Report},
            {DbObjectTypeNames.OUTLOOKAPPOINTMENT, DbObjectTypeKind.OutlookAppointment},
            {DbObjectTypeNames.OUTLOOKTASK, DbObjectTypeKind.OutlookTask},
            {DbObjectTypeNames.OUTLOOKEMAIL, DbObjectTypeKind.OutlookEmail},
            {DbObjectTypeNames.ATTRIBUTE, DbObjectTypeKind.Attribute},
            {DbObjectTypeNames.BASE_TABLE, DbObjectTypeKind.Table},
            {DbObjectTypeNames.UPDATEABLE_VIEW, DbObjectTypeKind.View},
            {DbObjectTypeNames.UPDATABLE_VIEW, DbObjectTypeKind.View},
            {DbObjectTypeNames.TRIGGERED_VIEW, DbObjectTypeKind.View},
            {DbObjectTypeNames.SYSTEM_VIEW, DbObjectTypeKind.View},
            {DbObjectTypeNames.FUNCTION_SCALAR, DbObjectTypeKind.Function},
            {DbObjectTypeNames.FUNCTION_TABLE, DbObjectTypeKind.Function},
            {"T", DbObjectTypeKind.Table},
            {"V", DbObjectTypeKind.View},
            {"P", DbObjectTypeKind.Procedure},
            {"F", DbObjectTypeKind.Function}
        }

        Friend Shared Function GetTypeKind(objectType As String) As DbObjectTypeKind
            ' Checked first because TryGetValue throws on a Nothing key; an empty string is routed
            ' to Unknown here as well.
            If String.IsNullOrEmpty(objectType) Then
                Return DbObjectTypeKind.Unknown
            End If
            Dim typeKind As DbObjectTypeKind
            ' Example: "p" matches the "P" entry and yields Procedure; a string with no entry
            ' falls through to Unknown.
            If TypeKinds.TryGetValue(objectType, typeKind) Then
                Return typeKind
            Else
                Return DbObjectTypeKind.Unknown
            End If
        End Function

        Friend Shared Function IsDbUpdatableView(objectType As String) As Boolean
            ' Unlike GetTypeKind this does not use the dictionary: the input is upper-cased and
            ' compared exactly against three names, so SYSTEM_VIEW and plain VIEW, which
            ' GetTypeKind maps to View, give False here.
            Select Case UCase(objectType)
                Case DbObjectTypeNames.UPDATEABLE_VIEW, DbObjectTypeNames.UPDATABLE_VIEW, DbObjectTypeNames.TRIGGERED_VIEW
                    Return True
            End Select
            Return False
        End Function

    End Class

End Namespace
