Imports System.Runtime.CompilerServices

Namespace Data.DbCore

    ''' <summary>
    ''' Name looks up text in TypeNames by the kind's value. Each Is predicate tests the kind by
    ''' plain equality and none reads TypeNames, so a kind outside the listed ones gives False from
    ''' every predicate.
    ''' </summary>
    Friend Module DbObjectTypeKindExtensions
        ''' <summary>
        ''' Name indexes this array by the kind's numeric value, so entries must follow
        ''' DbObjectTypeKind order. A value outside 0..28 throws IndexOutOfRangeException. Slot 0
        ''' has no name.
        ''' </summary>
        Private ReadOnly TypeNames As String() = {
            Nothing,
            DbObjectTypeNames.TABLE,
            DbObjectTypeNames.VIEW,
            DbObjectTypeNames.PROCEDURE,
            DbObjectTypeNames.FUNCTION,
            DbObjectTypeNames.CODE,
            DbObjectTypeNames.HTTP,
            DbObjectTypeNames.TEXT,
            DbObjectTypeNames.ENTITYSET,
            DbObjectTypeNames.ACTIONIMPORT,
            DbObjectTypeNames.FUNCTIONIMPORT,
            DbObjectTypeNames.HIDDEN,
            DbObjectTypeNames.CUSTOMCODE,
            DbObjectTypeNames.QUERY,
            DbObjectTypeNames.RANGE,
            DbObjectTypeNames.VALUES,
            DbObjectTypeNames.MENUSEPARATOR,
            DbObjectTypeNames.CMD,
            DbObjectTypeNames.MACRO,
            DbObjectTypeNames.SHOWSHEETS,
            DbObjectTypeNames.HIDESHEETS,
            DbObjectTypeNames.SELECTSHEET,
            DbObjectTypeNames.REFRESH,
            DbObjectTypeNames.PDF,
            DbObjectTypeNames.REPORT,
            DbObjectTypeNames.OUTLOOKAPPOINTMENT,
            DbObjectTypeNames.OUTLOOKTASK,
            DbObjectTypeNames.OUTLOOKEMAIL,
            DbObjectTypeNames.ATTRIBUTE
        }

        ''' <summary>
        ''' Gives only the canonical name, so an alias does not survive a round trip. "BASE TABLE"
        ''' maps to Table, whose name is "TABLE".
        ''' </summary>
        <Extension>
        Function Name(typeKind As DbObjectTypeKind) As String
            ' No range check or null guard is done here, so the kind with value 0 comes back as
            ' Nothing and callers that build text from the result must handle a null.
            Return TypeNames(typeKind)
        End Function

        ''' <summary>
        ''' Only Table counts and View returns False, while IsTableOrView accepts both.
        ''' </summary>
        <Extension>
        Function IsTable(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Table
        End Function

        ''' <summary>
        ''' Only View counts and Table returns False.
        ''' </summary>
        <Extension>
        Function IsView(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.View
        End Function

        ''' <summary>
        ''' Gives the same result as IsTable(x) OrElse IsView(x), written out inline.
        ''' </summary>
        <Extension>
        Function IsTableOrView(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Table OrElse typeKind = DbObjectTypeKind.View
        End Function

        ''' <summary>
        ''' Function returns False here, while IsRoutine accepts both routine kinds.
        ''' </summary>
        <Extension>
        Function IsProcedure(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Procedure
        End Function

        ''' <summary>
        ''' Procedure returns False here, while IsRoutine covers both routine kinds.
        ''' </summary>
        <Extension>
        Function IsFunction(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Function
        End Function

        ''' <summary>
        ''' Procedure or Function only.
        ''' </summary>
        <Extension>
        Function IsRoutine(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Procedure OrElse typeKind = DbObjectTypeKind.Function
        End Function

        ''' <summary>
        ''' CustomCode is a separate kind and returns False here.
        ''' </summary>
        <Extension>
        Function IsCode(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Code
        End Function

        ''' <summary>
        ''' Only Code counts here; CustomCode does not.
        ''' </summary>
        <Extension>
        Function IsRoutineOrCode(typeKind As DbObjectTypeKind) As Boolean
            ' Gives IsRoutine(x) OrElse IsCode(x): Procedure and Code give True, and Http gives
            ' False.
            Return typeKind = DbObjectTypeKind.Procedure OrElse typeKind = DbObjectTypeKind.Function OrElse typeKind = DbObjectTypeKind.Code
        End Function

        ''' <summary>
        ''' Tests Http by equality only, and Name for this kind reads the HTTP constant at TypeNames
        ''' slot 6.
        ''' </summary>
        <Extension>
        Function IsHttp(typeKind As DbObjectTypeKind) As Boolean
            Return typeKind = DbObjectTypeKind.Http
        End Function

    End Module

End Namespace
