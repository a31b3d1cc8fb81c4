' Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid), which NuGet does not serve here.
' A WinForms control that keeps C1's row numbering (fixed rows first), reads ColumnInfo and
' StyleInfo in C1's text form, and draws its rows with their styles' colours.
Imports System.ComponentModel

Namespace C1FlexGrid

    Public Enum AllowSortingEnum
        None
        Free
    End Enum

    Public Enum FocusRectEnum
        None
        Light
    End Enum

    Public Enum SelectionModeEnum
        [Default]
        Row
        ListBox
    End Enum

    Public Class CellStyle
        Public ReadOnly Property Name As String
        Public Property ForeColor As Color = Color.Empty
        Public Property BackColor As Color = Color.Empty

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class CellStyleCollection
        Friend ReadOnly List As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The named style, or Nothing when there is none of that name.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As CellStyle
            Get
                Dim style As CellStyle = Nothing
                List.TryGetValue(name, style)
                Return style
            End Get
        End Property
    End Class

    Public Class Row
        Friend ReadOnly Data As New Dictionary(Of Integer, Object)
        Private ReadOnly grid As C1FlexGrid
        Private _style As CellStyle

        Friend Sub New(ByVal grid As C1FlexGrid)
            Me.grid = grid
        End Sub

        Public Property Style As CellStyle
            Get
                Return _style
            End Get
            Set(value As CellStyle)
                _style = value
                grid.Invalidate()
            End Set
        End Property
    End Class

    Public Class RowCollection
        Friend ReadOnly List As New List(Of Row)
        Private ReadOnly grid As C1FlexGrid
        Private _fixed As Integer = 1

        Friend Sub New(ByVal grid As C1FlexGrid)
            Me.grid = grid
            List.Add(New Row(grid))
        End Sub

        Public Property DefaultSize As Integer = 20

        Public Property Count As Integer
            Get
                Return List.Count
            End Get
            Set(value As Integer)
                While List.Count > value
                    List.RemoveAt(List.Count - 1)
                End While
                While List.Count < value
                    List.Add(New Row(grid))
                End While
                grid.Relayout()
            End Set
        End Property

        ''' <summary>The number of fixed (header) rows; more fixed rows than rows adds rows.</summary>
        Public Property Fixed As Integer
            Get
                Return _fixed
            End Get
            Set(value As Integer)
                _fixed = value
                If Count < value Then Count = value
                grid.Invalidate()
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return List(index)
            End Get
        End Property
    End Class

    Public Class Column
        Public Property Caption As String = ""
        Public Property Width As Integer
        Public Property Visible As Boolean = True
    End Class

    Public Class C1FlexGrid
        Inherits Panel
        Implements ISupportInitialize

        Private ReadOnly columns As New List(Of Column)
        Private _columnInfo As String = ""
        Private _styleInfo As String = ""

        Public ReadOnly Property Rows As RowCollection
        Public ReadOnly Property Styles As New CellStyleCollection
        ''' <summary>The selected row, -1 for none.</summary>
        Public Property Row As Integer = -1
        Public Property ExtendLastCol As Boolean
        ''' <summary>
        ''' This is stored only. The stub has no cell editor, so the user can edit no cell, while
        ''' C1FlexGrid edits cells in place when AllowEditing is True.
        ''' </summary>
        Public Property AllowEditing As Boolean = True
        ''' <summary>
        ''' This is never read here, so clicking a header row sorts nothing, while C1FlexGrid with
        ''' AllowSorting set to Free sorts by the clicked column header.
        ''' </summary>
        Public Property AllowSorting As AllowSortingEnum
        Public Property AutoGenerateColumns As Boolean = True
        Public Property AutoResize As Boolean
        Public Property FocusRect As FocusRectEnum
        ''' <summary>
        ''' This is never read here, so a click selects one row in every mode, while C1FlexGrid's
        ''' ListBox mode lets the user select several rows.
        ''' </summary>
        Public Property SelectionMode As SelectionModeEnum

        Public Sub New()
            Rows = New RowCollection(Me)
            DoubleBuffered = True
            AutoScroll = True
            BackColor = SystemColors.Window
        End Sub

        ''' <summary>C1's column layout: "count,fixed,...,default width,Columns:" then index{Key:Value;...} entries.</summary>
        Public Property ColumnInfo As String
            Get
                Return _columnInfo
            End Get
            Set(value As String)
                _columnInfo = If(value, "")
                columns.Clear()
                Dim parts = _columnInfo.Split(New String() {"Columns:"}, StringSplitOptions.None)
                Dim head = parts(0).Split(","c)
                Dim defaultWidth = If(head.Length > 5 AndAlso head(5) <> "", CInt(head(5)), 95)
                For i = 1 To CInt(head(0))
                    columns.Add(New Column With {.Width = defaultWidth})
                Next
                If parts.Length > 1 Then
                    For Each entry In parts(1).Split(ChrW(9)).Where(Function(s) s.Contains("{"))
                        Dim column = columns(CInt(entry.Substring(0, entry.IndexOf("{"c))))
                        For Each pair In Properties(entry)
                            Select Case pair.Key
                                Case "Caption" : column.Caption = pair.Value.Trim(""""c)
                                Case "Width" : column.Width = CInt(pair.Value)
                                Case "Visible" : column.Visible = CBool(pair.Value)
                            End Select
                        Next
                    Next
                End If
                Relayout()
            End Set
        End Property

        ''' <summary>C1's styles: name{Key:Value;...} entries, tab-separated.</summary>
        Public Property StyleInfo As String
            Get
                Return _styleInfo
            End Get
            Set(value As String)
                _styleInfo = If(value, "")
                Dim colours As New ColorConverter
                For Each entry In _styleInfo.Split(ChrW(9)).Where(Function(s) s.Contains("{"))
                    Dim style As New CellStyle(entry.Substring(0, entry.IndexOf("{"c)).Trim())
                    For Each pair In Properties(entry)
                        Select Case pair.Key
                            Case "ForeColor" : style.ForeColor = CType(colours.ConvertFromInvariantString(pair.Value), Color)
                            Case "BackColor" : style.BackColor = CType(colours.ConvertFromInvariantString(pair.Value), Color)
                        End Select
                    Next
                    Styles.List(style.Name) = style
                Next
                Invalidate()
            End Set
        End Property

        Private Shared Function Properties(ByVal entry As String) As IEnumerable(Of KeyValuePair(Of String, String))
            Dim inner = entry.Substring(entry.IndexOf("{"c) + 1).TrimEnd("}"c)
            Return inner.Split(";"c).Where(Function(p) p.Contains(":")).Select(
                Function(p) New KeyValuePair(Of String, String)(p.Substring(0, p.IndexOf(":"c)).Trim(), p.Substring(p.IndexOf(":"c) + 1).Trim()))
        End Function

        ''' <summary>Appends a row; the text's tab-separated fields fill its columns from the first.</summary>
        Public Sub AddItem(ByVal item As String)
            Rows.Count += 1
            Dim fields = item.Split(ChrW(9))
            For c = 0 To fields.Length - 1
                SetData(Rows.Count - 1, c, fields(c))
            Next
        End Sub

        ''' <summary>A cell's value; a fixed row's cell without one shows its column's caption.</summary>
        Public Function GetData(ByVal row As Integer, ByVal col As Integer) As Object
            Dim value As Object = Nothing
            If Rows(row).Data.TryGetValue(col, value) Then Return value
            If row < Rows.Fixed AndAlso col < columns.Count Then Return columns(col).Caption
            Return Nothing
        End Function

        Public Function SetData(ByVal row As Integer, ByVal col As Integer, ByVal data As Object) As Boolean
            Rows(row).Data(col) = data
            Invalidate()
            Return True
        End Function

        Friend Sub Relayout()
            AutoScrollMinSize = New Size(0, Rows.Count * Rows.DefaultSize)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim r = (e.Y - AutoScrollPosition.Y) \ Rows.DefaultSize
            If r >= Rows.Fixed AndAlso r < Rows.Count Then
                ' The selection moves without raising any event, while C1FlexGrid raises its
                ' selection-change events when the user moves to another row. A Row set from code
                ' is not repainted here until something else invalidates the grid.
                Row = r
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim shown = Enumerable.Range(0, columns.Count).Where(Function(c) columns(c).Visible).ToList()
            For r = 0 To Rows.Count - 1
                Dim y = r * Rows.DefaultSize + AutoScrollPosition.Y
                If y + Rows.DefaultSize < 0 OrElse y > Height Then Continue For
                Dim style = Rows(r).Style
                Dim back = If(r < Rows.Fixed, SystemColors.Control, If(r = Row, SystemColors.Highlight, If(style Is Nothing OrElse style.BackColor.IsEmpty, BackColor, style.BackColor)))
                Dim fore = If(r = Row AndAlso r >= Rows.Fixed, SystemColors.HighlightText, If(style Is Nothing OrElse style.ForeColor.IsEmpty, ForeColor, style.ForeColor))
                Dim x = 0
                For n = 0 To shown.Count - 1
                    Dim w = If(n = shown.Count - 1 AndAlso ExtendLastCol, Math.Max(columns(shown(n)).Width, Width - x), columns(shown(n)).Width)
                    Dim cell As New Rectangle(x, y, w, Rows.DefaultSize)
                    Using brush As New SolidBrush(back)
                        e.Graphics.FillRectangle(brush, cell)
                    End Using
                    e.Graphics.DrawRectangle(SystemPens.ControlLight, cell)
                    TextRenderer.DrawText(e.Graphics, CStr(If(GetData(r, shown(n)), "")), Font, cell, fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                    x += w
                Next
            Next
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
