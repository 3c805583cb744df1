' Builds and prints a multi-page ECG report as a WPF FixedDocument. imprimir hands print_study and
' print_collect_garbage to printer.showPrintDialog. print_study builds each page through new_page,
' which stamps a header and footer, and then fills the page with blocks. Each block takes the
' remaining draw area ByRef, places itself at its top and shrinks it; a block that does not fit
' returns False, and print_study opens a new page and calls it once more. The document stays in a
' module field so the next print, or the cleanup callback, can empty its pages, after which a
' cancellable task returns the status to idle about ten seconds later.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Printing
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Xps
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports ecg

''' <summary>
''' Module-level state is shared by every print: printer from printer_init, the FixedDocument built
''' by print_study and emptied by print_collect_garbage, and the token source that lets a new print
''' cancel the pending return to idle.
''' </summary>
Public Module module_printer
    ''' <summary>
    ''' Stays Nothing until printer_init runs; imprimir and intialize_printer dereference it without
    ''' a check.
    ''' </summary>
    Public printer As printer_uc.printer
    ''' <summary>
    ''' Holds the last built report between print_study and print_collect_garbage, so the cleanup
    ''' callback can reach the pages after print_study has already returned its paginator.
    ''' </summary>
    Private FixedDocument As FixedDocument
    ''' <summary>
    ''' Replaced on each finishing cleanup; imprimir cancels whichever one is current, so a status
    ''' timer from an earlier print cannot overwrite the status of a new one.
    ''' </summary>
    Private goto_printer_idle_cancel As CancellationTokenSource
    ''' <summary>
    ''' Assigned to every printed channel by printer_calc_presentacion, so all channels share this
    ''' one gray brush instance.
    ''' </summary>
    Private printer_draw_mv_brush As Brush = New SolidColorBrush(Color.FromRgb(100, 100, 100))
    Private printer_draw_signal_color_first As System.Drawing.Color = System.Drawing.Color.Black
    ''' <summary>
    ''' Black at alpha 128, that is half-transparent, kept beside the opaque first color.
    ''' </summary>
    Private printer_draw_signal_color_last As System.Drawing.Color = System.Drawing.Color.FromArgb(128, System.Drawing.Color.Black)
    Private printer_brush_text As Object = Brushes.Black
    Private printer_backbrush_text As Object = New SolidColorBrush(Color.FromRgb(208, 208, 208))
    Private printer_measurements_brush_text As Object = Brushes.Black
    Private printer_measurements_backbrush_text As Object = New SolidColorBrush(Color.FromRgb(208, 208, 208))
    Private printer_measurements_pen_text As Object = New Pen(Brushes.Black, 1)
    ''' <summary>
    ''' WPF dash and gap lengths are multiples of the pen thickness, so with thickness 4 the {2, 4}
    ''' pattern gives 8-unit dashes and 16-unit gaps, and the offset of 4 shifts where the pattern
    ''' starts. print_study_measurements hands this one pen to every channel.
    ''' </summary>
    Private printer_measurements_lines_pen As Object = New Pen(New SolidColorBrush(Color.FromArgb(255, 0, 0, 0)), 4) With {.DashStyle = New DashStyle(New Double() {2, 4}, 4)}

    ''' <summary>
    ''' Must run before imprimir or intialize_printer, since both use printer directly.
    ''' </summary>
    Public Sub printer_init()
        ViewModel.set_printing_status(loc.GetString("print_idle"))
        printer = New printer_uc.printer
    End Sub
    ''' <summary>
    ''' Entry point for printing. The pages are built later, when the dialog calls back into
    ''' print_study with the chosen page size, margins and resolution; print_collect_garbage is
    ''' passed as the cleanup routine.
    ''' </summary>
    Public Sub imprimir()
        ViewModel.set_printing_status(loc.GetString("printing"))
        ' Stops a pending idle timer from an earlier print so it cannot reset the status to idle
        ' while this print is in progress.
        If Not goto_printer_idle_cancel Is Nothing Then goto_printer_idle_cancel.Cancel()
        ' Requests portrait ISO A4, but print_study lays out with whatever page size and margins
        ' the dialog passes back rather than assuming A4.
        printer.showPrintDialog(PageOrientation.Portrait, PageMediaSizeName.ISOA4, AddressOf print_study, AddressOf print_collect_garbage)
    End Sub
    ''' <summary>
    ''' Expects FixedDocument to exist, because the With block dereferences it directly. With
    ''' finishing False, as print_study calls it, only the pages are emptied and the status and
    ''' timer are left alone.
    ''' </summary>
    Private Sub print_collect_garbage(Optional ByVal finishing As Boolean = True)
        With FixedDocument
            For Each PageContent As PageContent In .Pages
                For Each Page As Object In PageContent.Child.Children
                Next
                ' Emptying each FixedPage detaches its grids, lines and bitmap images, so the old
                ' pages no longer hold them.
                PageContent.Child.Children.Clear()
            Next
        End With
        If finishing = True Then
            ViewModel.set_printing_status(loc.GetString("print_finish"))
            ' A fresh source is made for each finish. The Task constructor receives its token, so
            ' a cancel that arrives before the task begins running keeps it from running at all;
            ' after that, goto_printer_idle polls the same field.
            goto_printer_idle_cancel = New CancellationTokenSource
            Dim goto_printer_idle_action = New Task(AddressOf goto_printer_idle, goto_printer_idle_cancel)
            ' Start hands the action to the task scheduler, so goto_printer_idle does not run on
            ' the thread that called print_collect_garbage.
            goto_printer_idle_action.Start()
        End If
    End Sub
    ''' <summary>
    ''' Waits in 100 ms steps so a cancel is noticed within about a tenth of a second. The loop ends
    ''' when counter passes 100, which takes 101 sleeps or about 10.1 seconds, and only then sets
    ''' the idle status. It reads the shared field at each step, so it observes whatever source is
    ''' current at that moment.
    ''' </summary>
    Private Sub goto_printer_idle()
        Dim counter As Integer = 0
        Do
            System.Threading.Thread.Sleep(100)
            If goto_printer_idle_cancel.IsCancellationRequested = True Then
                Exit Sub
            End If
            counter += 1
        Loop Until counter > 100
        ' Reached only if no cancel arrived during the wait; this status call is made from the
        ' task, not from the caller's thread.
        ViewModel.set_printing_status(loc.GetString("print_idle"))
    End Sub
    ''' <summary>
    ''' Creates a page, appends it to the document and returns the area left for content after the
    ''' header and footer, in the page's 96-per-inch units with origin 0,0. PageContent and
    ''' FixedPage come back ByRef so print_study keeps drawing on the newest page. Example: a 794 x
    ''' 1123 page with 38 on each side gives 718 x 1047 before the header and footer shrink it.
    ''' </summary>
    Private Function new_page(ByVal pageSize As Size, ByVal margins As Thickness, ByRef FixedDocument As FixedDocument, ByRef PageContent As PageContent, ByRef FixedPage As FixedPage) As Rect
        PageContent = New PageContent
        FixedPage = New FixedPage
        ' Each side is raised to at least printer.unit_mmToPrinter(10, 96). margins is ByVal, so
        ' the caller's Thickness is unchanged and every new page applies the same floor again.
        If margins.Top < printer.unit_mmToPrinter(10, 96) Then margins.Top = printer.unit_mmToPrinter(10, 96)
        If margins.Left < printer.unit_mmToPrinter(10, 96) Then margins.Left = printer.unit_mmToPrinter(10, 96)
        If margins.Bottom < printer.unit_mmToPrinter(10, 96) Then margins.Bottom = printer.unit_mmToPrinter(10, 96)
        If margins.Right < printer.unit_mmToPrinter(10, 96) Then margins.Right = printer.unit_mmToPrinter(10, 96)
        FixedPage.Width = pageSize.Width
        FixedPage.Height = pageSize.Height

        FixedPage.Margin = margins

        ' PageContent takes its FixedPage through IAddChild.AddChild.
        DirectCast(PageContent, IAddChild).AddChild(FixedPage)
        Dim Page_Index As Integer
        Page_Index = FixedDocument.Pages.Add(PageContent)

        ' Width and height subtract the clamped margins, not the ones passed in.
        Dim availableDrawArea As New Rect(0, 0, FixedPage.Width - margins.Left - margins.Right, FixedPage.Height - margins.Top - margins.Bottom)
        ' After the Add, Pages.Count equals this page's 1-based number, for example 1 on the first
        ' page. header runs first: it moves Y down and cuts Height by the same amount, so Bottom
        ' stays at the page bottom and footer still anchors there. Example: area 0,0,718,1047 with
        ' a 27-high header becomes Y 37, height 1010; a 16-high footer then leaves height 984, so
        ' Bottom becomes 1021.
        header(FixedDocument.Pages.Count, FixedPage, availableDrawArea)
        footer(FixedDocument.Pages.Count, FixedPage, availableDrawArea)

        Return availableDrawArea
    End Function
    ''' <summary>
    ''' Places the centered report title across the top of the draw area with a separator 5 below
    ''' it, then takes the title height plus 10 off the top of the area. The result reaches the
    ''' caller through the ByRef area; the Rect return value is not set.
    ''' </summary>
    Private Function header(page_number As Integer, ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect) As Rect

        Dim GridHeader As New Grid
        With GridHeader
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion_left_column As ColumnDefinition
            columnDefinittion_left_column = New ColumnDefinition
            With columnDefinittion_left_column
                ' A single star column spanning the full width lets HorizontalAlignment Center put
                ' the title in the middle of the page.
                .Width = New GridLength(1, GridUnitType.Star)
            End With
            GridHeader.ColumnDefinitions.Add(columnDefinittion_left_column)

            Dim RowDefinition As RowDefinition
            RowDefinition = New RowDefinition
            With RowDefinition
                .Height = New GridLength(1, GridUnitType.Auto)
            End With
            GridHeader.RowDefinitions.Add(RowDefinition)

            Dim title_text = New TextBlock
            With title_text
                .Text = String.Format(loc.GetString("ecg_report_title"))
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 20
                .FontWeight = FontWeights.Bold
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Center
            End With
            .Children.Add(title_text)

            ' Measuring and arranging off-page gives the grid a DesiredSize before it is added, so
            ' its real height can be used for positioning; the NaN Height set above leaves it free
            ' to size to the text.
            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            ' Later lines read this fixed value as GridHeader.Height.
            .Height = .DesiredSize.Height
            .UpdateLayout()

            FixedPage.SetTop(GridHeader, availableDrawArea.Top)
            FixedPage.SetLeft(GridHeader, availableDrawArea.Left)

            FixedPage.Children.Add(GridHeader)
        End With

        Dim separator_line As New Line
        separator_line.X1 = availableDrawArea.Left
        separator_line.Y1 = 0
        separator_line.X2 = availableDrawArea.Right
        separator_line.Y2 = 0
        separator_line.Stroke = Brushes.Black

        ' The line sits 5 below the title, halfway into the 10 that is taken off the area.
        FixedPage.SetTop(separator_line, availableDrawArea.Top + GridHeader.Height + 5)
        FixedPage.SetLeft(separator_line, availableDrawArea.Left)

        FixedPage.Children.Add(separator_line)

        availableDrawArea.Height = availableDrawArea.Height - (GridHeader.Height + 10)
        availableDrawArea.Y = availableDrawArea.Y + (GridHeader.Height + 10)
    End Function

    ''' <summary>
    ''' Places the page-number text at the bottom of the draw area with a separator 5 above it, then
    ''' shortens the area by the text height plus 10. Only Height changes, so Top stays where header
    ''' left it and the content area ends 10 above the footer text. The result reaches the caller
    ''' through the ByRef area.
    ''' </summary>
    Private Function footer(page_number As Integer, ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect) As Rect

        Dim GridFooter As New Grid
        With GridFooter
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion_left_column As ColumnDefinition
            columnDefinittion_left_column = New ColumnDefinition
            With columnDefinittion_left_column
                .Width = New GridLength(0.5, GridUnitType.Star)
            End With
            GridFooter.ColumnDefinitions.Add(columnDefinittion_left_column)


            Dim RowDefinition As RowDefinition
            RowDefinition = New RowDefinition
            With RowDefinition
                .Height = New GridLength(1, GridUnitType.Auto)
            End With
            GridFooter.RowDefinitions.Add(RowDefinition)

            Dim pagetext = New TextBlock
            With pagetext
                .Text = String.Format(loc.GetString("print_page_number"), page_number)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 12
                ' Only one column is defined, and a WPF Grid puts an out-of-range column index in
                ' its last column, so the page number lands in that single full-width column and
                ' Right alignment pushes it to the right edge.
                .SetValue(Grid.ColumnProperty, 1)
                .HorizontalAlignment = Windows.HorizontalAlignment.Right
            End With
            GridFooter.Children.Add(pagetext)

            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            .Height = .DesiredSize.Height
            .UpdateLayout()

            ' Anchored on Bottom, which header left unchanged, so the footer sits on the lowest
            ' line of the draw area.
            FixedPage.SetTop(GridFooter, availableDrawArea.Bottom - .Height)
            FixedPage.SetLeft(GridFooter, availableDrawArea.Left)

            FixedPage.Children.Add(GridFooter)

        End With

        Dim separator_line As New Line
        separator_line.X1 = availableDrawArea.Left
        separator_line.Y1 = 0
        separator_line.X2 = availableDrawArea.Right
        separator_line.Y2 = 0
        separator_line.Stroke = Brushes.Black

        ' Mirrors the header: the separator is 5 above the footer text, inside the 10 removed from
        ' the height.
        FixedPage.SetTop(separator_line, availableDrawArea.Bottom - GridFooter.Height - 5)
        FixedPage.SetLeft(separator_line, availableDrawArea.Left)

        FixedPage.Children.Add(separator_line)

        availableDrawArea.Height = availableDrawArea.Height - (GridFooter.Height + 10)

    End Function

    ''' <summary>
    ''' Called by the print dialog with the chosen size, margins and resolution, and returns the
    ''' paginator of a fresh FixedDocument. Page one holds the patient information and the signal
    ''' graph. A further page always follows with the information again, then the measurement graph,
    ''' the measurement values and the diagnosis. Each block falls back to one new page if it does
    ''' not fit, and the result of that second attempt is not checked.
    ''' </summary>
    Private Function print_study(ByVal pageSize As Size, ByVal margins As Thickness, ByVal dpiX As Double, ByVal dpiY As Double) As DocumentPaginator
        Dim PageContent_current As PageContent = Nothing
        Dim FixedPage_current As FixedPage = Nothing
        ' A previous report is emptied first, without the finishing status or timer, before the
        ' field is replaced.
        If Not FixedDocument Is Nothing Then
            print_collect_garbage(False)
            FixedDocument = Nothing
        End If
        FixedDocument = New FixedDocument
        FixedDocument.DocumentPaginator.PageSize = pageSize

        ' PageContent_current and FixedPage_current are replaced ByRef on every new_page call, so
        ' later blocks draw on the newest page.
        Dim availableDrawArea As Rect = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
        If print_study_information(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY) = False Then
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_information(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY)
        End If

        'Graph Type Selected
        If print_study_graph_signals(FixedPage_current, availableDrawArea, availableDrawArea.Height / 96 * 25.4, 100, dpiX, dpiY) = False Then
            ' Reached when the signal graph above finds less than 110 mm of height. Its preferred
            ' height is the remaining height itself, converted to mm, so for any positive height
            ' the preferred branch (remaining plus 10 mm) cannot pass. The graph therefore fills
            ' all the remaining height when at least 110 mm is left; otherwise it comes here and
            ' fills the fresh page's area, with the mm value recomputed from the new height.
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_graph_signals(FixedPage_current, availableDrawArea, availableDrawArea.Height / 96 * 25.4, 100, dpiX, dpiY)
        End If

        'next page (information/measurements/diagnosis)
        availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
        ' The second page repeats the patient information block before the measurement sections.
        If print_study_information(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY) = False Then
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_information(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY)
        End If

        'measurements
        If Not print_study_measurements(FixedPage_current, availableDrawArea, 120, 120, dpiX, dpiY) Then
            ' print_study_measurements asks for exactly 120 mm and needs 130 mm free; with less it
            ' places nothing and the graph moves to a new page.
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_measurements(FixedPage_current, availableDrawArea, 120, 120, dpiX, dpiY)
        End If
        ' Leaves a 5 mm gap, about 18.9 units, between the measurement graph and the values grid.
        print_add_space_mm(availableDrawArea, 0, 5)
        If Not print_study_measurements_values(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY) Then
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_measurements_values(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY)
        End If
        print_add_space_mm(availableDrawArea, 0, 5)

        'diagnosis
        If print_study_diagnosis(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY) = False Then
            ' Diagnosis is the last block, so whatever area remains after it goes unused.
            availableDrawArea = new_page(pageSize, margins, FixedDocument, PageContent_current, FixedPage_current)
            print_study_diagnosis(FixedPage_current, availableDrawArea, 100, 100, dpiX, dpiY)
        End If

        ' The paginator covers every page added through new_page, including any fallback pages.
        Return FixedDocument.DocumentPaginator
    End Function
    ''' <summary>
    ''' Shifts the area by the given millimetres, converted at 96/25.4 units per mm (5 mm is about
    ''' 18.9), and shortens the width by the x shift and the height by the y shift. The height is
    ''' floored at 0 instead of going negative.
    ''' </summary>
    Private Sub print_add_space_mm(ByRef availableDrawArea As Rect, ByVal x_mm As Single, ByVal y_mm As Single)
        ' Offset moves both X and Y, so a y shift pushes the next block down as well as shrinking
        ' the area below it.
        availableDrawArea.Offset(x_mm * 96 / 25.4, y_mm * 96 / 25.4)
        availableDrawArea.Width = availableDrawArea.Width - (x_mm * 96 / 25.4)
        ' Example: with 10 units left, a 5 mm request (18.9) sets the height to 0, so the next
        ' block's fit test fails and print_study moves that block to a new page.
        If availableDrawArea.Height > y_mm * 96 / 25.4 Then
            availableDrawArea.Height = availableDrawArea.Height - (y_mm * 96 / 25.4)
        Else
            availableDrawArea.Height = 0
        End If
    End Sub
    ''' <summary>
    ''' Lays out the name, record and study ids, date, age, gender, height and weight in a 12-column
    ''' grid and measures it. The grid is placed at the top of the area only if its height plus 10
    ''' fits, and then the area's top moves down by that amount. On False nothing is added and the
    ''' area is untouched, which is what lets print_study retry on a new page.
    ''' </summary>
    Private Function print_study_information(ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect, ByVal preferredHeight_mm As Single, ByVal minHeight_mm As Single, ByVal dpiX As Double, ByVal dpiY As Double) As Boolean

        Dim GridInformation As New Grid
        With GridInformation
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion As ColumnDefinition
            ' Twelve equal star columns let each row be split by span: row 1 uses three spans of
            ' 4, row 2 four spans of 3.
            For i = 1 To 12
                columnDefinittion = New ColumnDefinition
                With columnDefinittion
                    .Width = New GridLength(1, GridUnitType.Star)
                End With
                .ColumnDefinitions.Add(columnDefinittion)
            Next

            Dim RowDefinition As RowDefinition
            For i = 1 To 3
                RowDefinition = New RowDefinition
                With RowDefinition
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With
                .RowDefinitions.Add(RowDefinition)
            Next

            ' The name is argument 0 of the localized pattern, while the other fields append their
            ' value after a localized label.
            Dim name_persona = New TextBlock
            With name_persona
                .Text = String.Format(loc.GetString("name"), ViewModel.estudio_impresion.nombre_paciente)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 0)
                .SetValue(Grid.ColumnProperty, 0)
                .SetValue(Grid.ColumnSpanProperty, 12)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(name_persona)

            Dim record_id = New TextBlock
            With record_id
                .Text = String.Format(loc.GetString("patient_id"))
                .Text &= ViewModel.estudio_impresion.record_info.nombre
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 0)
                .SetValue(Grid.ColumnSpanProperty, 4)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(record_id)

            Dim study_id = New TextBlock
            With study_id
                .Text = String.Format(loc.GetString("study_id"))
                .Text &= ViewModel.estudio_impresion.record_info.number
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 4)
                .SetValue(Grid.ColumnSpanProperty, 4)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(study_id)

            Dim study_date = New TextBlock
            With study_date
                .Text = String.Format(loc.GetString("study_date"))
                .Text &= ViewModel.estudio_impresion.record_info.date_time
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 8)
                .SetValue(Grid.ColumnSpanProperty, 4)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(study_date)

            Dim age_persona = New TextBlock
            With age_persona
                .Text = String.Format(loc.GetString("age"))
                ' Age, height and weight are appended only when positive, so a zero or negative
                ' value prints the label alone.
                If ViewModel.estudio_impresion.patient_info.age_years > 0 Then
                    .Text &= ViewModel.estudio_impresion.patient_info.age_years & " " & loc.GetString("years")
                End If
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 0)
                .SetValue(Grid.ColumnSpanProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(age_persona)

            Dim gender_persona = New TextBlock
            With gender_persona
                .Text = String.Format(loc.GetString("gender"))
                ' The gender enum value is turned into its member name, which is then used as a
                ' localization key.
                .Text &= loc.GetString([Enum].GetName(GetType(patient_info.GENDER_ENUM), ViewModel.estudio_impresion.patient_info.gender))
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 3)
                .SetValue(Grid.ColumnSpanProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(gender_persona)

            Dim height_persona = New TextBlock
            With height_persona
                .Text = String.Format(loc.GetString("height"))
                If ViewModel.estudio_impresion.patient_info.height_cm > 0 Then
                    .Text &= ViewModel.estudio_impresion.patient_info.height_cm & " cm"
                End If
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 6)
                .SetValue(Grid.ColumnSpanProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(height_persona)

            Dim weight_persona = New TextBlock
            With weight_persona
                .Text = String.Format(loc.GetString("weight"))
                If ViewModel.estudio_impresion.patient_info.weight_kg > 0 Then
                    .Text &= ViewModel.estudio_impresion.patient_info.weight_kg & " Kg"
                End If
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 9)
                .SetValue(Grid.ColumnSpanProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(weight_persona)

            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            ' The measured height becomes Height; both the fit test and the area update below read
            ' it.
            .Height = .DesiredSize.Height
            .UpdateLayout()
            ' A block with no room left below it goes to a new page: the caller retries there.
            If .Height + 10 > availableDrawArea.Height Then Return False
            FixedPage.SetTop(GridInformation, availableDrawArea.Top)
            FixedPage.SetLeft(GridInformation, availableDrawArea.Left)
            FixedPage.Children.Add(GridInformation)
        End With
        ' Example: a 75-high grid in an area at Y 37 with height 984 leaves Y 122 and height 899.
        availableDrawArea.Height = availableDrawArea.Height - (GridInformation.Height + 10)
        availableDrawArea.Y = availableDrawArea.Y + (GridInformation.Height + 10)
        Return True
    End Function
    ''' <summary>
    ''' Draws the speed label and a bitmap of the ECG grid and signals for appCfg.ecg_presentation.
    ''' The image gets preferredHeight_mm when that plus 10 mm fits, otherwise the whole remaining
    ''' height when minHeight_mm plus 10 mm fits, otherwise the function returns False with nothing
    ''' placed. Two images share the image rectangle: a WriteableBitmap holding the grid, and a
    ''' RenderTargetBitmap of the DrawingVisual that the draw_ calls also receive.
    ''' </summary>
    Private Function print_study_graph_signals(ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect, ByVal preferredHeight_mm As Single, ByVal minHeight_mm As Single, ByVal dpiX As Double, ByVal dpiY As Double) As Boolean

        Dim directImageSignal As Rect = availableDrawArea
        ' 96 / 25.4 converts mm to 96-per-inch units, about 3.78 per mm. Example: with 200 mm left
        ' (756) and 100 mm preferred, the test needs 110 mm (416), so the image gets 100 mm (378).
        If directImageSignal.Height >= (preferredHeight_mm + 10) * 96 / 25.4 Then
            directImageSignal.Height = preferredHeight_mm * 96 / 25.4
        ElseIf directImageSignal.Height >= (minHeight_mm + 10) * 96 / 25.4 Then
            directImageSignal.Height = availableDrawArea.Height
        Else
            Return False
        End If


        Dim Grid_Speed As New Grid
        With Grid_Speed
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion As ColumnDefinition
            columnDefinittion = New ColumnDefinition
            With columnDefinittion
                .Width = New GridLength(1, GridUnitType.Star)
            End With
            .ColumnDefinitions.Add(columnDefinittion)

            Dim rowDefinition As RowDefinition
            rowDefinition = New RowDefinition
            With rowDefinition
                .Height = New GridLength(1, GridUnitType.Auto)
            End With
            .RowDefinitions.Add(rowDefinition)

            Dim Txt_Speed = New TextBlock
            With Txt_Speed
                .Text = ecg.ecg_speed.Name(appCfg.ecg_speed)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 10
                .SetValue(Grid.RowProperty, 0)
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(Txt_Speed)


            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            .Height = .DesiredSize.Height
            .UpdateLayout()

            FixedPage.SetTop(Grid_Speed, availableDrawArea.Top)
            FixedPage.SetLeft(Grid_Speed, availableDrawArea.Left)

            FixedPage.Children.Add(Grid_Speed)
        End With
        ' The label height is subtracted with no gap, so the image starts right under the label.
        availableDrawArea.Height = availableDrawArea.Height - (Grid_Speed.Height + 0)
        availableDrawArea.Y = availableDrawArea.Y + (Grid_Speed.Height + 0)

        directImageSignal.Y = availableDrawArea.Y
        ' The label may have used part of the room the image was sized for; this clip keeps the
        ' image inside the area.
        If availableDrawArea.Height < directImageSignal.Height Then directImageSignal.Height = availableDrawArea.Height

        Dim directImageSignal_background As New Image
        Dim directImageSignal_lines As New Image
        Dim drawingVisual_signal As New DrawingVisual
        Using dc As DrawingContext = drawingVisual_signal.RenderOpen
            ' Pixels per mm at the printer resolution, for example about 11.81 at 300 dpi; channel
            ' areas and mV points are computed in these pixel units.
            Dim dpmmX = dpiX / 25.4
            Dim dpmmY = dpiY / 25.4

            ' The pixel size is the width and height in 96-per-inch units scaled by dpi/96, for
            ' example 718 at 300 dpi gives 2243.75, which Visual Basic's conversion rounds to an
            ' Integer. Because the bitmap carries the same dpi, it displays at its original size
            ' on the page.
            Dim result_bitmap_signal_lines = New RenderTargetBitmap(directImageSignal.Width * dpiX / 96, directImageSignal.Height * dpiY / 96, dpiX, dpiY, PixelFormats.Pbgra32)
            directImageSignal_background.Source = result_bitmap_signal_lines

            Dim output_bitmap_signal_lines = New WriteableBitmap(directImageSignal.Width * dpiX / 96, directImageSignal.Height * dpiY / 96, dpiX, dpiY, PixelFormats.Pbgra32, Nothing)
            directImageSignal_lines.Source = output_bitmap_signal_lines

            ' The grid is painted straight into the WriteableBitmap with the three pens before any
            ' channel is drawn.
            canvas_uc.canvas.gdi_draw_grid_mm(output_bitmap_signal_lines,
                                         5, 5, 5, 5, System.Drawing.Brushes.Transparent,
                                         New System.Drawing.Pen(System.Drawing.Color.FromArgb(128, 128, 128), 2),
                                         New System.Drawing.Pen(System.Drawing.Color.FromArgb(208, 208, 208), 1),
                                         New System.Drawing.Pen(System.Drawing.Color.Black, 2))


            Dim ecg_channels_printer As New List(Of ecg_channel)
            ' Builds a fresh channel list for this page, with the printer styles applied by
            ' printer_calc_presentacion.
            printer_calc_presentacion(ecg_channels_printer, appCfg.ecg_presentation)



            ' The calibration points are computed once from the print gain and reused for every
            ' channel; drawn_mv is cleared before the channels draw.
            Dim calibration_mv_points As New List(Of Point)
            calc_mv(calibration_mv_points, dpmmX, dpmmY, ecg_gain.GetValue(ViewModel.estudio_impresion.ecg_settings.ecg_gain))
            drawn_mv.Clear()

            For Each channel_signal In From x In ecg_channels_printer Where x.config_visible = True
                With channel_signal
                    .calc_draw_area(output_bitmap_signal_lines.PixelWidth, output_bitmap_signal_lines.PixelHeight, dpmmX, dpmmY)
                    .calc_height_mV(ViewModel.estudio_impresion.ecg_settings.ecg_gain)
                    .output_mv_points.Clear()
                    ' Point is a structure, so the loop variable is a copy: Offset moves only the
                    ' copy that is added to the channel, and calibration_mv_points keeps its base
                    ' values for the next channel.
                    For Each point As Point In calibration_mv_points
                        ' Places the mark 2.5 mm in from the channel's left edge, on its vertical
                        ' centre line, in pixels.
                        point.Offset(.output_draw_area.Left + dpmmX * 2.5, .output_draw_area.Top + (.output_draw_area.Height / 2))
                        .output_mv_points.Add(point)
                    Next
                    ' Overrides the text brushes set by printer_calc_presentacion with black text
                    ' on a fresh light gray background.
                    .output_brush_text = Brushes.Black
                    .output_backbrush_text = New SolidColorBrush(Color.FromRgb(208, 208, 208))
                    .draw_mv_pen.Thickness = 4
                End With
                ' The channel's draw area must already be computed above, since it is passed here
                ' with the bitmap height.
                draw_channel_info(dc, channel_signal, output_bitmap_signal_lines.PixelHeight, dpmmX, dpmmY)
            Next

            ' This second pass runs after all channel info has gone into the drawing context, and
            ' runs calc_height_mV again just before each trace.
            For Each channel_signal In From x In ecg_channels_printer Where x.config_visible = True
                With channel_signal
                    .calc_height_mV(ViewModel.estudio_impresion.ecg_settings.ecg_gain)
                End With
                draw_channel_signal(dc, channel_signal, 0, output_bitmap_signal_lines.Height, output_bitmap_signal_lines.Width, dpmmX, dpmmY, directImageSignal_lines, output_bitmap_signal_lines, False)
            Next

            ' Closing the context commits its drawing to the visual before the render; the Using
            ' block then disposes it.
            dc.Close()
            ' The visual was drawn in bitmap pixels, while RenderTargetBitmap scales by dpi/96.
            ' Scaling by 96/dpi first cancels that: at 300 dpi, 0.32 x 3.125 = 1, so one drawing
            ' unit lands on one pixel.
            drawingVisual_signal.Transform = New ScaleTransform(96 / dpiX, 96 / dpiY)
            result_bitmap_signal_lines.Render(drawingVisual_signal)
        End Using
        ' Both images share the same top-left corner; directImageSignal_background is added later
        ' and so is painted over directImageSignal_lines.
        FixedPage.SetTop(directImageSignal_lines, directImageSignal.Top)
        FixedPage.SetLeft(directImageSignal_lines, directImageSignal.Left)

        FixedPage.Children.Add(directImageSignal_lines)

        FixedPage.SetTop(directImageSignal_background, directImageSignal.Top)
        FixedPage.SetLeft(directImageSignal_background, directImageSignal.Left)

        FixedPage.Children.Add(directImageSignal_background)

        ' Only now is the image height taken off the area, so the next block starts directly below
        ' the graph.
        availableDrawArea.Offset(0, directImageSignal.Height)
        availableDrawArea.Height = availableDrawArea.Height - directImageSignal.Height

        GC.Collect()
        Return True

    End Function
    ''' <summary>
    ''' Fills the list through calc_presentacion for the given presentation, then gives every
    ''' channel the print styling: the gray mV brush, an opaque black 4-pixel GDI pen, the module
    ''' text brushes, no reference points and no start or end time marks.
    ''' </summary>
    Private Sub printer_calc_presentacion(ByRef ecg_channels_printer As List(Of ecg.ecg_channel), presentacion As ecg.ecg_presentation.ecg_presentations)
        calc_presentacion(presentacion, ecg_channels_printer)
        For Each ecg_channel As ecg.ecg_channel In ecg_channels_printer
            ecg_channel.draw_mv_brush = printer_draw_mv_brush
            ecg_channel.output_draw_pen_signal_gdi = New System.Drawing.Pen(printer_draw_signal_color_first, 4)
            ecg_channel.config_draw_refence_points = False
            ecg_channel.output_brush_text = printer_brush_text
            ecg_channel.output_backbrush_text = printer_backbrush_text
            ecg_channel.config_draw_time_end = False
            ecg_channel.config_draw_time_start = False
            ' The printed channel name is the ToString of the derivation value, replacing whatever
            ' name calc_presentacion set.
            ecg_channel.channel_name = ecg_channel.derivation.ToString
        Next
    End Sub
    ''' <summary>
    ''' Same layout as print_study_graph_signals, but for appCfg.ecg_measurement_presentation, drawn
    ''' with draw_channel_signal_measurement and a pass of draw_channel_dynamicInfo using the dashed
    ''' pen. With 120 for both heights the two branches share one threshold: the image is exactly
    ''' 120 mm (about 453.5) when 130 mm (about 491.3) is free, otherwise the function returns False
    ''' with nothing placed. It has no As clause, so the Boolean comes back as Object.
    ''' </summary>
    Private Function print_study_measurements(ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect, ByVal preferredHeight_mm As Single, ByVal minHeight_mm As Single, ByVal dpiX As Double, ByVal dpiY As Double)

        Dim directImageSignal As Rect = availableDrawArea
        If directImageSignal.Height >= (preferredHeight_mm + 10) * 96 / 25.4 Then
            directImageSignal.Height = preferredHeight_mm * 96 / 25.4
        ElseIf directImageSignal.Height >= (minHeight_mm + 10) * 96 / 25.4 Then
            directImageSignal.Height = availableDrawArea.Height
        Else
            Return False
        End If

        Dim Grid_Speed As New Grid
        With Grid_Speed
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion As ColumnDefinition
            columnDefinittion = New ColumnDefinition
            With columnDefinittion
                .Width = New GridLength(1, GridUnitType.Star)
            End With
            .ColumnDefinitions.Add(columnDefinittion)

            Dim rowDefinition As RowDefinition
            rowDefinition = New RowDefinition
            With rowDefinition
                .Height = New GridLength(1, GridUnitType.Auto)
            End With
            .RowDefinitions.Add(rowDefinition)


            Dim Txt_Speed = New TextBlock
            With Txt_Speed
                .Text = ecg.ecg_speed.Name(appCfg.ecg_speed)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 10
                .SetValue(Grid.RowProperty, 0)
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(Txt_Speed)

            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            .Height = .DesiredSize.Height
            .UpdateLayout()

            FixedPage.SetTop(Grid_Speed, availableDrawArea.Top)
            FixedPage.SetLeft(Grid_Speed, availableDrawArea.Left)


            FixedPage.Children.Add(Grid_Speed)
        End With
        availableDrawArea.Height = availableDrawArea.Height - (Grid_Speed.Height + 0)
        availableDrawArea.Y = availableDrawArea.Y + (Grid_Speed.Height + 0)

        directImageSignal.Y = availableDrawArea.Y
        If availableDrawArea.Height < directImageSignal.Height Then directImageSignal.Height = availableDrawArea.Height

        Dim directImageSignal_background As New Image
        Dim directImageSignal_lines As New Image
        Dim drawingVisual_signal As New DrawingVisual
        Using dc As DrawingContext = drawingVisual_signal.RenderOpen
            Dim dpmmX = dpiX / 25.4
            Dim dpmmY = dpiY / 25.4

            Dim result_bitmap_signal_lines = New RenderTargetBitmap(directImageSignal.Width * dpiX / 96, directImageSignal.Height * dpiY / 96, dpiX, dpiY, PixelFormats.Pbgra32)
            directImageSignal_background.Source = result_bitmap_signal_lines

            Dim output_bitmap_signal_lines = New WriteableBitmap(directImageSignal.Width * dpiX / 96, directImageSignal.Height * dpiY / 96, dpiX, dpiY, PixelFormats.Pbgra32, Nothing)
            directImageSignal_lines.Source = output_bitmap_signal_lines

            canvas_uc.canvas.gdi_draw_grid_mm(output_bitmap_signal_lines,
                                         5, 5, 5, 5, System.Drawing.Brushes.Transparent,
                                         New System.Drawing.Pen(System.Drawing.Color.FromArgb(128, 128, 128), 2),
                                         New System.Drawing.Pen(System.Drawing.Color.FromArgb(208, 208, 208), 1),
                                         New System.Drawing.Pen(System.Drawing.Color.Black, 2))

            Dim ecg_channels_printer As New List(Of ecg.ecg_channel)
            printer_calc_presentacion(ecg_channels_printer, appCfg.ecg_measurement_presentation)
            For Each channel_signal In From x In ecg_channels_printer Where x.config_visible = True
                With channel_signal
                    .calc_draw_area(output_bitmap_signal_lines.PixelWidth, output_bitmap_signal_lines.PixelHeight, dpmmX, dpmmY)
                    .calc_height_mV(ViewModel.estudio_impresion.ecg_settings.ecg_gain)
                    ' Ratio of the sampling frequency to the configured speed value; for example
                    ' 500 and 25 give 20.
                    Dim samples_mean_measurement As Single = ViewModel.estudio_impresion.ecg_description.sampling_freq / ecg_speed.GetValue(appCfg.ecg_speed)
                    ' Channel width in mm times that ratio; for example a 50 mm channel at a ratio
                    ' of 20 gives 1000.
                    Dim Width_measurement_template_px As Double = .output_draw_area_mm.Width * samples_mean_measurement
                    ' The shift is the difference from 1200, as a share of the template width,
                    ' split evenly on both sides. Example: 1000 gives (1000 − 1200) / 2 / 1000 =
                    ' −0.1 of the draw width; 1500 gives +0.1; exactly 1200 gives no shift.
                    .output_offset.X = .output_draw_area.Width * ((Width_measurement_template_px - 1200) / 2) / Width_measurement_template_px

                    Dim calibration_mv_points As New List(Of Point)
                    ' Unlike on the graph page, the calibration points here are computed per
                    ' channel from that channel's own mm and mV heights, so each mark matches its
                    ' own channel's scale.
                    calc_mv(calibration_mv_points, dpmmX, dpmmY, .output_draw_area_mm.Height, .output_draw_area_mV.Height)
                    drawn_mv.Clear()
                    .output_mv_points.Clear()
                    For Each point As Point In calibration_mv_points
                        point.Offset(.output_draw_area.Left + dpmmX * 2.5, .output_draw_area.Top + (.output_draw_area.Height / 2))
                        .output_mv_points.Add(point)
                    Next
                    .draw_mv_pen.Thickness = 4
                End With
                draw_channel_info(dc, channel_signal, output_bitmap_signal_lines.PixelHeight, dpmmX, dpmmY)
            Next

            For Each channel_signal In From x In ecg_channels_printer Where x.config_visible = True
                With channel_signal
                    Dim integer_size_mV As Integer = 2
                    ' Calls calc_height_mV until the channel's mV height exceeds 1.5, at most nine
                    ' times, as integer_size_mV runs from 2 to 10.
                    Do
                        .calc_height_mV(ViewModel.estudio_impresion.ecg_settings.ecg_gain)
                        If .output_draw_area_mV.Height > 1.5 Then Exit Do
                        integer_size_mV += 1
                    Loop Until integer_size_mV > 10
                End With
                draw_channel_signal_measurement(dc, channel_signal, 0, output_bitmap_signal_lines.Height, output_bitmap_signal_lines.Width, dpmmX, dpmmY, directImageSignal_lines, output_bitmap_signal_lines, False)
            Next

            ' This third pass runs after all traces are drawn, so the measurement info is added to
            ' the drawing context after them.
            For Each channel_signal In From x In ecg_channels_printer Where x.config_visible = True
                With channel_signal
                    ' Every channel gets the same shared pen object.
                    .draw_measurements_lines_pen = printer_measurements_lines_pen

                End With
                draw_channel_dynamicInfo(dc, channel_signal, dpmmX, dpmmY)
            Next


            dc.Close()
            ' The same scale as on the graph page, mapping the pixel-unit drawing onto the
            ' dpi-aware bitmap.
            drawingVisual_signal.Transform = New ScaleTransform(96 / dpiX, 96 / dpiY)
            result_bitmap_signal_lines.Render(drawingVisual_signal)

        End Using
        FixedPage.SetTop(directImageSignal_lines, directImageSignal.Top)
        FixedPage.SetLeft(directImageSignal_lines, directImageSignal.Left)
        FixedPage.Children.Add(directImageSignal_lines)

        FixedPage.SetTop(directImageSignal_background, directImageSignal.Top)
        FixedPage.SetLeft(directImageSignal_background, directImageSignal.Left)
        FixedPage.Children.Add(directImageSignal_background)

        ' The next block starts below the measurement image.
        availableDrawArea.Offset(0, directImageSignal.Height)
        availableDrawArea.Height = availableDrawArea.Height - directImageSignal.Height

        GC.Collect()
        Return True
    End Function
    ''' <summary>
    ''' Lays out the heart rate, interval, amplitude and axis values in a 5-column, 4-row grid. The
    ''' grid is placed only if its height plus 10 fits, and then the area's top moves down by that
    ''' amount; on False nothing is added.
    ''' </summary>
    Private Function print_study_measurements_values(ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect, ByVal preferredHeight_mm As Single, ByVal minHeight_mm As Single, ByVal dpiX As Double, ByVal dpiY As Double) As Boolean

        Dim GridMeasuremsValues As New Grid
        With GridMeasuremsValues
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion As ColumnDefinition
            For i = 1 To 5
                columnDefinittion = New ColumnDefinition
                With columnDefinittion
                    .Width = New GridLength(1, GridUnitType.Star)
                End With
                .ColumnDefinitions.Add(columnDefinittion)
            Next

            Dim RowDefinition As RowDefinition
            For i = 1 To 4
                RowDefinition = New RowDefinition
                With RowDefinition
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With
                .RowDefinitions.Add(RowDefinition)
            Next

            ' Row 0 spans all five columns, while rows 1 to 3 put one value in each column.
            Dim text_hr_value = New TextBlock
            With text_hr_value
                .Text = String.Format(loc.GetString("hr_measurement"), ViewModel.estudio_impresion.meas_hr)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 0)
                .SetValue(Grid.ColumnProperty, 0)
                .SetValue(Grid.ColumnSpanProperty, 5)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_hr_value)

            Dim text_p_value = New TextBlock
            With text_p_value
                .Text = String.Format(loc.GetString("p_measurement"), ViewModel.estudio_impresion.meas_p)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_p_value)

            Dim text_pr_value = New TextBlock
            With text_pr_value
                .Text = String.Format(loc.GetString("pr_measurement"), ViewModel.estudio_impresion.meas_pr)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 1)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_pr_value)


            Dim text_qrs_value = New TextBlock
            With text_qrs_value
                .Text = String.Format(loc.GetString("qrs_measurement"), ViewModel.estudio_impresion.meas_qrs)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 2)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_qrs_value)

            Dim text_qt_value = New TextBlock
            With text_qt_value
                .Text = String.Format(loc.GetString("qt_measurement"), ViewModel.estudio_impresion.meas_qt)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_qt_value)

            Dim text_qtc_value = New TextBlock
            With text_qtc_value
                .Text = String.Format(loc.GetString("qtc_measurement"), ViewModel.estudio_impresion.meas_qtc)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 4)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_qtc_value)


            Dim text_sv2_value = New TextBlock
            With text_sv2_value
                ' Amplitude values are divided by 1000 before formatting.
                .Text = String.Format(loc.GetString("sv2_measurement"), ViewModel.estudio_impresion.meas_sv2 / 1000)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_sv2_value)

            Dim text_rv6_value = New TextBlock
            With text_rv6_value
                .Text = String.Format(loc.GetString("rv6_measurement"), ViewModel.estudio_impresion.meas_rv6 / 1000)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 1)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_rv6_value)

            Dim text_sv1_value = New TextBlock
            With text_sv1_value
                .Text = String.Format(loc.GetString("sv1_measurement"), ViewModel.estudio_impresion.meas_sv1 / 1000)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 2)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_sv1_value)

            Dim text_rv5_value = New TextBlock
            With text_rv5_value
                .Text = String.Format(loc.GetString("rv5_measurement"), ViewModel.estudio_impresion.meas_rv5 / 1000)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_rv5_value)

            Dim text_sv1_rv5_value = New TextBlock
            With text_sv1_rv5_value
                ' The two raw values are added before dividing, so 1200 and 2300 give 3.5.
                .Text = String.Format(loc.GetString("sv1_rv5_measurement"), (ViewModel.estudio_impresion.meas_sv1 + ViewModel.estudio_impresion.meas_rv5) / 1000)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 2)
                .SetValue(Grid.ColumnProperty, 4)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_sv1_rv5_value)


            ' The axis label sits in column 0 with no value; the P, QRS and T axes follow in
            ' columns 1 to 3.
            Dim text_axis_value = New TextBlock
            With text_axis_value
                .Text = String.Format(loc.GetString("axis_measurement"))
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 3)
                .SetValue(Grid.ColumnProperty, 0)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_axis_value)


            Dim text_axis_value_p = New TextBlock
            With text_axis_value_p
                .Text = String.Format(loc.GetString("axis_p_measurement"), ViewModel.estudio_impresion.meas_axis_p)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 3)
                .SetValue(Grid.ColumnProperty, 1)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_axis_value_p)


            Dim text_axis_value_qrs = New TextBlock
            With text_axis_value_qrs
                .Text = String.Format(loc.GetString("axis_qrs_measurement"), ViewModel.estudio_impresion.meas_axis_qrs)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 3)
                .SetValue(Grid.ColumnProperty, 2)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_axis_value_qrs)


            Dim text_axis_value_t = New TextBlock
            With text_axis_value_t
                .Text = String.Format(loc.GetString("axis_t_measurement"), ViewModel.estudio_impresion.meas_axis_t)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Grid.RowProperty, 3)
                .SetValue(Grid.ColumnProperty, 3)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_axis_value_t)

            ' Measured against the remaining size to learn the grid's height before the fit test
            ' below.
            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            .Height = .DesiredSize.Height
            .UpdateLayout()
            ' A block with no room left below it goes to a new page: the caller retries there.
            If .Height + 10 > availableDrawArea.Height Then Return False
            FixedPage.SetTop(GridMeasuremsValues, availableDrawArea.Top)
            FixedPage.SetLeft(GridMeasuremsValues, availableDrawArea.Left)
            FixedPage.Children.Add(GridMeasuremsValues)
        End With
        ' Example: a 100-high grid at Y 500 with height 400 leaves Y 610 and height 290.
        availableDrawArea.Height = availableDrawArea.Height - (GridMeasuremsValues.Height + 10)
        availableDrawArea.Y = availableDrawArea.Y + (GridMeasuremsValues.Height + 10)
        Return True
    End Function

    ''' <summary>
    ''' Builds a 2-column grid with the Minnesota code and the interpretation in row 0, a separator
    ''' across both columns in row 1 and the professional diagnosis in row 2. The grid is placed
    ''' only if its height plus 10 fits.
    ''' </summary>
    Private Function print_study_diagnosis(ByRef FixedPage As FixedPage, ByRef availableDrawArea As Rect, ByVal preferredHeight_mm As Single, ByVal minHeight_mm As Single, ByVal dpiX As Double, ByVal dpiY As Double) As Boolean

        Dim GridDiagnosis As New Grid
        With GridDiagnosis
            .Margin = New Thickness(0, 0, 0, 0)
            .Width = availableDrawArea.Width
            .Height = Double.NaN

            Dim columnDefinittion As ColumnDefinition
            For i = 1 To 2
                columnDefinittion = New ColumnDefinition
                With columnDefinittion
                    .Width = New GridLength(1, GridUnitType.Star)
                End With
                .ColumnDefinitions.Add(columnDefinittion)
            Next

            Dim RowDefinition As RowDefinition
            For i = 1 To 3
                RowDefinition = New RowDefinition
                With RowDefinition
                    .Height = New GridLength(1, GridUnitType.Auto)
                End With
                .RowDefinitions.Add(RowDefinition)
            Next

            Dim text_minnesota_value = New TextBlock With {.Text = String.Format(loc.GetString("diagnosis_minnesota"), ViewModel.estudio_impresion.diagnosis.minnesota), .FontFamily = New FontFamily("Calibri"), .FontSize = 16}
            text_minnesota_value.SetValue(Windows.Controls.Grid.RowProperty, 0)
            text_minnesota_value.SetValue(Windows.Controls.Grid.ColumnProperty, 0)
            text_minnesota_value.HorizontalAlignment = Windows.HorizontalAlignment.Left

            ' vbCrLf is appended to the format pattern, so the interpretation text ends with a
            ' line break.
            Dim text_diagnosis_value = New TextBlock With {.Text = String.Format(loc.GetString("diagnosis_results") & vbCrLf, ViewModel.estudio_impresion.diagnosis.interpretacion), .FontFamily = New FontFamily("Calibri"), .FontSize = 16}
            text_diagnosis_value.SetValue(Windows.Controls.Grid.RowProperty, 0)
            text_diagnosis_value.SetValue(Windows.Controls.Grid.ColumnProperty, 1)
            text_diagnosis_value.HorizontalAlignment = Windows.HorizontalAlignment.Left
            .Children.Add(text_minnesota_value)
            .Children.Add(text_diagnosis_value)

            ' The line lives inside the grid: Grid.Row and ColumnSpan put it in row 1 across both
            ' columns, between the automatic results and the professional text.
            Dim separator_line As New Line
            With separator_line
                .X1 = availableDrawArea.Left
                .Y1 = 0
                .X2 = availableDrawArea.Right
                .Y2 = 0
                .Stroke = Brushes.Black
                .SetValue(Grid.RowProperty, 1)
                .SetValue(Grid.ColumnProperty, 0)
                .SetValue(Grid.ColumnSpanProperty, 2)
            End With
            .Children.Add(separator_line)

            Dim text_pro_diagnosis = New TextBlock
            With text_pro_diagnosis
                .Text = String.Format(loc.GetString("diagnosis_profesional_print"), ViewModel.estudio_impresion.diagnostico_profesional)
                .FontFamily = New FontFamily("Calibri")
                .FontSize = 16
                .SetValue(Windows.Controls.Grid.RowProperty, 2)
                .SetValue(Windows.Controls.Grid.ColumnProperty, 0)
                .SetValue(Windows.Controls.Grid.ColumnSpanProperty, 2)
                .HorizontalAlignment = Windows.HorizontalAlignment.Left
            End With
            .Children.Add(text_pro_diagnosis)


            .Measure(availableDrawArea.Size)
            .Arrange(New Rect(New Point, availableDrawArea.Size))
            .Height = .DesiredSize.Height
            .UpdateLayout()
            ' A block with no room left below it goes to a new page: the caller retries there.
            If .Height + 10 > availableDrawArea.Height Then Return False
            FixedPage.SetTop(GridDiagnosis, availableDrawArea.Top)
            FixedPage.SetLeft(GridDiagnosis, availableDrawArea.Left)
            FixedPage.Children.Add(GridDiagnosis)
        End With

        ' As in the other text blocks, the area moves down by the grid height plus 10.
        availableDrawArea.Height = availableDrawArea.Height - (GridDiagnosis.Height + 10)
        availableDrawArea.Y = availableDrawArea.Y + (GridDiagnosis.Height + 10)
        Return True
    End Function
    ''' <summary>
    ''' An Async Sub cannot be awaited, so callers continue before Initialize finishes, and any
    ''' exception is raised on the synchronization context rather than to the caller. printer must
    ''' already be set by printer_init.
    ''' </summary>
    Public Async Sub intialize_printer()
        Await printer.Initialize(Nothing)
    End Sub
End Module
