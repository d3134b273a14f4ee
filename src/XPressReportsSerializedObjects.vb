Imports System.ServiceModel
Imports Ralvaria.Utilities.modGeneral
Imports XPressReports.modXPressReportsEnums
Imports Ralvaria.Utilities.modsysUtilities

''' <summary>
''' Holds one filter definition as a data contract, so every field marked DataMember travels when
''' the object is serialized. An empty instance keeps the initial values, with id -1 and version 0;
''' the DataRow constructor fills each field from the column of the same name instead.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class XPRFilter
    <Runtime.Serialization.DataMember()> Public id As Integer = -1
    <Runtime.Serialization.DataMember()> Public version As Integer = 0
    <Runtime.Serialization.DataMember()> Public is_default As Boolean = False
    <Runtime.Serialization.DataMember()> Public name As String = ""
    <Runtime.Serialization.DataMember()> Public replace_name As String = ""
    <Runtime.Serialization.DataMember()> Public description As String = ""
    <Runtime.Serialization.DataMember()> Public uses_query As Boolean
    <Runtime.Serialization.DataMember()> Public load_data As Boolean
    <Runtime.Serialization.DataMember()> Public query As String = ""
    <Runtime.Serialization.DataMember()> Public id_name As String = ""
    <Runtime.Serialization.DataMember()> Public value_name As String = ""
    <Runtime.Serialization.DataMember()> Public contains_all_filter As Boolean
    <Runtime.Serialization.DataMember()> Public single_selection As Boolean
    <Runtime.Serialization.DataMember()> Public default_value As String = ""
    <Runtime.Serialization.DataMember()> Public data_type As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each column is read through the NullTo helpers, so a database null becomes the given
    ''' fallback rather than an error. A column missing from the row still throws, because DataRow
    ''' looks up the name before any null check. A null version yields -1 here, unlike the 0 an
    ''' empty instance starts with.
    ''' </summary>
    Public Sub New(dr As DataRow)
        version = NullToInteger(dr("version"), -1)
        is_default = NullToBoolean(dr("is_default"))
        id = NullToInteger(dr("id"), -1)
        name = NullToString(dr("name"), "")
        replace_name = NullToString(dr("replace_name"), "")
        description = NullToString(dr("description"), "")
        uses_query = NullToBoolean(dr("uses_query"))
        load_data = NullToBoolean(dr("load_data"))
        query = NullToString(dr("query"), "")
        id_name = NullToString(dr("id_name"), "")
        value_name = NullToString(dr("value_name"), "")
        contains_all_filter = NullToBoolean(dr("contains_all_filter"))
        single_selection = NullToBoolean(dr("single_selection"))
        default_value = NullToString(dr("default_value"), "")
        data_type = NullToString(dr("data_type"), "")

    End Sub
End Class

''' <summary>
''' Links a report to one filter at a position given by filter_index. When filter_id is set, the
''' matching XPRFilter is loaded at once into filter. m_conn has no DataMember attribute, so it is
''' left out of serialization and is Nothing on an instance the serializer rebuilds.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class XPRReportFilter
    Private m_conn As IcDbReports = Nothing

    <Runtime.Serialization.DataMember()> Public id As Integer = -1
    <Runtime.Serialization.DataMember()> Public report_id As Integer = -1
    <Runtime.Serialization.DataMember()> Public filter_id As Integer = -1
    <Runtime.Serialization.DataMember()> Public default_value As String = ""
    <Runtime.Serialization.DataMember()> Public filter_index As Integer = -1

    <Runtime.Serialization.DataMember()> Public filter As XPRFilter = Nothing

    Public Sub New(conn As IcDbReports)
        m_conn = conn
    End Sub

    ''' <summary>
    ''' The conn argument must not be Nothing whenever _filter_id is not -1, because LoadFilter is
    ''' called on it right away. With -1, filter stays Nothing.
    ''' </summary>
    Public Sub New(ByVal _id As Integer, ByVal _report_id As Integer, ByVal _filter_id As Integer, ByVal _defaultValue As String, ByVal _filter_index As Integer, conn As IcDbReports)
        m_conn = conn
        id = _id
        report_id = _report_id
        filter_id = _filter_id
        If filter_id <> -1 Then
            filter = m_conn.LoadFilter(Me.filter_id)
        End If
        default_value = _defaultValue
        filter_index = _filter_index
    End Sub

    ''' <summary>
    ''' Loads the same way as the parameter constructor but reads its values from the row. For
    ''' example, a null filter_id becomes -1, so no LoadFilter call is made and filter stays
    ''' Nothing.
    ''' </summary>
    Public Sub New(dr As DataRow, conn As IcDbReports)
        m_conn = conn
        id = NullToInteger(dr("id"), -1)
        report_id = NullToInteger(dr("report_id"), -1)
        filter_id = NullToInteger(dr("filter_id"), -1)
        If filter_id <> -1 Then
            filter = m_conn.LoadFilter(Me.filter_id)
        End If
        default_value = NullToString(dr("default_value"), "")
        filter_index = NullToInteger(dr("filter_index"), -1)
    End Sub

End Class

' only making one of these type of objects...
<Runtime.Serialization.DataContract()>
Public Class XPRReportFilterValue
    Inherits XPRFilter

    ''' <summary>
    ''' Flattens a report filter into one object by copying each field of rffil.filter into the
    ''' inherited XPRFilter fields, then stores the chosen value in sValue. rffil.filter must
    ''' already be loaded, meaning rffil was built with a filter_id other than -1. The report-level
    ''' default_value of rffil is not used; the copied default_value comes from the filter
    ''' definition.
    ''' </summary>
    Public Sub New(val As String, rffil As XPRReportFilter)
        With rffil.filter
            MyBase.version = .version
            MyBase.is_default = .is_default
            MyBase.id = .id
            MyBase.name = .name
            MyBase.replace_name = .replace_name
            MyBase.description = .description
            MyBase.uses_query = .uses_query
            MyBase.load_data = .load_data
            MyBase.query = .query
            MyBase.id_name = .id_name
            MyBase.value_name = .value_name
            MyBase.contains_all_filter = .contains_all_filter
            MyBase.single_selection = .single_selection
            MyBase.default_value = .default_value
            MyBase.data_type = .data_type
            sValue = val
        End With
    End Sub

    ''' <summary>
    ''' The "-1" initializer runs before the constructor body, so the only constructor always
    ''' replaces it with val.
    ''' </summary>
    <Runtime.Serialization.DataMember()> Public sValue As String = "-1"


End Class

''' <summary>
''' Holds one report section's settings, filled from a DataRow in the same null-tolerant way as
''' XPRFilter. sort_order has no initializer, so a new empty section has 0 while a row with a null
''' sort_order gives -1. m_conn is not serialized.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class XPRReportSection
    Private m_conn As IcDbReports = Nothing

    <Runtime.Serialization.DataMember()> Public id As Integer = -1
    <Runtime.Serialization.DataMember()> Public version As Integer = 0
    <Runtime.Serialization.DataMember()> Public is_default As Boolean = False
    <Runtime.Serialization.DataMember()> Public name As String = ""
    <Runtime.Serialization.DataMember()> Public sort_order As Integer
    <Runtime.Serialization.DataMember()> Public visible As Boolean = False

    Public Sub New(conn As IcDbReports)
        m_conn = conn
    End Sub

    Public Sub New(dr As DataRow, conn As IcDbReports)
        m_conn = conn
        version = NullToInteger(dr("version"), -1)
        is_default = NullToBoolean(dr("is_default"))
        id = NullToInteger(dr("id"), -1)
        name = NullToString(dr("name"), "")
        sort_order = NullToInteger(dr("sort_order"), -1)
        visible = NullToBoolean(dr("visible"))
    End Sub

End Class

''' <summary>
''' Collects everything sent for one report run: a list of filter values plus start and end date and
''' time fields, each with a Boolean flag alongside it. The list starts empty rather than Nothing.
''' Unset Date fields hold Date.MinValue, and sorting_value is Nothing until assigned.
''' </summary>
<Runtime.Serialization.DataContract()>
Public Class XPRReportValues
    <Runtime.Serialization.DataMember()> Public lstFilterDatas As New List(Of XPRReportFilterValue)
    <Runtime.Serialization.DataMember()> Public is_start_date As Boolean
    <Runtime.Serialization.DataMember()> Public is_start_time As Boolean
    <Runtime.Serialization.DataMember()> Public is_end_date As Boolean
    <Runtime.Serialization.DataMember()> Public is_end_time As Boolean

    <Runtime.Serialization.DataMember()> Public start_date As Date
    <Runtime.Serialization.DataMember()> Public start_time As Date
    <Runtime.Serialization.DataMember()> Public end_date As Date
    <Runtime.Serialization.DataMember()> Public end_time As Date
    <Runtime.Serialization.DataMember()> Public timespan_type As DATE_RANGES
    <Runtime.Serialization.DataMember()> Public sorting_value As String

End Class
