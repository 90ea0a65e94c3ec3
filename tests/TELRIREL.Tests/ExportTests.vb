Imports System.Text
Imports ClosedXML.Excel

Public Class ExportTests
    Implements IDisposable
    ''' <summary>
    ''' A folder unique to each test instance, which Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "telrirel-export-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        SummaryTests.FillBookings()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Runs the summary by arrival, then clicks button with the dialog answered.</summary>
    Private Function Export(button As Func(Of frm0000Cancel, Button), saveAs As String) As List(Of String)
        ' Dialogs is created before the form, so its timer is already running when a button opens
        ' a modal box.
        Using dialogs As New Dialogs(), form As New frm0000Cancel()
            form.Show()
            SummaryTests.Summary(form, form.RadioButton1, False)
            ' Set before the click, because the save dialog opens and is answered during
            ' PerformClick.
            dialogs.SaveAs = saveAs
            button(form).PerformClick()
            Return dialogs.Messages
        End Using
    End Function

    <Fact>
    Public Sub CsvSavesVisibleColumnsAsShownInShiftJis()
        Dim file As String = Path.Combine(folder, "cancel.csv")
        Assert.Equal({"保存しました。"}, Export(Function(f) f.Button3, file))
        ' Code page 932 is Shift_JIS, and the file holds the caption line plus the single
        ' cancelled booking that arrives in the range.
        Dim lines As String() = IO.File.ReadAllLines(file, Encoding.GetEncoding(932))
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("到着,出発,登録日,キャンセル,備考,顧客コード,顧客名,地区,コース,業者,部屋数,人数,金額,裸金額,消費税,入湯税,サービス料", lines(0))
        ' Amounts are written as shown, with thousands separators, so they are quoted.
        Assert.Contains(",キャンセル 電話,K1,山田,東京,松コース,旅行社A,4,3,""25,000"",""25,000"",,,", lines(1))
    End Sub

    <Fact>
    Public Sub ExcelSavesSheetWithCaptionsAndShownCells()
        Dim file As String = Path.Combine(folder, "cancel.xlsx")
        Assert.Equal({"保存しました。"}, Export(Function(f) f.Button2, file))
        Using book As New XLWorkbook(file)
            Dim sheet = book.Worksheet("data")
            Assert.Equal("到着", sheet.Cell(1, 1).GetString())
            Assert.Equal("サービス料", sheet.Cell(1, 17).GetString())
            ' There are seventeen captions and nothing after them, because hidden grid columns are
            ' left out of the sheet.
            Assert.Equal("", sheet.Cell(1, 18).GetString())
            Assert.Equal("山田", sheet.Cell(2, 7).GetString())
            Assert.Equal("25,000", sheet.Cell(2, 13).GetString())
        End Using
    End Sub

    <Fact>
    Public Sub CancelledDialogSavesNothing()
        ' A Nothing SaveAs cancels the dialog, so neither format writes a file or reports success.
        Assert.Empty(Export(Function(f) f.Button3, Nothing))
        Assert.Empty(Export(Function(f) f.Button2, Nothing))
        Assert.Empty(Directory.GetFiles(folder))
    End Sub
End Class
