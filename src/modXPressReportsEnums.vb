''' <summary>
''' Holds the enumerations shared by the reporting code: output formats, the report engine,
''' generation and output modes, data lists, date ranges, form action modes and alert types. Every
''' member has an explicit value, so the integers stay stable wherever they are stored or sent.
''' </summary>
Public Module modXPressReportsEnums

    Public Enum REPORT_OUTPUT_FORMAT
        FORMAT_REPORTMAN_PREVIEW = 0
        FORMAT_PRINTER_DIRECT = 1
        FORMAT_PDF = 2
        FORMAT_CSV = 3
        FORMAT_XLS = 4
        FORMAT_HTML = 5
        FORMAT_IMAGE = 6
    End Enum

    Public Enum ReportEngine
        Unknown = -1
        GridView = 0
        ReportManager = 1
    End Enum

    Public Enum GenerationModes
        SaveAndOpen = 0
        Save = 1
        Print = 2
    End Enum

    ''' <summary>
    ''' These numbers do not match REPORT_OUTPUT_FORMAT. For example, CSV is 0 here but FORMAT_CSV
    ''' is 3, so casting one enum to the other changes the meaning.
    ''' </summary>
    Public Enum OUTPUTMODES
        CSV = 0
        PDF = 1
        EXCEL = 2
    End Enum

    Public Enum LISTS
        LIST_ERROR = -1
        ITEMS = 0
        CATALOG_ITEMS = 1
        LOCATIONS = 2
        COMPANIES = 3
        CATEGORIES = 4
        USERS = 5
        ITEM_ACTIVITIES = 6
        CONSUMABLE_ACTIVITIES = 7
        INVENTORY_ACTIVITIES = 8
        BORROWING_ACTIVITIES = 9
        ISSUED_ITEMS = 10
        JOBS = 11
        SETTINGS = 12
        INSPECTIONS = 13
        INSPECTION_RESULTS = 14
        INSPECTIONS_INSPECTORS = 15
        INSPECTIONS_ITEM_INSPECTIONS = 16
        INSPECTORS = 17
        ITEM_INSPECTIONS = 18
        CATALOG_ITEM_INSPECTION_INTERVALS = 19
        INSPECTION_DEFECTS = 20
        CATALOG_ITEM_DEFECTS = 21
        DEFECTS = 22
        CATALOG_DETAILS = 23
        ITEM_DETAILS = 24
        ITEM_STATUSES = 25
        SIGNATURES = 26
        ALL = 27
    End Enum

    Public Enum DATE_RANGES
        TODAY = 0
        YESTERDAY = 1
        CURRENT_WEEK = 2
        LAST_WEEK = 3
        CURRENT_MONTH = 4
        LAST_MONTH = 5
        CURRENT_YEAR = 6
        CUSTOM_RANGE = 7
    End Enum

    Public Enum ActionMode
        ADDING_RECORD = 0
        EDITING_RECORD = 1
        CLONING_RECORD = 2
        VIEWING_RECORD = 3
        SELECTING_RECORD = 4
    End Enum

    Public Enum ReportAlertTypes
        ALERT_EMAIL = 0
        ALERT_FILE = 1
        ''' <summary>
        ''' This is a value of its own, not a bit combination: ALERT_EMAIL Or ALERT_FILE gives 1,
        ''' which is ALERT_FILE.
        ''' </summary>
        ALERT_EMAILFILE = 2
    End Enum


End Module
