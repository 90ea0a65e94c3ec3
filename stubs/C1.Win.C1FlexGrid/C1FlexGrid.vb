' Stand-in for the commercial C1.Win.C1FlexGrid grid, which no registry serves. It holds only the
' members that TELRIREL calls: it binds a DataTable, styles its columns, shows them in a
' DataGridView and saves the cells as comma-separated text or, through ClosedXML, as an .xlsx sheet.
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Linq
Imports System.Text

Namespace C1.Win.C1FlexGrid

    Public Enum TextAlignEnum
        LeftTop
        CenterTop
        RightTop
    End Enum

    <Flags()>
    Public Enum FileFlags
        None = 0
        IncludeFixedCells = 1
        VisibleOnly = 2
        AsDisplayed = 4
        LoadMergedRanges = 8
        SaveMergedRanges = 16
    End Enum

    Public Enum FileFormatEnum
        TextComma
    End Enum

    Public Class C1FlexGrid
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly view As New DataGridView
        Private table As DataTable

        Public ReadOnly Property Cols As ColumnCollection
        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property PrintParameters As New PrintParameters
        ''' <summary>
        ''' ColumnInfo and StyleInfo are only stored strings in this stub, while C1FlexGrid parses
        ''' them to restore column layout and cell styles.
        ''' </summary>
        Public Property ColumnInfo As String
        Public Property StyleInfo As String

        Public Sub New()
            Cols = New ColumnCollection(view)
            Rows = New RowCollection(view)
            view.Dock = DockStyle.Fill
            view.AutoGenerateColumns = False
            view.ReadOnly = True
            view.AllowUserToAddRows = False
            view.RowHeadersVisible = False
            Controls.Add(view)
        End Sub

        ''' <summary>A DataTable: one column per DataColumn, named and captioned as it.</summary>
        Public Property DataSource As Object
            Get
                Return table
            End Get
            Set(value As Object)
                ' Only a DataTable is accepted here, and any other value throws an invalid cast,
                ' unlike C1FlexGrid, which also binds a DataView, a BindingSource and other list
                ' sources. Also unlike it, no fixed header column is made, so Cols(0) is the first
                ' data column and not the row-header column.
                table = DirectCast(value, DataTable)
                Cols.Clear()
                For Each dc As DataColumn In table.Columns
                    Dim col As Column = Cols.Add()
                    col.Name = dc.ColumnName
                    col.Caption = dc.ColumnName
                    col.DataType = dc.DataType
                    col.View.DataPropertyName = dc.ColumnName
                Next
                view.DataSource = table
                Rows.Count = table.Rows.Count + 1
            End Set
        End Property

        ''' <summary>Fits each visible column to its caption and the texts it shows.</summary>
        Public Sub AutoSizeCols()
            For Each col As Column In Cols
                If col.Visible Then
                    Dim w As Integer = TextRenderer.MeasureText(col.Caption, Font).Width
                    For Each row As String() In Cells(New Column() {col}, True)
                        w = Math.Max(w, TextRenderer.MeasureText(row(0), Font).Width)
                    Next
                    col.Width = w + 8
                End If
            Next
        End Sub

        ''' <summary>
        ''' The format argument is ignored, and the output is always comma-separated text, while
        ''' C1FlexGrid writes the format it is given.
        ''' </summary>
        Public Sub SaveGrid(fileName As String, format As FileFormatEnum, flags As FileFlags, encoding As Encoding)
            Using w As New StreamWriter(fileName, False, encoding)
                w.NewLine = ControlChars.CrLf
                For Each line As String() In Lines(flags)
                    w.WriteLine(String.Join(",", line.Select(AddressOf Quote)))
                Next
            End Using
        End Sub

        ''' <summary>
        ''' printerSettings is ignored in this stub, while C1FlexGrid uses it for the sheet's page
        ''' setup.
        ''' </summary>
        Public Sub SaveExcel(fileName As String, sheetName As String, flags As FileFlags, printerSettings As PrinterSettings)
            Using book As New ClosedXML.Excel.XLWorkbook()
                Dim sheet As ClosedXML.Excel.IXLWorksheet = book.Worksheets.Add(sheetName)
                Dim all As List(Of String()) = Lines(flags)
                For r As Integer = 0 To all.Count - 1
                    For c As Integer = 0 To all(r).Length - 1
                        sheet.Cell(r + 1, c + 1).SetValue(all(r)(c))
                    Next
                Next
                book.SaveAs(fileName)
            End Using
        End Sub

        Private Function Lines(flags As FileFlags) As List(Of String())
            Dim shown As Column() = Cols.Where(Function(c) c.Visible OrElse (flags And FileFlags.VisibleOnly) = 0).ToArray()
            Dim all As New List(Of String())
            If (flags And FileFlags.IncludeFixedCells) <> 0 Then all.Add(shown.Select(Function(c) c.Caption).ToArray())
            all.AddRange(Cells(shown, (flags And FileFlags.AsDisplayed) <> 0))
            Return all
        End Function

        Private Function Cells(shown As Column(), displayed As Boolean) As List(Of String())
            Dim all As New List(Of String())
            If table IsNot Nothing Then
                For Each row As DataRowView In table.DefaultView
                    all.Add(shown.Select(Function(c) c.Text(If(c.View.DataPropertyName = "", Nothing, row(c.Name)), displayed)).ToArray())
                Next
            End If
            Return all
        End Function

        Private Shared Function Quote(s As String) As String
            If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class Column
        Friend ReadOnly View As New DataGridViewTextBoxColumn()
        Private mWidth As Integer
        Private mTextAlign As TextAlignEnum
        Private mTextAlignFixed As TextAlignEnum

        Public Property DataType As Type

        Public Property Name As String
            Get
                Return View.Name
            End Get
            Set(value As String)
                View.Name = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return View.HeaderText
            End Get
            Set(value As String)
                View.HeaderText = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return View.Visible
            End Get
            Set(value As Boolean)
                View.Visible = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return mWidth
            End Get
            Set(value As Integer)
                mWidth = value
                View.Width = Math.Max(value, View.MinimumWidth)
            End Set
        End Property

        Public Property Format As String
            Get
                Return View.DefaultCellStyle.Format
            End Get
            Set(value As String)
                View.DefaultCellStyle.Format = value
            End Set
        End Property

        Public Property TextAlign As TextAlignEnum
            Get
                Return mTextAlign
            End Get
            Set(value As TextAlignEnum)
                mTextAlign = value
                View.DefaultCellStyle.Alignment = ToContent(value)
            End Set
        End Property

        Public Property TextAlignFixed As TextAlignEnum
            Get
                Return mTextAlignFixed
            End Get
            Set(value As TextAlignEnum)
                mTextAlignFixed = value
                View.HeaderCell.Style.Alignment = ToContent(value)
            End Set
        End Property

        Private Shared Function ToContent(value As TextAlignEnum) As DataGridViewContentAlignment
            Select Case value
                Case TextAlignEnum.CenterTop
                    Return DataGridViewContentAlignment.TopCenter
                Case TextAlignEnum.RightTop
                    Return DataGridViewContentAlignment.TopRight
                Case Else
                    Return DataGridViewContentAlignment.TopLeft
            End Select
        End Function

        ''' <summary>The cell's text: as shown (Format applied) or the value's own text.</summary>
        Friend Function Text(value As Object, displayed As Boolean) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim formattable As IFormattable = TryCast(value, IFormattable)
            If displayed AndAlso Format <> "" AndAlso formattable IsNot Nothing Then Return formattable.ToString(Format, Nothing)
            Return value.ToString()
        End Function
    End Class

    Public Class ColumnCollection
        Implements IEnumerable(Of Column)

        Private ReadOnly list As New List(Of Column)
        Private ReadOnly view As DataGridView

        Friend Sub New(view As DataGridView)
            Me.view = view
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                Return list(index)
            End Get
        End Property

        ''' <summary>The column of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As Column
            Get
                Return list.Find(Function(c) c.Name = name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        Public Function Add() As Column
            Dim col As New Column()
            list.Add(col)
            view.Columns.Add(col.View)
            Return col
        End Function

        Friend Sub Clear()
            list.Clear()
            view.Columns.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Column) Implements IEnumerable(Of Column).GetEnumerator
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class RowCollection
        Private ReadOnly view As DataGridView

        Friend Sub New(view As DataGridView)
            Me.view = view
        End Sub

        ''' <summary>
        ''' Count is only a stored number in this stub and does not change the rows shown, unlike
        ''' C1FlexGrid, where setting it adds or removes rows.
        ''' </summary>
        Public Property Count As Integer

        Public Property DefaultSize As Integer
            Get
                Return view.RowTemplate.Height
            End Get
            Set(value As Integer)
                view.RowTemplate.Height = value
            End Set
        End Property
    End Class

    Public Class PrintParameters
        Public ReadOnly Property PrintDocument As New PrintDocument()
    End Class

End Namespace
