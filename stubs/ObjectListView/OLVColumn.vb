' Stands in for the ObjectListView list control (a small replacement written for this program):
' a column whose cells show the model's property named by AspectName, and the cell it fills.
Public Class OLVColumn
    Inherits ColumnHeader

    Public Property AspectName As String
    Public Property CellPadding As Rectangle?
    Public Property HeaderCheckBox As Boolean
    Public Property Groupable As Boolean
End Class

Public Class OLVListSubItem
    Inherits ListViewItem.ListViewSubItem
End Class
