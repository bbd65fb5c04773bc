' Prints an EBT card benefits receipt. Card benefit data and system-parameter messages are first
' flattened into rows of the grid _grdData, header and footer images are looked up, and then
' _printDocument prints, with its BeginPrint and PrintPage handlers paging through those rows. The
' grid is the shared store between filling and printing: food rows carry a Month value, while
' message rows leave Month empty and fill ParticipantMessage or Message instead, which is how
' PrintPage tells them apart. Paging state lives in fields (_nRowPos, _iCurrentPage,
' _totalNoOfPages, blnNoMoreColumnHeaders), so the grid must be filled and blnNoMoreColumnHeaders
' reset before each print run.
Imports TALMEBEX
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities.State
Imports TALMEBEX.MessageBoardModule.BusinessEntities

Imports TALMEBEX.FoodRuleController.Interface
Imports TALMEBEX.FoodRuleController.Interface.BusinessEntities
Imports Infrastructure.Control
Imports System.Collections.Generic
Imports System.Linq

Imports TALMEBEX.CodeController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities

Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities

Partial Public Class ModuleController
    Inherits TALMEBEX.Infrastructure.Interface.WorkItemController
    Implements IDisposable

    ' Reprot

    '*****************Printing EBT Receipt*************

    'Print out card benefits for TALMEBEX patient
    Private Sub PrintCardBenefitsReceipt(ByVal benefitsTALMEBEX As cEBTCardBenefits, ByVal panData As SelectPANData)

        ' The grid must be filled before Print, because the print handlers read it row by row.
        GetDataForReceiptPrintout(benefitsTALMEBEX, panData)
        GetUIOutputImages()


        ' Reset so the first page draws column headers. PrintPage sets it once it reaches a
        ' message row, and it stays set for the rest of the run.
        blnNoMoreColumnHeaders = False
        _printDocument.Print()

    End Sub

    Private Sub GetDataForReceiptPrintout(ByVal benefitsTALMEBEX As cEBTCardBenefits, ByVal panData As SelectPANData)

        Dim nRow As Integer
        Dim participantMessage As String
        Dim sysParamResult As cSystemParameter
        Dim sysParamResultLine1 As cSystemParameter
        Dim sysParamResultLine2 As cSystemParameter
        Dim sysParamResultLine3 As cSystemParameter

        ' Unit-of-measure codes are fetched once and searched for every food row below.
        Dim codes As IEnumerable(Of cCode) = _codeService.GetCodeList(eCodeType.cPackageUnitOfMeasureCode).cCodeList

        ' Captured once so every page passes the same date to DrawHeader.
        _date = Now.ToShortDateString

        ' Columns are rebuilt on every call, so the grid holds only this receipt. PrintPage finds
        ' cells by these names. SortDate, CategoryNr and SubCategoryNr are stored but never drawn.
        _grdData.Rows.Clear()
        _grdData.Columns.Clear()
        _grdData.Columns.Add("SortDate", "SortDate")
        _grdData.Columns.Add("Month", "Month")
        _grdData.Columns.Add("CategoryNr", "CategoryNr")
        _grdData.Columns.Add("SubCategoryNr", "SubCategoryNr")
        _grdData.Columns.Add("DisplayCategory", "WIC Approved Foods")
        _grdData.Columns.Add("DisplayQuantity", "Amount")
        _grdData.Columns.Add("UOM", "")
        _grdData.Columns.Add("Message", "")
        _grdData.Columns.Add("ParticipantMessage", "")


        ' Newest benefit period first.
        benefitsTALMEBEX.cEBTCardBenefitsBenefitList.SortList("StartDate", ComponentModel.ListSortDirection.Descending)

        For Each benefitMonth As cEBTCardBenefitsBenefit In benefitsTALMEBEX.cEBTCardBenefitsBenefitList

            'Loop through the community foods for the month

            'sort the foods and categories
            benefitMonth.cEBTCardBenefitsFoodList.SortList("SubCategoryNr", ComponentModel.ListSortDirection.Ascending)
            ' The foods are sorted by SubCategoryNr and then CategoryNr, so the category sort,
            ' applied last, sets the main order.
            benefitMonth.cEBTCardBenefitsFoodList.SortList("CategoryNr", ComponentModel.ListSortDirection.Ascending)


            For Each subCategoryQuantity As cEBTCardBenefitsFood In benefitMonth.cEBTCardBenefitsFoodList


                ' Joins the food's category to its product subcategory, that product's containers
                ' and the unit codes, and keeps only the first match. The short name becomes the
                ' receipt text and the long code description becomes the unit. Declared As Object,
                ' so RcptName and Code are reached by late binding.
                Dim nameAndUnit As Object = (From categoryItem In FoodCategories _
                           From subcategoryItem In AllProducts _
                           From container In subcategoryItem.cProdContainerReadOnlyList _
                           From codeItem In codes _
                           Where categoryItem.CategoryNr = subCategoryQuantity.CategoryNr _
                           AndAlso subcategoryItem.CategoryNr = categoryItem.CategoryNr _
                           AndAlso subcategoryItem.SubCategoryNr = subCategoryQuantity.SubCategoryNr _
                           AndAlso codeItem.Cd = container.PackageUnitOfMeasureCd _
                           Select Code = codeItem.LongDc, RcptName = subcategoryItem.ShortName).FirstOrDefault()

                'Add a row to the grid
                nRow = _grdData.Rows.Add

                _grdData.Rows(nRow).Cells("SortDate").Value = benefitMonth.StartDate.ToString("yyyyMMdd")
                _grdData.Rows(nRow).Cells("Month").Value = benefitMonth.StartDate.ToShortDateString + " - " + benefitMonth.EndDate.ToShortDateString
                _grdData.Rows(nRow).Cells("CategoryNr").Value = subCategoryQuantity.CategoryNr
                _grdData.Rows(nRow).Cells("SubCategoryNr").Value = subCategoryQuantity.SubCategoryNr
                ' '##0.##' drops trailing zeros and keeps at most two decimals: 3 prints as 3, 2.5
                ' as 2.5 and 1.234 as 1.23.
                _grdData.Rows(nRow).Cells("DisplayQuantity").Value = subCategoryQuantity.Quantity.ToString("##0.##")

                ' With no match, the name and UOM cells stay Nothing and print as blank text.
                If (nameAndUnit IsNot Nothing) Then
                    _grdData.Rows(nRow).Cells("DisplayCategory").Value = nameAndUnit.RcptName
                    _grdData.Rows(nRow).Cells("UOM").Value = nameAndUnit.Code
                End If

            Next
        Next

        ' Stays empty when the parameter is missing, which skips all participant rows.
        participantMessage = String.Empty

        'Add the Header message
        sysParamResult = _sysParamService.GetSystemParameter("EBT.CertificationEndMessage")

        If (sysParamResult IsNot Nothing) Then
            participantMessage = sysParamResult.CharacterValue
        End If

        Dim strMessage As String
        'Display the parent has been certified messages
        If Not String.IsNullOrEmpty(participantMessage) Then

            ' One row per participant with only ParticipantMessage set. Any {0} in the parameter
            ' text is replaced by that participant's CED date through String.Format.
            For Each selectedParticipant In panData.particpants

                nRow = _grdData.Rows.Add
                strMessage = selectedParticipant.FirstName + " " + selectedParticipant.LastName + ". " + participantMessage
                _grdData.Rows(nRow).Cells("ParticipantMessage").Value = String.Format(strMessage, selectedParticipant.CED.LocalDateTime.ToShortDateString)

            Next
        End If

        'Family Food Benefits line 1
        sysParamResultLine1 = _sysParamService.GetSystemParameter("EBT.FamilyFoodBenefitsMessageLine1")

        ' Each of the three lines becomes its own Message row only when the parameter exists and
        ' has non-blank text, so a missing line leaves no blank row.
        If sysParamResultLine1 IsNot Nothing Then

            If Not String.IsNullOrWhiteSpace(sysParamResultLine1.CharacterValue) Then
                nRow = _grdData.Rows.Add
                _grdData.Rows(nRow).Cells("Message").Value = sysParamResultLine1.CharacterValue
            End If

        End If

        'Family Food Benefits line 2
        sysParamResultLine2 = _sysParamService.GetSystemParameter("EBT.FamilyFoodBenefitsMessageLine2")
        If sysParamResultLine2 IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(sysParamResultLine2.CharacterValue) Then
                nRow = _grdData.Rows.Add
                _grdData.Rows(nRow).Cells("Message").Value = sysParamResultLine2.CharacterValue
            End If
        End If


        'Family Food Benefits line 3
        sysParamResultLine3 = _sysParamService.GetSystemParameter("EBT.FamilyFoodBenefitsMessageLine3")
        If sysParamResultLine3 IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(sysParamResultLine3.CharacterValue) Then
                nRow = _grdData.Rows.Add
                _grdData.Rows(nRow).Cells("Message").Value = sysParamResultLine3.CharacterValue
            End If
        End If

    End Sub


    Private Sub GetUIOutputImages()
        Try
            Dim uiOutputImageService As TALMEBEX.UIOutputImageController.Interface.Services.IUIOutputImageService = Me.WorkItem.Services.Get(Of TALMEBEX.UIOutputImageController.Interface.Services.IUIOutputImageService)(True)
            Dim uiOutputImages As ClientList(Of cUIOutputImage)

            uiOutputImages = uiOutputImageService.GetUIOutputImages
            Dim searchValues = New Hashtable()

            ' The CLNS image becomes the header and the BRST image the footer. The same search
            ' table is cleared and reused for the second lookup.
            searchValues.Add("ImageTypeCd", "CLNS")
            _headerImage = uiOutputImages.FindFirstInTheList(searchValues)

            searchValues.Clear()

            searchValues.Add("ImageTypeCd", "BRST")
            _footerImage = uiOutputImages.FindFirstInTheList(searchValues)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the stored bytes into a new Image on every read, or returns Nothing when no footer
    ''' image was found. The MemoryStream is left open because Image.FromStream needs its stream for
    ''' the life of the image.
    ''' </summary>
    Public ReadOnly Property FooterImage As System.Drawing.Image
        Get
            If _footerImage IsNot Nothing Then
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(_footerImage.OutputImage))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Works like FooterImage, for the header image.
    ''' </summary>
    Public ReadOnly Property HeaderImage As System.Drawing.Image
        Get
            If _headerImage IsNot Nothing Then
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(_headerImage.OutputImage))
            Else
                Return Nothing
            End If
        End Get
    End Property


    Private Sub PrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles _printDocument.BeginPrint
        _nRowPos = 0
        _iCurrentPage = 1

        ' Page total is rows divided by rows per page, rounded up: 45 rows at 20 per page gives 3.
        ' The grid's last row is its empty new row, which is not printed.
        ' _nRowsPerPage must be positive, or the conversion overflows.
        _totalNoOfPages = Convert.ToInt32(Math.Ceiling(Convert.ToDouble(_grdData.Rows.Count() - 1) / _nRowsPerPage))

        ' With no data rows (no benefits and no messages), the count is 0, so it is raised to 1
        ' and the header and footer still print on one page.
        If _totalNoOfPages = 0 Then
            _totalNoOfPages = 1
        End If
        ' Portrait, as QueryPageSettings sets each page; Mono sizes every page from these
        ' settings.
        _printDocument.DefaultPageSettings.Landscape = False
    End Sub
    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles _printDocument.PrintPage

        ' Mono's printer graphics take the hundredths of an inch below as points, clip text
        ' boxes in other units and keep their transform from page to page: points scaled to
        ' hundredths of an inch place and clip everything as on Windows.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            e.Graphics.PageUnit = GraphicsUnit.Point
            e.Graphics.Transform = New Drawing2D.Matrix(0.72F, 0, 0, 0.72F, 0, 0)
        End If

        Dim LinePen As New Pen(Color.White, 1I)

        'Draw a line between Approved and denied section
        e.Graphics.DrawLine(LinePen, 117, 50, 117, 759)
        LinePen.Dispose()

        'draw the text
        Dim text As String = "Grid"
        Dim font As New Font("Arial", 10, FontStyle.Bold)

        Dim textSize As SizeF = e.Graphics.MeasureString(text, font)
        font.Dispose()

        Dim nTop As Short = e.MarginBounds.Top + textSize.Height + 15

        ' Counts rows drawn on this page, up to _nRowsPerPage. _nRowPos carries on across pages.
        Dim nRowsCounter As Long = 0

        'Drawing dates and company name
        DrawHeader(e, _date)

        'Dispalying page numbers
        DrawFooter(e, _iCurrentPage)

        ' Each column starts where the previous one ends: Month 2 to 202, category 202 to 502,
        ' quantity 502 to 612 and unit 612 to 752.
        Dim nMonthLeft As Short = 2
        Dim nCategoryLeft As Short = 202
        Dim nQuantityLeft As Short = 502
        Dim nUomLeft As Short = 612

        Dim nMonthWidth As Short = 200
        Dim nCategoryWidth As Short = 300
        Dim nQuantityWidth As Short = 110
        Dim nUomWidth As Short = 140


        'Print the column headers
        If blnNoMoreColumnHeaders = False Then

            'Write the Grid headers
            Dim itmColumn As DataGridViewColumn

            ' Only the Month, amount and food columns get headers. UOM has empty header text and
            ' is not drawn.
            For Each itmColumn In _grdData.Columns
                Select Case itmColumn.Name
                    Case "Month"
                        DrawHeaderText(nMonthLeft, nMonthWidth, itmColumn.HeaderText, e, StringAlignment.Center)

                    Case "DisplayQuantity"
                        DrawHeaderText(nQuantityLeft, nQuantityWidth, itmColumn.HeaderText, e, StringAlignment.Far)

                    Case "DisplayCategory"
                        DrawHeaderText(nCategoryLeft, nCategoryWidth, itmColumn.HeaderText, e, StringAlignment.Near)

                End Select
            Next

        End If

        ' Body rows start below the header row at Top + 165. Each row moves down 20 before
        ' drawing, so the first row lands at Top + 195 and the next at Top + 215.
        nTop = e.MarginBounds.Top + 175

        ' Reset on every page, so the first food row on each page repeats its month range. Later
        ' rows of the same period leave the month blank.
        Dim strMonth As String = String.Empty
        Dim blnShowMonthText As Boolean = False

        ' Stops at the page quota, or before the grid's final empty new row.
        Do While nRowsCounter < _nRowsPerPage And _nRowPos < (_grdData.Rows.Count() - 1)

            nTop = nTop + 20

            Dim itmRow As DataGridViewRow
            itmRow = _grdData.Rows(_nRowPos)
            Dim itmCell As DataGridViewCell

            If itmRow.Cells("Month").Value <> strMonth Then
                strMonth = itmRow.Cells("Month").Value
                blnShowMonthText = True
            Else
                blnShowMonthText = False
            End If

            For Each itmCell In itmRow.Cells

                Dim itmColumn As DataGridViewColumn
                itmColumn = itmCell.OwningColumn

                ' A row with a Month value is a food row. Message rows leave Month empty.
                If itmRow.Cells("Month").Value IsNot Nothing Then

                    If blnShowMonthText = True AndAlso itmColumn.Name = "Month" Then
                        DrawBodyText(nMonthLeft, nMonthWidth, nTop, itmCell.Value.ToString(), e, StringAlignment.Center)
                    End If
                    If itmColumn.Name = "DisplayCategory" Then
                        DrawBodyText(nCategoryLeft, nCategoryWidth, nTop, itmCell.Value, e, StringAlignment.Near)
                    End If
                    If itmColumn.Name = "DisplayQuantity" Then
                        DrawBodyText(nQuantityLeft, nQuantityWidth, nTop, itmCell.Value, e, StringAlignment.Center)
                    End If

                    If itmColumn.Name = "UOM" Then
                        DrawBodyText(nUomLeft, nUomWidth, nTop, itmCell.Value, e, StringAlignment.Near)
                    End If
                Else
                    ' ParticipantMessage is checked before Message. Either kind stops column
                    ' headers on the following pages, though the current page has already drawn
                    ' them.
                    If Not String.IsNullOrEmpty(itmRow.Cells("ParticipantMessage").Value) Then

                        blnNoMoreColumnHeaders = True


                        If itmColumn.Name = "ParticipantMessage" AndAlso itmCell.Value IsNot Nothing Then

                            ' Message rows span most of the page width from x = 50 instead of
                            ' using the food columns.
                            DrawBodyText(50, 1000, nTop, itmCell.Value, e, StringAlignment.Near)

                        End If

                    ElseIf Not String.IsNullOrEmpty(itmRow.Cells("Message").Value) Then

                        blnNoMoreColumnHeaders = True

                        If itmColumn.Name = "Message" AndAlso itmCell.Value IsNot Nothing Then

                            DrawBodyText(50, 1000, nTop, itmCell.Value, e, StringAlignment.Near)

                        End If

                    End If
                End If


            Next

            _nRowPos += 1 ' go to next row
            nRowsCounter += 1

        Loop


        ' Whether more pages follow depends on the count from BeginPrint, not on the rows left.
        ' With 45 rows at 20 per page, pages 1 to 3 print; after page 3 the counter reaches 4 and
        ' printing stops.
        _iCurrentPage += 1

        If (_iCurrentPage <= _totalNoOfPages) Then
            e.HasMorePages = True
        Else
            e.HasMorePages = False

        End If

    End Sub

    Private Sub DrawHeaderText(ByVal nStart As Integer, ByVal nWidth As Short, ByVal HeaderName As String, _
                               ByVal e As System.Drawing.Printing.PrintPageEventArgs, _
                               Optional ByVal alignment As StringAlignment = StringAlignment.Center)

        Dim nHeight As Short = 20

        ' The header row sits at a fixed height, MarginBounds.Top + 165, just above the first body
        ' row.
        Dim nTop As Short = e.MarginBounds.Top + 165

        Dim fntHeader As New Font("Arial", 7, FontStyle.Bold)
        Dim brsHeader As New SolidBrush(Color.Black)

        Dim rect As New RectangleF(nStart, nTop, nWidth, nHeight)
        Dim stringFormat As New StringFormat()
        stringFormat.Alignment = alignment


        ' The name is aligned within its column box. The font, brush and format are disposed after
        ' each call.
        e.Graphics.DrawString(HeaderName.Trim(), fntHeader, brsHeader, rect, stringFormat)
        fntHeader.Dispose()
        brsHeader.Dispose()
        stringFormat.Dispose()

    End Sub

    Private Sub DrawBodyText(ByVal nStart As Integer, ByVal nWidth As Short, ByVal nTop As Short, ByVal CellValue As String, _
                             ByVal e As System.Drawing.Printing.PrintPageEventArgs, _
                             Optional ByVal alignment As StringAlignment = StringAlignment.Center)


        Dim nHeight As Short = 20
        Dim FntBody As New Font("Arial", 7)
        Dim brsBody As New SolidBrush(Color.Black)
        Dim rect As New RectangleF(nStart, nTop, nWidth, nHeight)
        Dim stringFormat As New StringFormat()
        stringFormat.Alignment = alignment

        ' Cell values reach this String parameter by implicit conversion. Nothing, as on a food
        ' row whose lookup found no name, becomes empty text so that Trim does not fail.
        If CellValue Is Nothing Then
            CellValue = String.Empty
        End If

        ' Drawn inside a box 20 units high, the same as the row step, at the given column's left
        ' edge and width.
        e.Graphics.DrawString(CellValue.Trim(), FntBody, brsBody, rect, stringFormat)
        FntBody.Dispose()
        brsBody.Dispose()
        stringFormat.Dispose()


    End Sub


End Class
