' Stand-in for the Report Manager engine's output side (Reportman.Drawing): the MetaFile of laid-out pages and
' the print-outs XPressReports uses. Pages are A4 portrait, measured in points (1/72 inch); each line is a row
' of text cells (see ReportmanReporting.vb for the template and the layout).
'   PrintOutPDF   writes the pages as a PDF file (Helvetica text, one PDF page per MetaPage; nothing is written
'                 when the report has no pages).
'   PrintOutExcel writes the title, the column names (once per dataset) and the data rows, as CSV
'                 (ExcelFormat 6) or as an .xlsx workbook through EPPlus (ExcelFormat 51).
'   PrintOutNet   draws a page onto its Output bitmap.
'   PrintOutPrint prints the pages on the default printer through a PrintDocument.
Namespace Reportman.Drawing

	Public Delegate Sub WorkProgressEvent(records As Integer, pagecount As Integer, ByRef docancel As Boolean)

	Public Enum ExcelFileFormat
		xlCSV = 6
		xlOpenXMLWorkbook = 51
	End Enum

	Friend Enum MetaLineKind
		Title
		Header
		Detail
		Footer
	End Enum

	Friend Class MetaLine
		Public Kind As MetaLineKind
		Public Repeat As Boolean   ' a title or column-name line repeated at the top of a following page
		Public Top As Single
		Public Size As Single
		Public Bold As Boolean
		Public X() As Single
		Public Text() As String
		Public Values() As Object
	End Class

	Public Class MetaPage
		Friend Lines As New List(Of MetaLine)

		Friend Sub AddLine(eKind As MetaLineKind, bRepeat As Boolean, fTop As Single, fSize As Single, bBold As Boolean, afX() As Single, asText() As String, aoValues() As Object)
			Lines.Add(New MetaLine With {.Kind = eKind, .Repeat = bRepeat, .Top = fTop, .Size = fSize, .Bold = bBold, .X = afX, .Text = asText, .Values = aoValues})
		End Sub
	End Class

	Public Class MetaFile
		Friend Const PAGE_WIDTH As Single = 595
		Friend Const PAGE_HEIGHT As Single = 842
		Friend Const MARGIN As Single = 36
		Friend Const CHAR_WIDTH As Single = 6
		Friend Const LINE_HEIGHT As Single = 13
		Friend Const FOOTER_TOP As Single = PAGE_HEIGHT - MARGIN - 10

		Private ReadOnly m_Report As Reportman.Reporting.BaseReport
		Private ReadOnly m_lstPages As New List(Of MetaPage)

		Public Event OnWorkProgress As WorkProgressEvent

		Friend Sub New(rpt As Reportman.Reporting.BaseReport)
			m_Report = rpt
		End Sub

		Public ReadOnly Property Pages As List(Of MetaPage)
			Get
				Return m_lstPages
			End Get
		End Property

		' Runs the report into the pages.
		Friend Sub Build()
			m_Report.Execute()
		End Sub

		Friend Sub RaiseWorkProgress(iRecords As Integer, iPages As Integer, ByRef bCancel As Boolean)
			RaiseEvent OnWorkProgress(iRecords, iPages, bCancel)
		End Sub

		Friend Shared Function CellText(o As Object) As String
			If o Is Nothing OrElse IsDBNull(o) Then Return ""
			If TypeOf o Is Byte() Then Return "[" & CType(o, Byte()).Length & " bytes]"
			Return o.ToString.Replace(vbCr, " ").Replace(vbLf, " ")
		End Function

		' Draws a page on a surface whose world units are points of the page.
		Friend Shared Sub DrawPage(g As Graphics, page As MetaPage)
			g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
			For Each ln As MetaLine In page.Lines
				Using fnt As New Font(FontFamily.GenericSansSerif, ln.Size, If(ln.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.World)
					For c As Integer = 0 To ln.Text.Length - 1
						g.DrawString(ln.Text(c), fnt, Brushes.Black, ln.X(c), ln.Top)
					Next
				End Using
			Next
		End Sub
	End Class

	Public Class PrintOutPDF
		Public Property FileName As String = ""

		Private Shared Function PdfString(s As String) As String
			Dim sb As New StringBuilder("(")
			For Each ch As Char In s
				Dim i As Integer = AscW(ch)
				If ch = "\"c OrElse ch = "("c OrElse ch = ")"c Then
					sb.Append("\"c).Append(ch)
				ElseIf i >= 32 AndAlso i < 127 Then
					sb.Append(ch)
				ElseIf i >= 160 AndAlso i <= 255 Then
					sb.Append("\" & Convert.ToString(i, 8).PadLeft(3, "0"c))  ' WinAnsi matches Latin-1 here
				Else
					sb.Append("?"c)
				End If
			Next
			Return sb.Append(")").ToString
		End Function

		Public Sub Print(meta As MetaFile)
			meta.Build()
			If meta.Pages.Count = 0 Then Return
			Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
			Dim lstObjects As New List(Of String)
			Dim sKids As New StringBuilder
			For i As Integer = 0 To meta.Pages.Count - 1
				sKids.Append(5 + 2 * i).Append(" 0 R ")
			Next
			lstObjects.Add("<< /Type /Catalog /Pages 2 0 R >>")
			lstObjects.Add("<< /Type /Pages /Kids [" & sKids.ToString.Trim & "] /Count " & meta.Pages.Count & " >>")
			lstObjects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
			lstObjects.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>")
			For i As Integer = 0 To meta.Pages.Count - 1
				Dim sbContent As New StringBuilder
				For Each ln As MetaLine In meta.Pages(i).Lines
					Dim fBase As Single = MetaFile.PAGE_HEIGHT - ln.Top - ln.Size
					For c As Integer = 0 To ln.Text.Length - 1
						If ln.Text(c) = "" Then Continue For
						sbContent.Append("BT /").Append(If(ln.Bold, "F2 ", "F1 ")).Append(ln.Size.ToString(ci)).Append(" Tf ")
						sbContent.Append(ln.X(c).ToString("0.##", ci)).Append(" ").Append(fBase.ToString("0.##", ci)).Append(" Td ")
						sbContent.Append(PdfString(ln.Text(c))).Append(" Tj ET").Append(vbLf)
					Next
				Next
				lstObjects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R /F2 4 0 R >> >> /Contents " & (6 + 2 * i) & " 0 R >>")
				lstObjects.Add("<< /Length " & sbContent.Length & " >>" & vbLf & "stream" & vbLf & sbContent.ToString & "endstream")
			Next

			' All text above is ASCII, so characters and bytes count alike.
			Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
			Dim lstOffsets As New List(Of Integer)
			For i As Integer = 0 To lstObjects.Count - 1
				lstOffsets.Add(sb.Length)
				sb.Append(i + 1).Append(" 0 obj").Append(vbLf).Append(lstObjects(i)).Append(vbLf).Append("endobj").Append(vbLf)
			Next
			Dim iXref As Integer = sb.Length
			sb.Append("xref").Append(vbLf).Append("0 ").Append(lstObjects.Count + 1).Append(vbLf)
			sb.Append("0000000000 65535 f ").Append(vbLf)
			For Each iOffset As Integer In lstOffsets
				sb.Append(iOffset.ToString("0000000000")).Append(" 00000 n ").Append(vbLf)
			Next
			sb.Append("trailer").Append(vbLf).Append("<< /Size ").Append(lstObjects.Count + 1).Append(" /Root 1 0 R >>").Append(vbLf)
			sb.Append("startxref").Append(vbLf).Append(iXref).Append(vbLf).Append("%%EOF").Append(vbLf)
			File.WriteAllBytes(FileName, Encoding.ASCII.GetBytes(sb.ToString))
		End Sub
	End Class

	Public Class PrintOutExcel
		Public Property FileName As String = ""
		Public Property OneSheet As Boolean = True
		Public Property ExcelFormat As ExcelFileFormat = ExcelFileFormat.xlOpenXMLWorkbook

		' The lines that go into a sheet: no footers, no repeated titles or column names.
		Private Shared Function ExportLines(lstPages As IEnumerable(Of MetaPage)) As List(Of MetaLine)
			Dim lst As New List(Of MetaLine)
			For Each page As MetaPage In lstPages
				For Each ln As MetaLine In page.Lines
					If ln.Kind <> MetaLineKind.Footer AndAlso Not ln.Repeat Then lst.Add(ln)
				Next
			Next
			Return lst
		End Function

		Private Shared Function CsvField(s As String) As String
			If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
				Return """" & s.Replace("""", """""") & """"
			End If
			Return s
		End Function

		Public Sub Print(meta As MetaFile)
			meta.Build()
			Select Case ExcelFormat
				Case ExcelFileFormat.xlCSV
					Dim sb As New StringBuilder
					For Each ln As MetaLine In ExportLines(meta.Pages)
						sb.Append(String.Join(",", ln.Values.Select(Function(o) CsvField(MetaFile.CellText(o))))).Append(vbCrLf)
					Next
					File.WriteAllText(FileName, sb.ToString, New UTF8Encoding(False))
				Case ExcelFileFormat.xlOpenXMLWorkbook
					WriteXlsx(meta)
				Case Else
					Throw New NotSupportedException("Excel format " & CInt(ExcelFormat) & " is not supported")
			End Select
		End Sub

		Private Sub WriteXlsx(meta As MetaFile)
			Using pck As New OfficeOpenXml.ExcelPackage()
				Dim lstSheets As New List(Of List(Of MetaLine))
				If OneSheet Then
					lstSheets.Add(ExportLines(meta.Pages))
				Else
					For Each page As MetaPage In meta.Pages
						lstSheets.Add(ExportLines({page}))
					Next
				End If
				If lstSheets.Count = 0 Then lstSheets.Add(New List(Of MetaLine))
				For iSheet As Integer = 0 To lstSheets.Count - 1
					Dim ws As OfficeOpenXml.ExcelWorksheet = pck.Workbook.Worksheets.Add(If(OneSheet, "Report", "Page " & (iSheet + 1)))
					Dim iRow As Integer = 1
					For Each ln As MetaLine In lstSheets(iSheet)
						For c As Integer = 0 To ln.Values.Length - 1
							Dim o As Object = ln.Values(c)
							Dim cell As OfficeOpenXml.ExcelRange = ws.Cells(iRow, c + 1)
							If o Is Nothing OrElse IsDBNull(o) Then
								Continue For
							ElseIf TypeOf o Is DateTime Then
								cell.Value = o
								cell.Style.Numberformat.Format = "yyyy-mm-dd hh:mm:ss"
							ElseIf TypeOf o Is Byte() OrElse TypeOf o Is Guid Then
								cell.Value = MetaFile.CellText(o)
							Else
								cell.Value = o
							End If
							If ln.Bold Then cell.Style.Font.Bold = True
						Next
						iRow += 1
					Next
				Next
				If File.Exists(FileName) Then File.Delete(FileName)
				pck.SaveAs(New FileInfo(FileName))
			End Using
		End Sub
	End Class

	Public Class PrintOutNet
		Public Property Output As Bitmap

		Public Sub Print(meta As MetaFile)
			meta.Build()
			If meta.Pages.Count > 0 AndAlso Output IsNot Nothing Then
				DrawPage(meta, meta.Pages(0))
			End If
		End Sub

		Public Sub DrawPage(meta As MetaFile, page As MetaPage)
			Using g As Graphics = Graphics.FromImage(Output)
				g.PageUnit = GraphicsUnit.Pixel
				g.Clear(Color.White)
				Dim fScale As Single = Math.Min(Output.Width / MetaFile.PAGE_WIDTH, Output.Height / MetaFile.PAGE_HEIGHT)
				g.ScaleTransform(fScale, fScale)
				MetaFile.DrawPage(g, page)
			End Using
		End Sub
	End Class

	Public Class PrintOutPrint
		Public Sub Print(meta As MetaFile)
			meta.Build()
			If meta.Pages.Count = 0 Then Return
			Dim iPage As Integer = 0
			Using pd As New PrintDocument
				pd.DocumentName = "Report"
				pd.PrintController = New StandardPrintController
				AddHandler pd.PrintPage,
					Sub(sender As Object, e As PrintPageEventArgs)
						e.Graphics.PageUnit = GraphicsUnit.Point
						MetaFile.DrawPage(e.Graphics, meta.Pages(iPage))
						iPage += 1
						e.HasMorePages = iPage < meta.Pages.Count
					End Sub
				pd.Print()
			End Using
		End Sub
	End Class

End Namespace
