' Returns the table of data provider factories registered with DbProviderFactories, one row per
' installed provider.
Imports System.Data.Common

Public Class GenericDBProvider


    Public Shared Function GetProviderFactoryClasses() As DataTable

        Dim dt As DataTable = DbProviderFactories.GetFactoryClasses()

        For Each dr As DataRow In dt.Rows
            For Each dc As DataColumn In dt.Columns
            Next
        Next
        Return dt
    End Function

End Class
