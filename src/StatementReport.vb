' Builds a right-to-left FlowDocument financial statement from a StatementDto. Create sets the
' document's font, size and padding from application resources, then appends sections in a fixed
' order: header, member details, ledger table, balance, optional footer text and signature block.
' Each section except the footer builds its own table through ReportBuilder, so the order of calls
' in Create is the order on the page.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public NotInheritable Class StatementReport

    Private Sub New()
    End Sub

    Public Shared Function Create(data As StatementDto) As FlowDocument

        ' FindResource throws when a key is missing, so the Font.Default and Font.Size resources
        ' must exist before any report is created; an infinite ColumnWidth keeps the content in a
        ' single column.
        Dim doc As New FlowDocument With {
            .FlowDirection = FlowDirection.RightToLeft,
            .FontFamily = CType(Application.Current.FindResource("Font.Default"), FontFamily),
            .FontSize = CType(Application.Current.FindResource("Font.Size.Normal"), Double),
            .ColumnGap = 0,
            .ColumnWidth = Double.PositiveInfinity,
            .PagePadding = New Thickness(40)
        }

        AddHeader(doc, data)
        AddMemberInfo(doc, data)
        AddLedgerTable(doc, data.Ledger)
        AddTotal(doc, data)
        AddFooterMessage(doc, data.FooterMessage)
        AddSignature(doc)
        Return doc

    End Function

#Region "Sections"
    Private Shared Sub AddHeader(doc As FlowDocument, data As StatementDto)

        Dim table = ReportBuilder.CreateTable(doc)

        ' Star widths are relative, so 20/60/20 gives each outer column a fifth and the title
        ' column three fifths.
        ReportBuilder.AddColumn(table, 20, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 60, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 20, GridUnitType.Star)

        Dim row1 = ReportBuilder.AddRow(table)
        ' The empty first cell keeps the title in the centre column, and the number and date sit
        ' in the third.
        ReportBuilder.AddCell(row1, "", Nothing)
        ReportBuilder.AddCell(row1, data.UnionTitle, New CellStyle() With {
            .TextAlignment = TextAlignment.Center
        })
        ReportBuilder.AddCell(row1, "شماره : " & data.StatementNo, New CellStyle() With {
            .FontSize = CType(Application.Current.FindResource("Font.Size.Small"), Double)
        })


        Dim row2 = ReportBuilder.AddRow(table)
        ReportBuilder.AddCell(row2, "", Nothing)
        ReportBuilder.AddCell(row2, "صورتحساب مالی", New CellStyle() With {
            .TextAlignment = TextAlignment.Center,
            .FontSize = CType(Application.Current.FindResource("Font.Size.XLarge"), Double)
        })
        ReportBuilder.AddCell(row2, "تاریخ : " & data.StatementDate, New CellStyle() With {
            .FontSize = CType(Application.Current.FindResource("Font.Size.Small"), Double)
        })

    End Sub

    Private Shared Sub AddMemberInfo(doc As FlowDocument, data As StatementDto)

        Dim table = ReportBuilder.CreateTable(doc)

        ReportBuilder.AddColumn(table, 20, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 60, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 20, GridUnitType.Star)


        ' This row gets no cells and serves as a blank spacer between the header and the member
        ' details.
        ReportBuilder.AddRow(table)

        Dim memberInfoRow As TableRow = ReportBuilder.AddRow(table)

        ' A ColumnSpan of 2 makes the name fill the first two columns so the phone lands in the
        ' third; the address row below spans the same two columns and leaves the third empty.
        ReportBuilder.AddCell(memberInfoRow, "نام و نام خانوادگی : " & data.FullName, New CellStyle With {
                .ColumnSpan = 2
            })
        ReportBuilder.AddCell(memberInfoRow, "تلفن : " & data.Mobile, Nothing)


        Dim unitInfoRow = ReportBuilder.AddRow(table)

        ReportBuilder.AddCell(unitInfoRow, "آدرس واحد صنفی : " & data.WorkAddress & " پلاک " & data.WorkAddressNo, New CellStyle With {
            .ColumnSpan = 2
        })

    End Sub

    Private Shared Sub AddLedgerTable(doc As FlowDocument, ledger As IEnumerable(Of LedgerListDto))

        Dim table = ReportBuilder.CreateTable(doc)

        ' The widths add up to 100, so each value is a percentage share: row number, date,
        ' description, debit, credit.
        ReportBuilder.AddColumn(table, 8, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 15, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 44, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 16, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 17, GridUnitType.Star)

        Dim headerRow = ReportBuilder.AddRow(table)
        headerRow.Background = Brushes.Gainsboro

        ' Each header cell draws its left, top and bottom edges, and only the final one adds a
        ' right edge, so neighbouring cells share a single line instead of doubling it.
        ReportBuilder.AddCell(headerRow, "ردیف", New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1, 1, 0, 1)})
        ReportBuilder.AddCell(headerRow, "تاریخ", New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1, 1, 0, 1)})
        ReportBuilder.AddCell(headerRow, "شرح", New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1, 1, 0, 1)})
        ReportBuilder.AddCell(headerRow, "بدهکار", New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1, 1, 0, 1)})
        ReportBuilder.AddCell(headerRow, "بستانکار", New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = New Thickness(1, 1, 1, 1)})


        ' Reversing and then keeping the last ten leaves the first ten ledger entries in reverse
        ' order: with fifteen entries e1 to e15, the reversed list is e15 to e1, and skipping five
        ' yields e10 down to e1.
        Dim list As List(Of LedgerListDto) = ledger.Reverse().ToList()
        If list.Count > 10 Then
            list = list.Skip(list.Count - 10).ToList()
        End If

        Dim i As Integer = 1
        For Each item As LedgerListDto In list
            ' isLast gives the final row a bottom edge to close the table; other data rows draw no
            ' top or bottom line.
            Dim isLast As Boolean = (i = list.Count)

            Dim row = ReportBuilder.AddRow(table)
            ' Even-numbered rows get a light background for alternate shading.
            If i Mod 2 = 0 Then
                row.Background = Brushes.WhiteSmoke
            End If

            ReportBuilder.AddCell(row, i.ToString(),
                              New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black,
                                             .BorderThickness = If(isLast, New Thickness(1, 0, 0, 1), New Thickness(1, 0, 0, 0))})
            ReportBuilder.AddCell(row, item.EntryDate,
                                  New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black,
                                                 .BorderThickness = If(isLast, New Thickness(1, 0, 0, 1), New Thickness(1, 0, 0, 0))})
            ReportBuilder.AddCell(row, item.Description,
                                  New CellStyle _
        With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black, .BorderThickness = If(isLast, New Thickness(1, 0, 0, 1), New Thickness(1, 0, 0, 0))})
            ' A missing debit or credit prints as 0; N0 adds group separators and no decimals,
            ' following the current culture.
            ReportBuilder.AddCell(row, item.Debit.GetValueOrDefault().ToString("N0"),
                                  New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black,
                                                 .BorderThickness = If(isLast, New Thickness(1, 0, 0, 1), New Thickness(1, 0, 0, 0))})
            ReportBuilder.AddCell(row, item.Credit.GetValueOrDefault().ToString("N0"),
                                  New CellStyle With {.TextAlignment = TextAlignment.Center, .BorderBrush = Brushes.Black,
                                                 .BorderThickness = If(isLast, New Thickness(1, 0, 1, 1), New Thickness(1, 0, 1, 0))})

            i += 1
        Next
    End Sub

    Private Shared Sub AddTotal(doc As FlowDocument, data As StatementDto)

        Dim table = ReportBuilder.CreateTable(doc)
        ' The top margin separates the balance line from the ledger table above.
        table.Table.Margin = New Thickness(0, 5, 0, 0)
        ReportBuilder.AddColumn(table, 100, GridUnitType.Star)


        Dim row = ReportBuilder.AddRow(table)
        ReportBuilder.AddCell(row, "مانده قابل پرداخت : " & data.DebtBalance.GetValueOrDefault().ToString("N0"),
                              New CellStyle With {.FontSize = CType(Application.Current.FindResource("Font.Size.XLarge"), Double)})

    End Sub

    Private Shared Sub AddFooterMessage(doc As FlowDocument, message As String)

        ' A null or empty message adds nothing, so no blank paragraph appears before the
        ' signature.
        If String.IsNullOrEmpty(message) Then
            Return
        End If

        Dim p As New Paragraph
        p.Margin = New Thickness(0, 20, 0, 0)
        p.TextAlignment = TextAlignment.Justify
        p.LineHeight = 22
        p.Inlines.Add(New Run(message))
        doc.Blocks.Add(p)

    End Sub

#End Region

    ''' <summary>
    ''' A 70/30 split with an empty first cell places the stamp-and-signature caption in the
    ''' narrower last column.
    ''' </summary>
    Private Shared Sub AddSignature(doc As FlowDocument)

        Dim table = ReportBuilder.CreateTable(doc)

        ReportBuilder.AddColumn(table, 70, GridUnitType.Star)
        ReportBuilder.AddColumn(table, 30, GridUnitType.Star)

        Dim row = ReportBuilder.AddRow(table)

        ReportBuilder.AddCell(row, "", Nothing)

        ReportBuilder.AddCell(row, "مهر و امضاء",
                          New CellStyle() With {
                              .TextAlignment = TextAlignment.Center
                          })


    End Sub

End Class
