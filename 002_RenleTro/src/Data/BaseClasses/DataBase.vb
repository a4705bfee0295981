Namespace Data.BaseClasses
    Public NotInheritable Class DataBase
        ''' <summary>
        ''' Copies the elements into a new list; a Nothing array throws ArgumentNullException.
        ''' </summary>
        Public Shared Function ToArrayList(ByVal Values As UInt16()) As List(Of UInt16)
            Return New List(Of UInt16)(Values)
        End Function
    End Class
End Namespace
