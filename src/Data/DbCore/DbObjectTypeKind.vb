' Kinds of database and workbook objects, from tables, views and routines to web, text and Outlook
' items, menu separators and sheet actions; Unknown is zero.
Namespace Data.DbCore

Friend Enum DbObjectTypeKind

    Unknown

    Table

    View

    Procedure

    [Function]

    Code

    Http

    Text

    EntitySet

    ActionImport

    FunctionImport

    Hidden

    CustomCode

    Query

    Range

    Values

    MenuSeparator

    Cmd

    Macro

    ShowSheets

    HideSheets

    SelectSheet

    Refresh

    [Pdf]

    Report

    OutlookAppointment

    OutlookTask

    OutlookEmail

    Attribute

End Enum

End Namespace
