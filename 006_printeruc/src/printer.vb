''' <summary>
''' Shows WPF's print dialog and prints the document a caller builds for the chosen printer.
''' </summary>
Public Class printer

    ''' <summary>
    ''' Nothing has to be prepared ahead: the print queue is chosen in showPrintDialog.
    ''' </summary>
    Public Function Initialize(ByVal state As Object) As Task
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Millimetres to units of dpi dots per inch: 10 mm at 96 dpi is about 37.8.
    ''' </summary>
    Public Function unit_mmToPrinter(ByVal mm As Double, ByVal dpi As Double) As Double
        Return mm / 25.4 * dpi
    End Function

    ''' <summary>
    ''' On accept, builder gets the page size in 1/96 inch, the margins left outside the printable
    ''' area and the printer dpi, and returns the document to print; cleanup(True) runs after
    ''' printing. On cancel neither is called.
    ''' </summary>
    Public Sub showPrintDialog(ByVal orientation As PageOrientation, ByVal mediaSize As PageMediaSizeName,
                               ByVal builder As Func(Of Size, Thickness, Double, Double, DocumentPaginator),
                               ByVal cleanup As Action(Of Boolean))
        Dim dialog As New PrintDialog
        dialog.PrintTicket.PageOrientation = orientation
        dialog.PrintTicket.PageMediaSize = New PageMediaSize(mediaSize)
        If dialog.ShowDialog() <> True Then Return

        ' PrintableAreaWidth/Height are the oriented media size of the chosen ticket, in 1/96 inch.
        Dim pageSize As New Size(dialog.PrintableAreaWidth, dialog.PrintableAreaHeight)
        Dim margins As New Thickness(0)
        Dim area As PageImageableArea = dialog.PrintQueue.GetPrintCapabilities(dialog.PrintTicket).PageImageableArea
        If area IsNot Nothing Then
            margins = New Thickness(area.OriginWidth, area.OriginHeight,
                                    Math.Max(0, pageSize.Width - area.OriginWidth - area.ExtentWidth),
                                    Math.Max(0, pageSize.Height - area.OriginHeight - area.ExtentHeight))
        End If
        Dim dpiX As Double = 96
        Dim dpiY As Double = 96
        Dim resolution As PageResolution = dialog.PrintTicket.PageResolution
        If resolution IsNot Nothing Then
            dpiX = If(resolution.X, 96)
            dpiY = If(resolution.Y, 96)
        End If

        dialog.PrintDocument(builder(pageSize, margins, dpiX, dpiY), "ECG")
        cleanup(True)
    End Sub
End Class
