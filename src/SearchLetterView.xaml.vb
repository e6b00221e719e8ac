' Provides a letter search screen with two ways to query: free-text search, and a filter built
' from several fields. Each query runs a CoreData call on a thread-pool thread and posts the
' result back to the UI thread. There, the shared runNo counter drops any result that a newer
' query has overtaken. The latest accepted result is kept in list, which the results box shows and
' the Excel export reads. Opening a result hands its id to ShellView. The date boxes accept only
' digits and are reformatted as YYYY/MM/DD while typing.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class SearchLetterView

    ''' <summary>
    ''' Holds the last result accepted by Search or btnFilter_Click. It is Nothing until a query
    ''' completes and may be empty. btnExcel_Click exports from it.
    ''' </summary>
    Private list As IEnumerable(Of LetterDto)
    ' Each search or filter takes the next number; a result whose number is no longer the newest is dropped.
    Private runNo As Integer
    Public Sub New(Optional LetterId As Integer? = Nothing)
        ' This call is required by the designer.
        InitializeComponent()

        ' The letter type combo is filled once here, so btnFilter_Click can read SelectedValue and
        ' btnFilterOff_Click can clear it.
        cmbLetterType.ItemsSource = ComboSources.GetLetterType()

    End Sub


#Region "EventHandler"
    Private Sub SearchLetterView_Loaded(sender As Object, e As RoutedEventArgs)
        ' Focus is queued at Input priority rather than set directly, so it runs after the pending
        ' loading work in the dispatcher queue.
        Me.Dispatcher.BeginInvoke(Sub()
                                      txtSearch.Focus()
                                  End Sub, Windows.Threading.DispatcherPriority.Input)
    End Sub

    Private Sub txtSearch_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSearch.GotFocus
        Try
            ' Switches the keyboard input language to Persian (Iran) whenever the box gains focus.
            ' Any exception is swallowed, so focusing still works when the switch fails.
            Input.InputLanguageManager.Current.CurrentInputLanguage = New Globalization.CultureInfo("fa-IR")
        Catch
        End Try
    End Sub


    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        Search()
    End Sub


    Private Sub txtSearch_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles txtSearch.KeyDown
        If e.Key = Key.Enter Then
            Search()
        End If
    End Sub

    Private Sub lstResults_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstResults.MouseDoubleClick
        OpenSelectedItem()
    End Sub

    Private Sub lstResults_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles lstResults.KeyDown
        If e.Key = Key.Enter Then
            OpenSelectedItem()
        End If
    End Sub


#End Region

#Region "Function"

#Region "Search"
    ''' <summary>
    ''' Clears the visible results, takes a new run number and queries on the thread pool. Only the
    ''' UI-thread callback whose run number is still current updates the list.
    ''' </summary>
    Private Sub Search()
        Dim text As String = txtSearch.Text.Trim()
        txtCount.Text = ""

        ' Old results are removed at once, so they are not shown while the new query is in flight.
        lstResults.ItemsSource = Nothing
        runNo += 1
        ' A local copy is captured because runNo keeps changing while this query runs.
        Dim run As Integer = runNo
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    ' This runs off the UI thread, which is why the search text was read from
                    ' txtSearch beforehand.
                    Dim found = CoreData.SearchLetters(text)
                    Dispatcher.BeginInvoke(Sub()
                                               ' Example: two quick searches take runs 3 and 4. If
                                               ' run 3 finishes after run 4, then 3 <> 4 and its
                                               ' result is discarded.
                                               If run <> runNo Then Return
                                               list = found
                                               lstResults.ItemsSource = list
                                               ' Both Nothing and an empty sequence fall to the
                                               ' Else branch and show the empty message instead of
                                               ' the list.
                                               If list IsNot Nothing AndAlso list.Count > 0 Then
                                                   txtEmpty.Visibility = Visibility.Collapsed
                                                   lstResults.Visibility = Visibility.Visible
                                                   ' Selecting the first row and focusing the list lets
                                                   ' Enter open it right away through
                                                   ' lstResults_KeyDown.
                                                   lstResults.SelectedIndex = 0
                                                   lstResults.Focus()

                                               Else
                                                   lstResults.ItemsSource = Nothing
                                                   lstResults.Visibility = Visibility.Collapsed
                                                   txtEmpty.Visibility = Visibility.Visible

                                               End If
                                           End Sub)
                Catch ex As Exception
                    ' The error dialog is shown through the dispatcher because this catch runs on
                    ' the pool thread.
                    Dispatcher.BeginInvoke(Sub()
                                               MessageBox.Show("دریافت نتیجه جستجو با خطا مواجه شد" & vbNewLine & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                           End Sub)
                End Try
            End Sub)

    End Sub
#End Region

#Region "Filter Search"
    Private Sub btnFilter_Click(sender As Object, e As RoutedEventArgs) Handles btnFilter.Click
        ' All control values are copied into the request on the UI thread, because the pool thread
        ' below must not read controls.
        Dim req As New FilterLettersRequestDto()
        ' No selected type sends Nothing, so the type is left unset in the request.
        If cmbLetterType.SelectedValue IsNot Nothing Then
            req.letterType = cmbLetterType.SelectedValue.ToString()
        Else
            req.letterType = Nothing
        End If


        req.Correspondent = txtCorrespondent.Text
        req.Subject = txtSubject.Text
        req.Content = txtContent.Text
        ' The date text is sent as the TextChanged handler left it, digits grouped with slashes,
        ' or an empty string.
        req.FromDate = txtFromDate.Text
        req.ToDate = txtToDate.Text

        ' This shares runNo with Search, so whichever query was started last wins regardless of
        ' its kind.
        runNo += 1
        Dim run As Integer = runNo
        ThreadPool.QueueUserWorkItem(
            Sub()
                Try
                    Dim found = CoreData.FilterLetters(req)
                    Dispatcher.BeginInvoke(Sub()
                                               If run <> runNo Then Return
                                               list = found
                                               lstResults.ItemsSource = list
                                               If list IsNot Nothing AndAlso list.Count > 0 Then
                                                   txtEmpty.Visibility = Visibility.Collapsed
                                                   lstResults.Visibility = Visibility.Visible
                                                   lstResults.SelectedIndex = 0
                                                   lstResults.Focus()
                                                   ' The total is shown for filter results; Search only
                                                   ' clears it.
                                                   txtCount.Text = "مجموع : " & list.Count.ToString
                                               Else
                                                   lstResults.ItemsSource = Nothing
                                                   lstResults.Visibility = Visibility.Collapsed
                                                   txtEmpty.Visibility = Visibility.Visible
                                                   txtCount.Text = "مجموع : "
                                               End If
                                           End Sub)
                Catch ex As Exception
                    Dispatcher.BeginInvoke(Sub()
                                               MessageBox.Show("دریافت نتیجه جستجو با خطا مواجه شد" & vbNewLine & ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
                                           End Sub)
                End Try
            End Sub)
    End Sub
    Private Sub btnFilterOff_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterOff.Click
        ' Only the filter inputs are reset. The current results and list stay until the next
        ' query.
        cmbLetterType.SelectedItem = Nothing
        txtFromDate.Text = ""
        txtToDate.Text = ""
        txtCorrespondent.Text = ""
        txtSubject.Text = ""
        txtContent.Text = ""
    End Sub
#End Region

#Region "OpenLetter"

    Private Sub OpenSelectedItem()
        Try
            ' Nothing selected means nothing to open.
            If lstResults.SelectedItem Is Nothing Then Return
            Dim item = CType(lstResults.SelectedItem, LetterDto)
            ' LetterId is nullable, and a row without an id is ignored.
            If item.LetterId Is Nothing Then
                Exit Sub
            End If
            Dim id As Integer = item.LetterId
            ' Example: id 42 gives the title "نامه:42" and the key "Letter_42". The lambda builds
            ' the LetterView only when it is invoked.
            ShellView.RequestOpenTab("نامه:" & id.ToString(), Function() New LetterView(id), "Letter_" & id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' The first character of each text composition is checked, and any non-digit is cancelled.
    ''' TextChanged also strips non-digits, so anything that gets in another way is removed there.
    ''' </summary>
    Private Sub txtFromDate_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs) Handles txtFromDate.PreviewTextInput, txtToDate.PreviewTextInput
        ' Fonction de validation pour restreindre la saisie aux chiffres
        If Not System.Char.IsDigit(e.Text, 0) Then
            ' Annuler l'entrée de tout caractère non chiffre
            e.Handled = True

        End If
    End Sub

    Private Sub txtFromDate_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtFromDate.TextChanged, txtToDate.TextChanged
        ' Setting textBox.Text below raises this handler again. On that pass the text already
        ' matches formattedText, so the update is skipped and the recursion stops.
        Dim textBox As System.Windows.Controls.TextBox = CType(sender, TextBox)
        ' The caret is counted in digits, so slashes already in the box are not counted twice.
        Dim caretPosition As Integer = textBox.Text.Substring(0, textBox.SelectionStart).Count(AddressOf Char.IsDigit)
        ' Retirer tous les caractères non numériques du texte saisi dans le textbox pour getter une string ou il y'a que des chiffres
        Dim cleanText As String = ""
        ' Only digits are kept. Slashes, whether typed earlier or inserted by this handler, are
        ' rebuilt from scratch each time.
        For Each c As Char In textBox.Text
            If Char.IsDigit(c) Then
                cleanText &= c
            End If
        Next

        ' Limiter la longueur du texte à 8 chiffres (YYYY/MM/DD)
        If cleanText.Length > 8 Then
            cleanText = cleanText.Substring(0, 8)
        End If

        ' Formater le texte avec "/" pour former la date
        Dim formattedText As String = ""
        ' Example: the digits 1402051 (7 of them) become 1402/05/1. Four or fewer digits get no
        ' slash.
        Select Case cleanText.Length
            Case 0 To 4
                formattedText = cleanText
            Case 5 To 6
                formattedText = cleanText.Substring(0, 4) + "/" + cleanText.Substring(4)
            Case 7 To 8
                formattedText = cleanText.Substring(0, 4) + "/" + cleanText.Substring(4, 2) + "/" + cleanText.Substring(6)
        End Select

        ' Mettre à jour le texte du textbox si nécessaire
        If formattedText <> textBox.Text Then

            ' Déterminer la position exacte pour placer le pointeur correctement
            Dim caretAdjustment As Integer = 0
            ' Each slash before the caret shifts it one place. Example: a caret after the 5th
            ' digit gets +1 and lands at index 6, right after 1402/0.
            If caretPosition <= 4 Then
                caretAdjustment = 0 ' Pas d'ajustement si le caractère est dans la première partie (YYYY)
            ElseIf caretPosition <= 6 Then
                caretAdjustment = 1 ' Ajustement pour la séparation (/)
            Else
                caretAdjustment = 2 ' Ajustement pour la séparation (/) et (/)
            End If

            ' Mettre à jour le texte du textbox
            textBox.Text = formattedText

            ' Restaurer la position du curseur, avec un ajustement éventuel
            textBox.SelectionStart = caretPosition + caretAdjustment

            ' Si le caretPosition tombe sur un "/", avancez le curseur d'un caractère
            If textBox.SelectionStart < textBox.Text.Length AndAlso textBox.Text(textBox.SelectionStart) = "/" Then
                ' Example: a caret after the 4th digit sits at index 4, just before the slash, and
                ' is moved to 5 so the next digit goes after it.
                textBox.SelectionStart += 1
            End If


        End If
    End Sub

    Private Sub btnExcel_Click(sender As Object, e As RoutedEventArgs) Handles btnExcel.Click
        ' The warning covers both an empty result and no query having run yet.
        If list Is Nothing OrElse Not list.Any() Then
            MessageBox.Show("داده ای برای ارسال به اکسل وجود ندارد و یا فیلتری اعمال نشده است", "توجه", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' The thread culture is saved so Finally can restore it after it is switched below, even
        ' if Excel fails.
        Dim currentCulture = Thread.CurrentThread.CurrentCulture
        Try
            ' Null entries are dropped. If every entry is null, the export stops silently at the
            ' next line.
            Dim letters = list.Where(Function(x) x IsNot Nothing).ToList()

            If letters.Count = 0 Then Exit Sub

            Dim ignoreList As New List(Of String)
            ignoreList.Add("LetterType")
            ignoreList.Add("UserName")
            ignoreList.Add("Template")
            ignoreList.Add("PicName")

            ' Columns follow the order returned by GetProperties, minus the four property names
            ' listed above.
            Dim properties = GetType(LetterDto).GetProperties().Where(Function(p) Not ignoreList.Contains(p.Name)).ToArray()
            Dim letterCount = letters.Count
            Dim PropInfoCount = properties.Length

            ' VB array bounds are upper limits, so this holds letterCount + 1 rows and PropInfoCount
            ' columns. Row 0 is the header, and rows 1..letterCount are letters. Example: 3 letters
            ' and 5 columns give a 4 x 5 array, matching the range A1:E4.
            Dim datavalues(letterCount, PropInfoCount - 1) As Object

            Dim propName As String
            Dim attr As DisplayNameFaAttribute
            For i As Integer = 0 To PropInfoCount - 1
                Dim propInfo As PropertyInfo = properties(i)
                propName = propInfo.Name
                attr = Attribute.GetCustomAttribute(propInfo, GetType(DisplayNameFaAttribute))
                ' The header is the DisplayNameFaAttribute name when it is present and non-empty,
                ' otherwise the property name.
                If attr IsNot Nothing AndAlso Not String.IsNullOrEmpty(attr.Name) Then
                    propName = attr.Name
                End If
                datavalues(0, i) = propName
            Next

            Dim obj As Object
            For i As Integer = 0 To letterCount - 1
                For Index = 0 To PropInfoCount - 1
                    obj = properties(Index).GetValue(letters(i), Nothing)
                    ' Every cell is stored as a string, and Nothing becomes an empty string.
                    datavalues(i + 1, Index) = If(obj IsNot Nothing, obj.ToString(), "")
                Next
            Next

            ' The culture is set before any Excel call, so the whole automation session runs under
            ' en-US.
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")

            ' Excel is started by its COM ProgID and driven late-bound, so member names are
            ' resolved only at run time.
            Dim objApp = CreateObject("Excel.Application")

            Dim objBook = objApp.Workbooks.Add()
            Dim objSheet = objBook.Worksheets(1)
            objSheet.DisplayRightToLeft = True

            Dim startRange = objSheet.Range("A1")
            ' Cells is one-based, so this corner covers the header row plus one row per letter.
            Dim endRange = objSheet.Cells(letterCount + 1, PropInfoCount)
            Dim targetRange = objSheet.Range(startRange, endRange)

            ' The range is set to text format before the values are written, so Excel keeps each
            ' string as written instead of converting it.
            targetRange.NumberFormat = "@"
            ' The whole 2D array is written in one assignment rather than cell by cell.
            targetRange.Value2 = datavalues
            Try
                ' A failure to set row height is only logged, and the export continues.
                targetRange.RowHeight = 20
            Catch ex As Exception
                Logger.Log("Excel RowHeight Error : ", ex)
            End Try
            objSheet.Columns.AutoFit()

            ' Excel is shown only once the sheet is filled, and it is left open for the user.
            objApp.Visible = True

        Catch ex As Exception
            Logger.Log("Case List Export Excel Error : ", ex)
            MessageBox.Show("ارسال لیست به اکسل با خطا مواجه شد", "خطا", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Thread.CurrentThread.CurrentCulture = currentCulture

        End Try

    End Sub
End Class
