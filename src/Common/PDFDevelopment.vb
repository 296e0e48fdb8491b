Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Draws one page of a report's rows as a PDF: the logo, the title, a table under the layout's
''' headings, and a footer on each sheet.
''' </summary>
Public Class PDFDevelopment
    Implements ITextLetterBase

    ''' <summary>
    ''' Left and right page margins in points, handed straight to the iTextSharp Document; the top
    ''' and bottom margins are fixed at 36 points each.
    ''' </summary>
    Private ReadOnly _leftMargin As Integer
    Private ReadOnly _rightMargin As Integer
    ''' <summary>
    ''' A page size name that PageSize.GetRectangle looks up, such as "A4".
    ''' </summary>
    Private ReadOnly _pageSize As String
    Private ReadOnly _reportTitle As String
    ''' <summary>
    ''' The report page this PDF holds, shown in each footer in front of the sheet number; for
    ''' example, page 3 on its second sheet reads "Page 3.2".
    ''' </summary>
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _font As String
    Private ReadOnly _headingFontSize As Integer
    ''' <summary>
    ''' Weights follow LayoutFont's rule: 600 or more draws bold, anything lower draws normal.
    ''' </summary>
    Private ReadOnly _headingFontWeight As Integer
    Private ReadOnly _footerFontSize As Integer
    Private ReadOnly _footerFontWeight As Integer
    ''' <summary>
    ''' Only the value 1 turns the page to landscape; every other value keeps the size's own
    ''' portrait shape.
    ''' </summary>
    Private ReadOnly _orientation As Integer
    ''' <summary>
    ''' Stays Nothing until HighrisePDFReports_Browsing has closed the document, so DocumentBytes is
    ''' only useful after that call.
    ''' </summary>
    Private _documentBytes As Byte()

    Public Sub New(ByVal LeftMargin As Integer, ByVal RightMargin As Integer, ByVal PageSize As String, ByVal ReportTitle As String, ByVal PageIndex As Integer, ByVal Font As String, ByVal HeadingFontSize As Integer, ByVal HeadingFontWeight As Integer, ByVal FooterFontSize As Integer, ByVal FooterFontWeight As Integer, ByVal Orientation As Integer)
        _leftMargin = LeftMargin
        _rightMargin = RightMargin
        _pageSize = PageSize
        _reportTitle = ReportTitle
        _pageIndex = PageIndex
        _font = Font
        _headingFontSize = HeadingFontSize
        _headingFontWeight = HeadingFontWeight
        _footerFontSize = FooterFontSize
        _footerFontWeight = FooterFontWeight
        _orientation = Orientation
    End Sub

    Public ReadOnly Property DocumentBytes As Byte() Implements ITextLetterBase.DocumentBytes
        Get
            Return _documentBytes
        End Get
    End Property

    ''' <summary>
    ''' A weight of 600 or more is bold, as in CSS.
    ''' </summary>
    Private Function LayoutFont(ByVal size As Integer, ByVal weight As Integer) As Font
        ' For example, weight 700 gives Font.BOLD and weight 400 gives Font.NORMAL, at the given
        ' size in the layout's font family.
        Return FontFactory.GetFont(_font, size, If(weight >= 600, Font.BOLD, Font.NORMAL))
    End Function

    ''' <summary>
    ''' Draws table 2 of ds under HeadingLevel rows of headings; orientation 1 is landscape.
    ''' </summary>
    Public Sub HighrisePDFReports_Browsing(ByVal ds As DataSet, ByVal XMLFilePath As String, ByVal HeadingLevel As Integer, ByVal strColumnWidthsarray As String(), ByVal strColumnHeadingsarray As String(), ByVal xmlrootdirectoryname As String, ByVal ClientLogoPath As String)
        Dim pageRectangle As Rectangle = PageSize.GetRectangle(_pageSize)
        If _orientation = 1 Then
            ' Rotate swaps the width and the height, so an A4 portrait rectangle becomes A4
            ' landscape.
            pageRectangle = pageRectangle.Rotate()
        End If
        Dim rows As DataTable = ds.Tables(2)
        ' The number of columns comes from the width list, not from the data table, so both the
        ' headings and the row cells are fitted to this count.
        Dim columnCount As Integer = strColumnWidthsarray.Length

        Using stream As New MemoryStream()
            Dim document As New Document(pageRectangle, _leftMargin, _rightMargin, 36, 36)
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, stream)
            ' The footer handler is set before Open, so every sheet gets a footer, the first one
            ' included.
            writer.PageEvent = New Footer(LayoutFont(_footerFontSize, _footerFontWeight), _reportTitle, _pageIndex)
            document.Open()

            If File.Exists(ClientLogoPath) Then
                Try
                    Dim logo As Image = Image.GetInstance(ClientLogoPath)
                    logo.ScaleToFit(120, 40)
                    document.Add(logo)
                Catch ex As Exception
                    ' A logo that can't be read is left out.
                End Try
            End If
            ' The title is four points larger than the headings and is always bold, because weight
            ' 700 is at least 600.
            Dim title As New Paragraph(_reportTitle, LayoutFont(_headingFontSize + 4, 700))
            title.Alignment = Element.ALIGN_CENTER
            title.SpacingAfter = 10
            document.Add(title)

            Dim table As New PdfPTable(columnCount)
            table.WidthPercentage = 100
            ' The widths are relative. For example, "1, 2 ,1" gives the columns a quarter, a half
            ' and a quarter of the width. Text that is not a number throws FormatException.
            table.SetWidths(Array.ConvertAll(strColumnWidthsarray, Function(w) Convert.ToSingle(w.Trim())))
            ' The heading rows repeat at the top of every sheet that the table runs onto.
            table.HeaderRows = HeadingLevel
            Dim headingFont As Font = LayoutFont(_headingFontSize, _headingFontWeight)
            For level As Integer = 0 To HeadingLevel - 1
                For column As Integer = 0 To columnCount - 1
                    ' Headings are read row by row. With 4 columns and 2 levels, index 5 is the
                    ' second level's second column, and an index past the end of the list gives a
                    ' blank heading.
                    Dim index As Integer = level * columnCount + column
                    Dim heading As String = If(index < strColumnHeadingsarray.Length, strColumnHeadingsarray(index).Trim(), "")
                    Dim cell As New PdfPCell(New Phrase(heading, headingFont))
                    cell.BackgroundColor = New BaseColor(220, 220, 220)
                    table.AddCell(cell)
                Next
            Next
            ' The data cells use the heading size at normal weight, 400.
            Dim rowFont As Font = LayoutFont(_headingFontSize, 400)
            For Each row As DataRow In rows.Rows
                For column As Integer = 0 To columnCount - 1
                    ' Cells are matched to the data by column position. Data columns past the
                    ' layout's count are dropped, and layout columns past the data's count are
                    ' left blank.
                    table.AddCell(New Phrase(If(column < rows.Columns.Count, Convert.ToString(row(column)), ""), rowFont))
                Next
            Next
            document.Add(table)
            ' Close finishes the PDF. MemoryStream.ToArray still works after the writer has closed
            ' the stream, so the bytes are read only after this point.
            document.Close()
            _documentBytes = stream.ToArray()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the title, the report page and the sheet number at the foot of each sheet.
    ''' </summary>
    Private Class Footer
        Inherits PdfPageEventHelper

        Private ReadOnly _font As Font
        Private ReadOnly _title As String
        Private ReadOnly _pageIndex As Integer

        Public Sub New(ByVal font As Font, ByVal title As String, ByVal pageIndex As Integer)
            _font = font
            _title = title
            _pageIndex = pageIndex
        End Sub

        Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
            ' Built when each sheet ends. For example, title "Stock", page 2 and sheet 3 give
            ' "Stock - Page 2.3 - " followed by the current time in dd/MM/yyyy HH:mm.
            Dim text As String = _title & " - Page " & _pageIndex & "." & writer.PageNumber & " - " & DateTime.Now.ToString("dd/MM/yyyy HH:mm")
            ' The text is centred between the left and right margins and sits 20 points below the
            ' bottom margin line.
            ColumnText.ShowTextAligned(writer.DirectContent, Element.ALIGN_CENTER, New Phrase(text, _font), (document.Left + document.Right) / 2, document.Bottom - 20, 0)
        End Sub
    End Class
End Class
