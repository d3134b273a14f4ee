' Stand-in for the Report Manager engine (Reportman.Reporting): a plain report runner, not the real engine.
' Only the members that XPressReports calls are written.
'
' Template form read by Report.LoadFromStream (XML; element and attribute names are case-sensitive):
'   <Report>
'     <Title Hide="PHIDELABELSFORCSVANDXLS">{PARAMTITLE}</Title>
'     <DataInfo Alias="MAIN" SQL="SELECT id, name FROM customers" CommandTimeout="30"/>
'     <DataInfo Alias="DETAIL">SELECT * FROM orders WHERE status = '{STATUS}'</DataInfo>
'     <Param Alias="PARAMTITLE" Value="Customers"/>
'     <Param Alias="STATUS" Value="open"/>
'     <Param Alias="PHIDELABELSFORCSVANDXLS" Value="FALSE"/>
'   </Report>
' - Title: optional, one. Its text is printed at the top of every page. Hide (optional) names a parameter:
'   when that parameter's value is TRUE (or 1) the title is left out.
' - DataInfo: one per dataset, in order (the caller's report queries replace their SQL by position).
'   SQL comes from the SQL attribute, or else from the element's text. CommandTimeout (seconds) is optional.
' - Param: Alias and Value. "{ALIAS}" in the title or in any dataset SQL is replaced by the value (text,
'   case-insensitive) when the report runs, so values set by the caller through Params(i).Value take effect.
' - There is always one DatabaseInfo (the caller sets ProviderFactory, an invariant name known to
'   DbProviderFactories, and ConnectionString).
' Layout: A4 portrait pages; each page holds the title, a line of column names per dataset and at most
' ROWS_PER_PAGE (40) data rows, and a footer "Page n of m". A report whose datasets give no rows has no pages.
Namespace Reportman.Reporting

	Public Delegate Sub ProgressEvent(Report As BaseReport, ByRef docancel As Boolean)

	Public Class Param
		Public Property [Alias] As String = ""
		Public Property Value As Object = ""
	End Class

	Public Class DataInfo
		Public Property [Alias] As String = ""
		Public Property SQL As String = ""
		Public Property CommandTimeout As Integer = 0
		Public Property DataReader As DbDataReader
	End Class

	Public Class DatabaseInfo
		Public Property ProviderFactory As String = ""
		Public Property ConnectionString As String = ""
		Public Property TransIsolation As IsolationLevel = IsolationLevel.Unspecified

		Private m_Conn As DbConnection
		Private m_Trans As DbTransaction

		Friend Sub Connect()
			If m_Conn IsNot Nothing AndAlso m_Conn.State = ConnectionState.Open Then
				Return
			End If
			Dim factory As DbProviderFactory = DbProviderFactories.GetFactory(ProviderFactory)
			m_Conn = factory.CreateConnection()
			m_Conn.ConnectionString = ConnectionString
			m_Conn.Open()
			If TransIsolation <> IsolationLevel.Unspecified Then
				m_Trans = m_Conn.BeginTransaction(TransIsolation)
			End If
		End Sub

		Friend Function NewCommand(sSQL As String, iTimeout As Integer) As DbCommand
			Dim cmd As DbCommand = m_Conn.CreateCommand()
			cmd.CommandText = sSQL
			cmd.Transaction = m_Trans
			If iTimeout > 0 Then
				cmd.CommandTimeout = iTimeout
			End If
			Return cmd
		End Function

		Public Sub DisConnect()
			If m_Trans IsNot Nothing Then
				Try
					m_Trans.Commit()
				Catch ex As Exception
				End Try
				m_Trans.Dispose()
				m_Trans = Nothing
			End If
			If m_Conn IsNot Nothing Then
				m_Conn.Close()
				m_Conn.Dispose()
				m_Conn = Nothing
			End If
		End Sub
	End Class

	Public Class BaseReport
		Public Const ROWS_PER_PAGE As Integer = 40

		Public Property AsyncExecution As Boolean
		Public Property DataInfo As New List(Of Reportman.Reporting.DataInfo)
		Public Property Params As New List(Of Param)
		Public Property DatabaseInfo As New List(Of Reportman.Reporting.DatabaseInfo)
		Private ReadOnly m_MetaFile As Reportman.Drawing.MetaFile
		Private m_iPageNum As Integer
		Private m_iRecordCount As Integer
		Private m_bMultiPage As Boolean

		Public ReadOnly Property MetaFile As Reportman.Drawing.MetaFile
			Get
				Return m_MetaFile
			End Get
		End Property

		Public ReadOnly Property PageNum As Integer
			Get
				Return m_iPageNum
			End Get
		End Property

		Public ReadOnly Property RecordCount As Integer
			Get
				Return m_iRecordCount
			End Get
		End Property

		Public ReadOnly Property MultiPage As Boolean
			Get
				Return m_bMultiPage
			End Get
		End Property

		Public Event OnProgress As ProgressEvent

		Friend sTitle As String = ""
		Friend sTitleHideParam As String = ""

		Public Sub New()
			DatabaseInfo.Add(New Reportman.Reporting.DatabaseInfo)
			m_MetaFile = New Reportman.Drawing.MetaFile(Me)
		End Sub

		Friend Function ApplyParams(sText As String) As String
			For Each p As Param In Params
				If Not String.IsNullOrEmpty(p.Alias) Then
					sText = Replace(sText, "{" & p.Alias & "}", If(p.Value Is Nothing, "", p.Value.ToString), 1, -1, CompareMethod.Text)
				End If
			Next
			Return sText
		End Function

		Private Function IsTitleHidden() As Boolean
			If String.IsNullOrEmpty(sTitleHideParam) Then Return False
			For Each p As Param In Params
				If String.Equals(p.Alias, sTitleHideParam, StringComparison.OrdinalIgnoreCase) AndAlso p.Value IsNot Nothing Then
					Dim s As String = p.Value.ToString.Trim
					Return s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
				End If
			Next
			Return False
		End Function

		' Runs the datasets' SQL and lays the rows out on the MetaFile's pages.
		Friend Sub Execute()
			Dim meta As Reportman.Drawing.MetaFile = m_MetaFile
			meta.Pages.Clear()
			m_iPageNum = 0
			m_iRecordCount = 0
			m_bMultiPage = False
			Dim bCancel As Boolean = False
			Dim db As Reportman.Reporting.DatabaseInfo = DatabaseInfo(0)
			db.Connect()

			' Read every dataset
			Dim lstHeaders As New List(Of String())
			Dim lstRows As New List(Of List(Of Object()))
			For Each di As Reportman.Reporting.DataInfo In DataInfo
				If String.IsNullOrWhiteSpace(di.SQL) Then Continue For
				Dim cmd As DbCommand = db.NewCommand(ApplyParams(di.SQL), di.CommandTimeout)
				Dim asHeader() As String
				Dim lstData As New List(Of Object())
				di.DataReader = cmd.ExecuteReader()
				Try
					ReDim asHeader(di.DataReader.FieldCount - 1)
					For c As Integer = 0 To di.DataReader.FieldCount - 1
						asHeader(c) = di.DataReader.GetName(c)
					Next
					While di.DataReader.Read()
						Dim aoRow(di.DataReader.FieldCount - 1) As Object
						di.DataReader.GetValues(aoRow)
						lstData.Add(aoRow)
					End While
				Finally
					di.DataReader.Close()
				End Try
				lstHeaders.Add(asHeader)
				lstRows.Add(lstData)
			Next

			Dim sPageTitle As String = ""
			If Not IsTitleHidden() Then
				sPageTitle = ApplyParams(sTitle).Trim
			End If

			' Lay the rows out
			Dim page As Reportman.Drawing.MetaPage = Nothing
			Dim iRowsOnPage As Integer = 0
			Dim fTop As Single
			For iSet As Integer = 0 To lstRows.Count - 1
				If bCancel Then Exit For
				Dim asHeader() As String = lstHeaders(iSet)
				Dim lstData As List(Of Object()) = lstRows(iSet)
				If lstData.Count = 0 Then Continue For
				' column positions from the widest text of each column (at most 40 characters)
				Dim aiWidth(asHeader.Length - 1) As Integer
				For c As Integer = 0 To asHeader.Length - 1
					aiWidth(c) = Math.Max(1, asHeader(c).Length)
					For Each aoRow As Object() In lstData
						aiWidth(c) = Math.Max(aiWidth(c), Reportman.Drawing.MetaFile.CellText(aoRow(c)).Length)
					Next
					aiWidth(c) = Math.Min(aiWidth(c), 40)
				Next
				Dim afX(asHeader.Length - 1) As Single
				Dim fX As Single = Reportman.Drawing.MetaFile.MARGIN
				For c As Integer = 0 To asHeader.Length - 1
					afX(c) = fX
					fX += (aiWidth(c) + 2) * Reportman.Drawing.MetaFile.CHAR_WIDTH
				Next
				Dim bNeedHeader As Boolean = True
				Dim bSetStarted As Boolean = False
				For Each aoRow As Object() In lstData
					If page Is Nothing OrElse iRowsOnPage >= ROWS_PER_PAGE OrElse fTop + 3 * Reportman.Drawing.MetaFile.LINE_HEIGHT > Reportman.Drawing.MetaFile.FOOTER_TOP Then
						If page IsNot Nothing Then
							RaiseEvent OnProgress(Me, bCancel)
							meta.RaiseWorkProgress(m_iRecordCount, meta.Pages.Count, bCancel)
							If bCancel Then Exit For
						End If
						page = New Reportman.Drawing.MetaPage
						meta.Pages.Add(page)
						m_iPageNum = meta.Pages.Count
						iRowsOnPage = 0
						fTop = Reportman.Drawing.MetaFile.MARGIN
						If sPageTitle <> "" Then
							page.AddLine(Reportman.Drawing.MetaLineKind.Title, meta.Pages.Count > 1, fTop, 14, True, {Reportman.Drawing.MetaFile.MARGIN}, {sPageTitle}, {CType(sPageTitle, Object)})
							fTop += 24
						End If
						bNeedHeader = True
					End If
					If bNeedHeader Then
						If iRowsOnPage > 0 Then fTop += Reportman.Drawing.MetaFile.LINE_HEIGHT
						Dim asCut(asHeader.Length - 1) As String
						For c As Integer = 0 To asHeader.Length - 1
							asCut(c) = Left(asHeader(c), aiWidth(c))
						Next
						page.AddLine(Reportman.Drawing.MetaLineKind.Header, bSetStarted, fTop, 10, True, afX, asCut, CType(asHeader, Object()))
						fTop += Reportman.Drawing.MetaFile.LINE_HEIGHT + 2
						bNeedHeader = False
					End If
					Dim asText(asHeader.Length - 1) As String
					For c As Integer = 0 To asHeader.Length - 1
						asText(c) = Left(Reportman.Drawing.MetaFile.CellText(aoRow(c)), aiWidth(c))
					Next
					page.AddLine(Reportman.Drawing.MetaLineKind.Detail, False, fTop, 10, False, afX, asText, aoRow)
					fTop += Reportman.Drawing.MetaFile.LINE_HEIGHT
					iRowsOnPage += 1
					bSetStarted = True
					m_iRecordCount += 1
				Next
			Next

			' Footers, now that the page count is known
			Dim iPages As Integer = meta.Pages.Count
			For i As Integer = 0 To iPages - 1
				Dim sFooter As String = "Page " & (i + 1) & " of " & iPages
				meta.Pages(i).AddLine(Reportman.Drawing.MetaLineKind.Footer, False, Reportman.Drawing.MetaFile.FOOTER_TOP, 8, False, {Reportman.Drawing.MetaFile.MARGIN}, {sFooter}, {CType(sFooter, Object)})
			Next
			m_bMultiPage = iPages > 1
			If iPages > 0 AndAlso Not bCancel Then
				RaiseEvent OnProgress(Me, bCancel)
			End If
			meta.RaiseWorkProgress(m_iRecordCount, iPages, bCancel)
		End Sub
	End Class

	Public Class Report
		Inherits BaseReport

		Public Sub LoadFromStream(stream As Stream)
			Dim doc As New System.Xml.XmlDocument
			doc.Load(stream)
			Dim root As System.Xml.XmlElement = doc.DocumentElement
			If root Is Nothing OrElse root.Name <> "Report" Then
				Throw New InvalidDataException("Not a report template: the root element must be <Report>")
			End If
			DataInfo.Clear()
			Params.Clear()
			sTitle = ""
			sTitleHideParam = ""
			For Each node As System.Xml.XmlNode In root.ChildNodes
				Dim el As System.Xml.XmlElement = TryCast(node, System.Xml.XmlElement)
				If el Is Nothing Then Continue For
				Select Case el.Name
					Case "Title"
						sTitle = el.InnerText
						sTitleHideParam = el.GetAttribute("Hide")
					Case "DataInfo"
						Dim di As New Reportman.Reporting.DataInfo With {.Alias = el.GetAttribute("Alias")}
						If el.HasAttribute("SQL") Then
							di.SQL = el.GetAttribute("SQL")
						Else
							di.SQL = el.InnerText.Trim
						End If
						If el.HasAttribute("CommandTimeout") Then
							di.CommandTimeout = CInt(el.GetAttribute("CommandTimeout"))
						End If
						DataInfo.Add(di)
					Case "Param"
						Params.Add(New Param With {.Alias = el.GetAttribute("Alias"), .Value = el.GetAttribute("Value")})
				End Select
			Next
		End Sub
	End Class

End Namespace
