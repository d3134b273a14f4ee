' Supplies print blocks for the imported DataGridView printing library: a footer that right-aligns
' page numbers and a header that draws an optional logo with a centred title. Each block reports
' the space it needs through GetSize, then paints inside its inherited Rectangle in Draw. The
' footer reads the current page and the page count from the codes dictionary passed to Draw.
' TitlePrintBlock declares nothing of its own.
Imports Ralvaria.Controls.Printing.DataGridViewPrint
Imports System.Drawing
Imports System.IO

Public Class FooterPrintBlock
    Inherits PrintBlock
    Private font As Font = New Font("Tahoma", 9, GraphicsUnit.Point)
    Private m_sFormat As String = ""
    ''' <summary>
    ''' An empty or missing sFormat falls back to "Page {0} of {1}"; custom formats receive the page
    ''' number as {0} and the page count as {1}. Passing no font keeps 9-point Tahoma.
    ''' </summary>
    Sub New(Optional ByVal sFormat As String = "", Optional ByVal fnt As Font = Nothing)
        If String.IsNullOrEmpty(sFormat) Then
            m_sFormat = "Page {0} of {1}"
        Else
            m_sFormat = sFormat
        End If
        If Not fnt Is Nothing Then
            font = fnt
        End If
    End Sub

    Public Overrides Sub Draw(ByVal g As Graphics, ByVal codes As System.Collections.Generic.Dictionary(Of CodeEnum, String))


        ' Far alignment right-aligns the text in the block and NoWrap keeps it on one line. For
        ' example, PageNo "3" and Pages "7" print as "Page 3 of 7".
        Using format As New StringFormat()
            format.Trimming = StringTrimming.Word
            format.FormatFlags = StringFormatFlags.NoWrap
            format.Alignment = StringAlignment.Far

            g.DrawString(String.Format(m_sFormat, codes(CodeEnum.PageNo), codes(CodeEnum.Pages)) _
            , font, Brushes.Black, Rectangle, format)
        End Using
    End Sub

    Public Overrides Function GetSize(ByVal g As Drawing.Graphics, ByVal metrics As DocumentMetrics) As Drawing.SizeF
        ' The size is measured from the fixed text "Page X of Y" in the block's font, whatever
        ' m_sFormat holds.
        Return g.MeasureString("Page X of Y", font)
    End Function
End Class

Public Class HeaderPrintBlock
    Inherits PrintBlock

    Private m_Title As String
    Private m_LogoPath As String
    ''' <summary>
    ''' Height the logo is drawn at; GetSize reserves this plus 2 as the block height.
    ''' </summary>
    Private imgHeight As Double = 75

    ''' <summary>
    ''' Gets or sets the Report Title
    ''' </summary>
    Public Property Title() As String
        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            m_Title = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the report logo path
    ''' </summary>
    Public Property LogoPath() As String
        Get
            Return m_LogoPath
        End Get
        Set(ByVal value As String)
            m_LogoPath = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of <see cref="HeaderPrintBlock"/>
    ''' </summary>
    Public Sub New(ByVal title As String, ByVal logoPath As String)
        m_Title = title
        m_LogoPath = logoPath
    End Sub

    ''' <summary>
    ''' Draws the header print block
    ''' </summary>
    Public Overrides Sub Draw(ByVal g As Drawing.Graphics, ByVal codes As System.Collections.Generic.Dictionary(Of CodeEnum, String))
        ' logo
        If Not String.IsNullOrEmpty(m_LogoPath) AndAlso File.Exists(m_LogoPath) Then
            ' The logo is drawn only when the path is set and the file exists. Any load or draw
            ' error is swallowed, so the title still prints.
            Try
                Using img = Image.FromFile(m_LogoPath)
                    ' Width is scaled by imgHeight / img.Height to keep the aspect ratio. For
                    ' example, a 300x150 logo is drawn 150 wide and 75 high at the block's
                    ' top-left corner.
                    g.DrawImage(img, New RectangleF(Rectangle.X, Rectangle.Y, img.Width * (imgHeight / img.Height), imgHeight))
                End Using
            Catch
            End Try
        End If

        Using sf = New StringFormat()
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            Using fnt = New Font("Tahoma", 14, FontStyle.Bold, GraphicsUnit.Point)
                ' An empty or Nothing title compares equal to "" in VB and prints as "Custom
                ' Report", in 14-point bold Tahoma centred both ways in the block.
                g.DrawString(IIf(m_Title = "", "Custom Report", m_Title), fnt, Brushes.Black, Rectangle, sf)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Gets the size of the header print block
    ''' </summary>
    ''' <remarks>We always return here size of header, except height. We return expected logo height</remarks>
    Public Overrides Function GetSize(ByVal g As Drawing.Graphics, ByVal metrics As DocumentMetrics) As Drawing.SizeF
        ' Full printable width from the metrics and a fixed height of 77, whether or not a logo is
        ' present and regardless of the title font.
        Return New SizeF(CSng(metrics.PrintAbleWidth), CSng(imgHeight + 2))
    End Function
End Class

Public Class TitlePrintBlock
End Class
