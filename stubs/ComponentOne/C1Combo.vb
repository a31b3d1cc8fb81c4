' Stand-in for ComponentOne's C1Combo (C1.Win.C1List), which NuGet does not serve here. A
' drop-down list bound to a list through DataSource, DisplayMember and ValueMember, whose
' SelectedValue matches as Visual Basic compares (5 matches "5").
Imports System.ComponentModel

Namespace C1List

    Public Enum ComboStyleEnum
        DropdownCombo
        SimpleCombo
        DropdownList
    End Enum

    Public Class C1DisplayColumn
        Public Property Visible As Boolean = True
    End Class

    Public Class C1DisplayColumnCollection
        Private ReadOnly columns As New Dictionary(Of String, C1DisplayColumn)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal name As String) As C1DisplayColumn
            Get
                If Not columns.ContainsKey(name) Then columns(name) = New C1DisplayColumn
                Return columns(name)
            End Get
        End Property
    End Class

    Public Class ListBoxView
        Public ReadOnly Property DisplayColumns As New C1DisplayColumnCollection
    End Class

    Public Class SplitCollection
        Private ReadOnly split As New ListBoxView

        Default Public ReadOnly Property Item(ByVal index As Integer) As ListBoxView
            Get
                Return split
            End Get
        End Property
    End Class

    Public Class C1Combo
        Inherits ComboBox
        Implements ISupportInitialize

        Private _dataSource As IList
        Private _displayMember As String = ""
        Private refilling As Boolean

        Public Property AddItemSeparator As Char
        Public Property AllowColSelect As Boolean
        Public Property Caption As String
        Public Property CharacterCasing As CharacterCasing
        Public Property ColumnHeaders As Boolean
        Public Property ComboStyle As ComboStyleEnum
        Public Property DeadAreaBackColor As Color
        Public Property EditorFont As Font
        Public Property ExtendRightColumn As Boolean
        Public ReadOnly Property Images As New List(Of Image)
        Public Property LimitToList As Boolean
        Public Property MatchEntryTimeout As Long
        Public Property MouseCursor As Cursor
        Public Property RowSubDividerColor As Color
        Public Property PropBag As String
        Public ReadOnly Property Splits As New SplitCollection
        Public Shadows Property ValueMember As String = ""

        Public Shadows Event SelectedValueChanged As EventHandler

        Public Sub New()
            ' ComboStyle is stored but never read, so this list can never be typed into, while
            ' C1Combo's DropdownCombo and SimpleCombo styles let the user type.
            DropDownStyle = ComboBoxStyle.DropDownList
        End Sub

        Public Shadows Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                ' Only an IList binds in this stub. A DataTable or other IListSource fails this
                ' cast, while C1Combo binds such sources too.
                _dataSource = CType(value, IList)
                Refill()
            End Set
        End Property

        Public Shadows Property DisplayMember As String
            Get
                Return _displayMember
            End Get
            Set(value As String)
                _displayMember = value
                Refill()
            End Set
        End Property

        ''' <summary>The chosen item's value, Nothing until a ValueMember is set or when none is chosen.</summary>
        Public Shadows Property SelectedValue As Object
            Get
                If _dataSource Is Nothing OrElse SelectedIndex < 0 OrElse ValueMember = "" Then Return Nothing
                Return Member(_dataSource(SelectedIndex), ValueMember)
            End Get
            Set(value As Object)
                Dim found = -1
                If _dataSource IsNot Nothing Then
                    For i = 0 To _dataSource.Count - 1
                        If CompilerServices.Operators.ConditionalCompareObjectEqual(Member(_dataSource(i), ValueMember), value, False) Then
                            found = i
                            Exit For
                        End If
                    Next
                End If
                SelectedIndex = found
            End Set
        End Property

        Private Sub Refill()
            Dim keep = SelectedIndex
            refilling = True
            Items.Clear()
            If _dataSource IsNot Nothing Then
                For Each row In _dataSource
                    Items.Add(Convert.ToString(Member(row, _displayMember)))
                Next
            End If
            refilling = False
            SelectedIndex = If(Items.Count = 0, -1, Math.Max(0, Math.Min(keep, Items.Count - 1)))
        End Sub

        Private Shared Function Member(ByVal row As Object, ByVal name As String) As Object
            If String.IsNullOrEmpty(name) Then Return row
            Return row.GetType().GetProperty(name).GetValue(row, Nothing)
        End Function

        Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            MyBase.OnSelectedIndexChanged(e)
            If Not refilling Then RaiseEvent SelectedValueChanged(Me, e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
