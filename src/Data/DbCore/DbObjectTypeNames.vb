Namespace Data.DbCore

    ''' <summary>
    ''' Object type names. Some are spelling variants that DbObjectTypes folds onto one kind.
    ''' UNKNOWN appears in neither lookup table.
    ''' </summary>
    Friend Class DbObjectTypeNames
        Public Const UNKNOWN = "UNKNOWN"
        ''' <summary>
        ''' TABLE, VIEW, PROCEDURE and FUNCTION fill TypeNames slots 1 to 4, so they are what Name
        ''' returns for those kinds.
        ''' </summary>
        Public Const TABLE = "TABLE"
        Public Const BASE_TABLE = "BASE TABLE"
        Public Const VIEW = "VIEW"
        ''' <summary>
        ''' Both spellings are kept. Each maps to View and counts as updatable.
        ''' </summary>
        Public Const UPDATEABLE_VIEW = "UPDATEABLE VIEW"
        Public Const UPDATABLE_VIEW = "UPDATABLE VIEW"
        ''' <summary>
        ''' TRIGGERED_VIEW and SYSTEM_VIEW have no slot in TypeNames, so Name never returns either
        ''' text.
        ''' </summary>
        Public Const TRIGGERED_VIEW = "TRIGGERED VIEW"
        Public Const SYSTEM_VIEW = "SYSTEM VIEW"
        Public Const PROCEDURE = "PROCEDURE"
        ''' <summary>
        ''' The brackets are needed because Function is a VB keyword.
        ''' </summary>
        Public Const [FUNCTION] = "FUNCTION"
        ''' <summary>
        ''' FUNCTION_SCALAR and FUNCTION_TABLE have no slot in TypeNames either, so the only
        ''' function name Name produces is FUNCTION.
        ''' </summary>
        Public Const FUNCTION_SCALAR = "FUNCTION_SCALAR"
        Public Const FUNCTION_TABLE = "FUNCTION_TABLE"
        ''' <summary>
        ''' Every name from ENTITYSET down to HIDDEN has a slot in TypeNames.
        ''' </summary>
        Public Const ENTITYSET = "ENTITYSET"
        Public Const FUNCTIONIMPORT = "FUNCTIONIMPORT"
        Public Const ACTIONIMPORT = "ACTIONIMPORT"
        Public Const HTTP = "HTTP"
        Public Const [TEXT] = "TEXT"
        Public Const CODE = "CODE"
        Public Const CUSTOMCODE = "CUSTOMCODE"
        Public Const QUERY = "QUERY"
        Public Const MENUSEPARATOR = "MENUSEPARATOR"
        Public Const REFRESH = "REFRESH"
        Public Const MACRO = "MACRO"
        Public Const CMD = "CMD"
        Public Const RANGE = "RANGE"
        Public Const VALUES = "VALUES"
        Public Const PDF = "PDF"
        Public Const REPORT = "REPORT"
        Public Const OUTLOOKAPPOINTMENT = "OUTLOOKAPPOINTMENT"
        Public Const OUTLOOKTASK = "OUTLOOKTASK"
        Public Const OUTLOOKEMAIL = "OUTLOOKEMAIL"
        Public Const SHOWSHEETS = "SHOWSHEETS"
        Public Const HIDESHEETS = "HIDESHEETS"
        Public Const SELECTSHEET = "SELECTSHEET"
        Public Const ATTRIBUTE = "ATTRIBUTE"
        ''' <summary>
        ''' HIDDEN is declared last here but sits at slot 11 in TypeNames, because TypeNames alone
        ''' fixes the index order and the declaration order in this class has no effect on it.
        ''' </summary>
        Public Const HIDDEN = "HIDDEN"
    End Class

End Namespace
