' Stands in for the ObjectListView list control (a small replacement written for this program):
' the arguments of its cell events.
Public Class FormatCellEventArgs
    Inherits EventArgs

    Public Property Model As Object
    Public Property ColumnIndex As Integer
    Public Property SubItem As OLVListSubItem
End Class

Public Class ToolTipShowingEventArgs
    Inherits EventArgs

    Public Property Model As Object
    Public Property ColumnIndex As Integer
    Public Property Text As String
End Class

Public Class CellRightClickEventArgs
    Inherits EventArgs

    Public Property Model As Object
    Public Property Column As OLVColumn
    Public Property MenuStrip As ContextMenuStrip
End Class
