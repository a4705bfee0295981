Option Explicit On
Option Infer Off
Option Strict On



Namespace Utility

    Public Class ArrayEx

        ''' <summary>
        ''' Equality follows Compare. Two Nothing arrays are equal, but a Nothing array and an empty
        ''' array are not.
        ''' </summary>
        Public Overloads Shared Function Equals(Of T As IComparable(Of T))(ByVal Data1() As T, ByVal Data2() As T) As Boolean
            Return (Compare(Data1, Data2) = 0)
        End Function

        ''' <summary>
        ''' Returns a copy of the array given in Array.
        ''' </summary>
        Public Overloads Shared Function Clone(Of T)(ByVal Array() As T) As T()
            If Array Is Nothing Then Return Nothing
            ' An empty input gives 0 To -1, which is an empty array. For reference types, the
            ' elements are copied as references, not cloned.
            Dim ReturnArray(0 To Array.Length - 1) As T

            System.Array.Copy(Array, 0, ReturnArray, 0, ReturnArray.Length)

            Return ReturnArray
        End Function


        ''' <summary>
        ''' Compares two arrays of bytes and returns 0 if they are equal.
        ''' </summary>
        Overloads Shared Function Compare(Of T As IComparable(Of T))(ByVal Data1() As T, ByVal Data2() As T) As Integer
            'If the arrays are equal this is allot faster to discover then an element wise comparison.
            If Data1 Is Data2 Then Return 0

            ' A Nothing array sorts before any array, including an empty one. Two Nothing arrays
            ' were already found equal above.
            If Data1 Is Nothing Then Return -1
            If Data2 Is Nothing Then Return 1

            Dim CompareTo As Integer = [Math].Min(Data1.Length, Data2.Length)

            For I As Integer = 0 To CompareTo - 1
                Dim CompareResult As Integer = Data1(I).CompareTo(Data2(I))
                'If the bytes do not match, return which is less than the other.
                If CompareResult <> 0 Then Return CompareResult
            Next I

            'If we are here both arrays are equal up until the shortest element in the array.
            'Return which array is longer.
            If Data1.Length < Data2.Length Then Return -1
            ' When one array is a prefix of the other, the shorter one sorts first: {1, 2} against
            ' {1, 2, 3} gives -1.
            If Data1.Length > Data2.Length Then Return 1

            'Arrays are equal.
            Return 0
        End Function

        ''' <summary>
        ''' Copys a whole array into a revrsed order destination array.
        ''' </summary>
        Overloads Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
            ' DstArray must hold at least SrcArray.Length elements. Any elements past that length
            ' stay as they were and are not reversed.
            System.Array.Copy(SrcArray, DstArray, SrcArray.Length)
            System.Array.Reverse(DstArray, 0, SrcArray.Length)
        End Sub

        ''' <summary>
        ''' Copys some of an array to a revrsed order destination array.
        ''' </summary>
        Overloads Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T, ByVal Length As Integer)
            System.Array.Copy(SrcArray, DstArray, Length)
            System.Array.Reverse(DstArray, 0, Length)
        End Sub

        ''' <summary>
        ''' Copys some of an array from a specified index to a destination array to a specified index and reverses the destination 
        ''' array from the index to the index + the length.
        ''' </summary>
        Overloads Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByVal SrcIndex As Integer, ByRef DstArray() As T, ByVal DstIndex As Integer, ByVal Length As Integer)
            System.Array.Copy(SrcArray, SrcIndex, DstArray, DstIndex, Length)
            ' Only the copied range is reversed. Copying {1, 2, 3} to index 1 of a five-element
            ' array gives {_, 3, 2, 1, _}, and the other slots are untouched.
            System.Array.Reverse(DstArray, DstIndex, Length)
        End Sub

        ''' <summary>
        ''' Copies a portion of the array from the given index for the given length.
        ''' </summary>
        Public Overloads Shared Function GetSubset(Of T)(ByVal Array() As T, ByVal Index As Integer, ByVal Length As Integer) As T()
            If Array Is Nothing Then Return Nothing

            ' Length 0 gives an empty array. If Index + Length runs past the source, Array.Copy
            ' throws.
            Dim ReturnArray(0 To Length - 1) As T

            System.Array.Copy(Array, Index, ReturnArray, 0, Length)


            Return ReturnArray
        End Function

        ''' <summary>
        ''' Takes an array and returns a new array with the order in reverse.
        ''' If Array is Nothing the function will return Nothing.
        ''' </summary>
        Public Overloads Shared Function GetInReverse(Of T)(ByVal Array() As T) As T()
            If Array Is Nothing Then Return Nothing
            Return GetInReverse(Array, 0, Array.Length)
        End Function

        ''' <summary>
        ''' Takes an array and returns a new array of the length specified with the order in reverse.
        ''' If Array is Nothing the function will return Nothing.
        ''' </summary>
        Public Overloads Shared Function GetInReverse(Of T)(ByVal Array() As T, ByVal Length As Integer) As T()
            If Array Is Nothing Then Return Nothing
            Return GetInReverse(Array, 0, Length)
        End Function

        ''' <summary>
        ''' Takes an array and returns a new array of the length specified in the order has been reversed and begins at the
        ''' specified index.
        ''' If Array is Nothing the function will return Nothing.
        ''' </summary>
        Public Overloads Shared Function GetInReverse(Of T)(ByVal Array() As T, ByVal Index As Integer, ByVal Length As Integer) As T()
            If Array Is Nothing Then Return Nothing

            Dim ReturnArray(0 To Length - 1) As T

            ' The reversal happens in the new array, so the source is not changed. {1, 2, 3, 4}
            ' with Index 1 and Length 2 gives {3, 2}.
            CopyAndReverse(Array, Index, ReturnArray, 0, Length)

            Return ReturnArray
        End Function

        ''' <summary>
        ''' Copys an entire array into a destination array at the given index, reversing the order of the bytes copied into the destination array.
        ''' </summary>
        Public Overloads Shared Sub PutInReverse(Of T)(ByVal SrcArray() As T, ByVal DstArray() As T, ByVal DstIndex As Integer)
            ' DstArray must have room for DstIndex + SrcArray.Length elements, or the copy throws.
            CopyAndReverse(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
        End Sub

        ''' <summary>
        ''' Extends the first array bye the length of the second array and copies the conents of the 
        ''' second array to the extension of the first array.
        ''' </summary>
        Public Overloads Shared Sub Append(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
            If SrcArray Is Nothing Then Return                                  'If SrcArray is nothing, return.
            ' An empty source leaves DstArray exactly as passed, even if it is Nothing.
            If SrcArray.Length = 0 Then Return                                  'If SrcArray contains no bytes then there is no need to copy.
            If DstArray Is Nothing Then DstArray = New T() {}                   'If DstArray is nothing, initialize it to an empty array.
            Dim SrcArrayCopyIndex As Integer = DstArray.Length                     'Caclulat the index to copy SrcArray to.

            ' ReDim Preserve allocates a larger array and keeps the old elements. The new array
            ' reaches the caller through ByRef.
            ReDim Preserve DstArray(0 To DstArray.Length + SrcArray.Length - 1) 'Redimension the array
            Array.Copy(SrcArray, 0, DstArray, SrcArrayCopyIndex, SrcArray.Length)   'Copy SrcArray to DstArray
        End Sub

        ''' <summary>
        ''' Preforms a copy array and reverse the cpied array for each byte in SrcArray to the extension of DstArray.
        ''' </summary>
        Public Overloads Shared Sub AppendAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
            If SrcArray Is Nothing Then Return                                  'If SrcArray is nothing, return.
            If DstArray Is Nothing Then DstArray = New T() {}                   'If DstArray is nothing, initialize it to an empty array.
            Dim SrcArrayCopyIndex As Integer = DstArray.Length                     'Caclulat the index to copy SrcArray to.
            ReDim Preserve DstArray(0 To DstArray.Length + SrcArray.Length - 1) 'Redimension the array
            CopyAndReverse(SrcArray, 0, DstArray, SrcArrayCopyIndex, SrcArray.Length)   'Copy to DstArray
        End Sub

        ''' <summary>
        ''' Returns a new array containing the values in Data2 appended to the end of Data1.
        ''' </summary>
        Public Overloads Shared Function Concat(Of T)(ByVal Value1 As T, ByVal Data2() As T) As T()
            Dim Data1() As T = New T() {}
            ' Only a Nothing reference is left out. A value-type T is never Nothing here, so its
            ' default value is always kept as the first element.
            If Value1 IsNot Nothing Then Data1 = New T(0) {Value1}
            If Data2 Is Nothing Then Return Data1
            Return JoinArrays(Data1, Data1.Length, Data2, Data2.Length)
        End Function

        ''' <summary>
        ''' Returns a new array containing the values in Data2 appended to the end of Data1.
        ''' </summary>
        Public Overloads Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Value2 As T) As T()
            If Data1 Is Nothing Then Data1 = New T() {}
            Dim Data2() As T = New T() {}
            If Value2 IsNot Nothing Then Data2 = New T(0) {Value2}
            Return JoinArrays(Data1, Data1.Length, Data2, Data2.Length)
        End Function

        ''' <summary>
        ''' Returns a new array containing the values in Data2 appended to the end of Data1.
        ''' </summary>
        Public Overloads Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data2() As T) As T()
            If Data1 Is Nothing Then Data1 = New T() {}
            If Data2 Is Nothing Then Data2 = New T() {}
            Return JoinArrays(Data1, Data1.Length, Data2, Data2.Length)
        End Function

        ''' <summary>
        ''' Joins three arrays.
        ''' </summary>
        Public Overloads Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data2() As T, ByVal Data3() As T) As T()
            ' The Data1 and Data2 join is built as an intermediate array first. A Nothing array
            ' counts as empty at each step.
            Return Concat(Concat(Data1, Data2), Data3)
        End Function


        ''' <summary>
        ''' Returns a new array with Data1 and Data2 joined.
        ''' </summary>
        Public Overloads Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
            If Data1 Is Nothing Then Data1 = New T() {}
            If Data2 Is Nothing Then Data2 = New T() {}
            ' Only the upper bound is checked here. A count takes a prefix: Data1Count 2 with {a,
            ' b, c} keeps a and b.
            If Data1Count > Data1.Length Then Throw New ArgumentOutOfRangeException("Data1Count", Data1Count, "Data1Count Excedes Data1.Length.")
            If Data2Count > Data2.Length Then Throw New ArgumentOutOfRangeException("Data2Count", Data2Count, "Data2Count Excedes Data2.Length.")

            Return JoinArrays(Data1, Data1Count, Data2, Data2Count)
        End Function

        ''' <summary>
        ''' Callers must keep each count within its array's length. Data1Count 2 and Data2Count 3
        ''' give a five-element array, with Data2 starting at index 2.
        ''' </summary>
        Private Shared Function JoinArrays(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
            'Allocate a new array.
            Dim ReturnArray(0 To Data1Count + Data2Count - 1) As T

            'Copy over the arrays.
            Array.Copy(Data1, 0, ReturnArray, 0, Data1Count)
            ' Data2 starts right after the Data1Count elements taken from Data1, not after all of
            ' Data1.
            Array.Copy(Data2, 0, ReturnArray, Data1Count, Data2Count)

            Return ReturnArray
        End Function

        ''' <summary>
        ''' Returns a new array with Data1 and Data2 joined.
        ''' Deprecated method of this function, use: Concat
        ''' </summary>
        <Obsolete("The Join method is deprecated, use Concat instead.")> _
        Public Shared Function Join(Of T)(ByVal Data1() As T, ByVal Data2() As T) As T()
            Return Concat(Data1, Data2)
        End Function

        ''' <summary>
        ''' Returns a new array with Data1 and Data2 joined.
        ''' Deprecated method of this function, use: Concat
        ''' </summary>
        <Obsolete("The Join method is deprecated, use Concat instead.")> _
        Public Shared Function Join(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
            Return Concat(Data1, Data1Count, Data2, Data2Count)
        End Function

        Public Overloads Shared Function Format(Of T)(ByVal CompositeFormat As String, ByVal Data() As T, Optional ByVal Separator As String = ", ") As String
            If Data Is Nothing OrElse Data.Length = 0 Then Return ""
            ' A Nothing separator becomes empty, so the length check below skips the trimming.
            If Separator Is Nothing Then Separator = ""

            Dim ReturnString As String = ""

            For I As Integer = 0 To Data.Length - 1
                ReturnString &= String.Format(CompositeFormat, Data(I)) & Separator
            Next I

            ' This removes the separator added after the last element: {1, 2} with ", " builds "1,
            ' 2, " and returns "1, 2".
            If Separator.Length > 0 Then ReturnString = ReturnString.Substring(0, ReturnString.Length - Separator.Length)

            Return ReturnString
        End Function


        ''' <summary>
        ''' Returns a string representation of an array in the format of 1, 2, 3, 4 or 1.23, 2.23, 3.23.
        ''' </summary>
        Public Overloads Shared Function AsString(Of T As IFormattable)(ByVal Data() As T, Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = ", ") As String
            If Data Is Nothing OrElse Data.Length = 0 Then Return ""
            If Separator Is Nothing Then Separator = ""

            Dim ReturnString As String = ""

            For I As Integer = 0 To Data.Length - 1
                ' A Nothing provider makes each element format with the current culture. For
                ' example, decimals may print with a comma.
                ReturnString &= Data(I).ToString(Format, Nothing) & Separator
            Next I

            If Separator.Length > 0 Then ReturnString = ReturnString.Substring(0, ReturnString.Length - Separator.Length)

            Return ReturnString
        End Function

        ''' <summary>
        ''' Returns a string representation of an array in the format of {&amp;HXX, &amp;HXX, &amp;HXX}.
        ''' Suitable for copying to Visual Basic source code.
        ''' </summary>
        Public Overloads Shared Function AsVBHexArrayString(Of T As IFormattable)(ByVal Data() As T) As String
            ' Nothing or an empty array gives an empty string, not "{}".
            If Data Is Nothing OrElse Data.Length = 0 Then Return ""

            Dim Separator As String = ", "
            ' X2 pads to at least two digits, but larger values print all their digits: 10 gives
            ' &H0A and 300 gives &H12C.
            Dim FormatString As String = "X2"
            Dim ReturnString As String = "{"

            For I As Integer = 0 To Data.Length - 1
                ReturnString &= "&H" & Data(I).ToString(FormatString, Nothing) & Separator
            Next I

            If Separator.Length > 0 Then ReturnString = ReturnString.Substring(0, ReturnString.Length - Separator.Length)

            Return ReturnString & "}"
        End Function

    End Class

End Namespace
