' Stands in for the ObjectListView list control (a small replacement written for this program):
' a ListView that shows one row per model, reading each column's AspectName by reflection.

Public Class ObjectListView
    Inherits ListView
    Implements ComponentModel.ISupportInitialize

    Private mObjects As IEnumerable
    Private mTip As New ToolTip()
    Private mTipCell As ListViewItem.ListViewSubItem

    Public Event FormatCell As EventHandler(Of FormatCellEventArgs)
    Public Event ToolTipShowing As EventHandler(Of ToolTipShowingEventArgs)
    Public Event CellRightClick As EventHandler(Of CellRightClickEventArgs)

    ''' <summary>
    ''' This stub never reads it: rows are shown and filled from Columns only, where ObjectListView
    ''' builds the columns it shows from the visible ones in AllColumns.
    ''' </summary>
    Public ReadOnly Property AllColumns As New List(Of OLVColumn)
    Public Property UseCellFormatEvents As Boolean
    Public Property TintSortColumn As Boolean
    ' Ignored: the ListView draws its rows itself.
    Public Shadows Property OwnerDraw As Boolean

    ''' <summary>
    ''' With several rows selected this gives the first one's model, where ObjectListView gives
    ''' Nothing unless exactly one row is selected.
    ''' </summary>
    Public ReadOnly Property SelectedObject As Object
        Get
            If SelectedItems.Count = 0 Then Return Nothing
            Return SelectedItems(0).Tag
        End Get
    End Property

    Public Sub SetObjects(ByVal objects As IEnumerable)
        mObjects = objects
        BuildList()
    End Sub

    Public Sub ClearObjects()
        mObjects = Nothing
        Items.Clear()
    End Sub

    ' Rows are updated in place, so the selected models stay selected.
    Public Sub BuildList()
        Dim selected As New List(Of Object)
        For Each item As ListViewItem In SelectedItems
            selected.Add(item.Tag)
        Next
        BeginUpdate()
        Dim row As Integer = 0
        If mObjects IsNot Nothing Then
            For Each model As Object In mObjects
                If row = Items.Count Then Items.Add(NewRow())
                FillRow(Items(row), model)
                Items(row).Selected = selected.Contains(model)
                row += 1
            Next
        End If
        While Items.Count > row
            Items.RemoveAt(row)
        End While
        EndUpdate()
    End Sub

    Private Function NewRow() As ListViewItem
        Dim cells(Math.Max(Columns.Count, 1) - 1) As ListViewItem.ListViewSubItem
        For c As Integer = 0 To cells.Length - 1
            cells(c) = New OLVListSubItem()
        Next
        Return New ListViewItem(cells, -1) With {.UseItemStyleForSubItems = False}
    End Function

    Private Sub FillRow(ByVal item As ListViewItem, ByVal model As Object)
        item.Tag = model
        For c As Integer = 0 To Columns.Count - 1
            Dim cell As OLVListSubItem = item.SubItems(c)
            cell.Text = GetAspect(model, TryCast(Columns(c), OLVColumn))
            cell.ForeColor = ForeColor
            cell.BackColor = BackColor
            If UseCellFormatEvents Then
                RaiseEvent FormatCell(Me, New FormatCellEventArgs With {.Model = model, .ColumnIndex = c, .SubItem = cell})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only a single public property name is read here, where ObjectListView also follows dotted
    ''' paths and reads fields and parameterless methods.
    ''' </summary>
    Private Shared Function GetAspect(ByVal model As Object, ByVal column As OLVColumn) As String
        If model Is Nothing OrElse column Is Nothing OrElse String.IsNullOrEmpty(column.AspectName) Then Return ""
        Dim prop = model.GetType().GetProperty(column.AspectName)
        Dim value As Object = If(prop Is Nothing, Nothing, prop.GetValue(model, Nothing))
        Return If(value Is Nothing, "", value.ToString())
    End Function

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim hit = HitTest(e.Location)
        If hit.SubItem Is mTipCell Then Return
        mTipCell = hit.SubItem
        mTip.Hide(Me)
        If mTipCell Is Nothing Then Return
        Dim args As New ToolTipShowingEventArgs With {.Model = hit.Item.Tag, .ColumnIndex = hit.Item.SubItems.IndexOf(mTipCell)}
        RaiseEvent ToolTipShowing(Me, args)
        If args.Text IsNot Nothing Then mTip.Show(args.Text, Me, e.X + 12, e.Y + 20)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        mTipCell = Nothing
        mTip.Hide(Me)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button <> MouseButtons.Right Then Return
        Dim hit = HitTest(e.Location)
        Dim args As New CellRightClickEventArgs
        If hit.Item IsNot Nothing Then args.Model = hit.Item.Tag
        If hit.SubItem IsNot Nothing Then args.Column = TryCast(Columns(hit.Item.SubItems.IndexOf(hit.SubItem)), OLVColumn)
        RaiseEvent CellRightClick(Me, args)
        If args.MenuStrip IsNot Nothing Then args.MenuStrip.Show(Me, e.Location)
    End Sub

    Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
    End Sub
End Class
