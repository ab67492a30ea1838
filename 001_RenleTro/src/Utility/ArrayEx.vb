Namespace Utility
''' <summary>
''' Array utility methods that extend System.Array
''' </summary>
<CLSCompliant(False)> Public Class ArrayEx
#Region "Public Methods"
#Region "Comparison"
    ''' <summary>Deep compares the contents of two arrays to determine of they are equal in value.</summary>
    ''' <typeparam name="T">The array data type, must be of type System.IComparable(T).</typeparam>
    ''' <param name="Data1">The first array to compare.</param>
    ''' <param name="Data2">The second array to compare.</param>
    ''' <returns>True if the contents of the two arrays are equal, False otherwise.</returns>
    Public Shared Function [Equals](Of T As IComparable(Of T))(ByVal Data1() As T, ByVal Data2() As T) As Boolean
        ' Two Nothing arrays count as equal, but Nothing and an empty array do not, because
        ' Compare returns -1.
        Return (Compare(Data1, Data2) = 0)
    End Function

    ''' <summary>
    ''' Deep compares the contents of two arrays to determine their relative values.
    ''' </summary>
    ''' <typeparam name="T">The array data type, must be of type System.IComparable(T).</typeparam>
    ''' <param name="Data1">The first array to compare.</param>
    ''' <param name="Data2">The second array to compare.</param>
    ''' <returns>Less than 0 if 'Data1' is less than 'Data2', 0 if they are equal, greater than 0 if 'Data2' is less than 'Data1'.</returns>
    Public Shared Function Compare(Of T As IComparable(Of T))(ByVal Data1() As T, ByVal Data2() As T) As Integer
        Dim rtnVal As Integer

        ' Quick comparison if objects have the same reference
        If (Data1 Is Data2) Then
            Return 0
        End If

        ' If Data1 is Nothing then Data1 is less than Data2
        If (Data1 Is Nothing) Then
            Return -1
        End If

        ' If Data2 is Nothing then Data1 is greater than Data2
        If (Data2 Is Nothing) Then
            Return 1
        End If

        ' Compare the data values
        For Index As Integer = 0 To Math.Min(Data1.Length, Data2.Length) - 1
            rtnVal = Data1(Index).CompareTo(Data2(Index))
            If (rtnVal <> 0) Then
                Return rtnVal
            End If
        Next

        ' If Data1 is shorter than Data2 the it is less than Data2
        If (Data1.Length < Data2.Length) Then
            Return -1
        End If

        ' If Data2 is shorter than Data1 then Data1 is greater than Data2
        If (Data1.Length > Data2.Length) Then
            Return 1
        End If

        ' No differences found, return 0
        Return 0
    End Function
#End Region

#Region "Clone"
    Public Shared Function Clone(Of T)(ByVal Array() As T) As T()
        If (Array Is Nothing) Then
            Return Nothing
        End If

        Dim NewArray(Array.Length - 1) As T
        ' This is a shallow copy, so reference-type elements are shared with the source.
        System.Array.Copy(Array, 0, NewArray, 0, NewArray.Length)
        Return NewArray
    End Function
#End Region

#Region "Copy and Copy-Revsersed methods"
    ' Length
    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
        ' DstArray must hold at least SrcArray.Length elements. Only that prefix is reversed, for
        ' example {1,2,3} becomes {3,2,1,...}.
        System.Array.Copy(SrcArray, DstArray, SrcArray.Length)
        System.Array.Reverse(DstArray, 0, SrcArray.Length)
    End Sub

    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T, ByVal Length As Integer)
        System.Array.Copy(SrcArray, DstArray, Length)
        System.Array.Reverse(DstArray, 0, Length)
    End Sub

    ' Index and Length
    Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray() As T, ByVal SrcIndex As Integer, ByRef DstArray() As T, ByVal DstIndex As Integer, ByVal Length As Integer)
        ' Only the destination span is reversed, and the source is left untouched.
        System.Array.Copy(SrcArray, SrcIndex, DstArray, DstIndex, Length)
        System.Array.Reverse(DstArray, DstIndex, Length)
    End Sub
#End Region

#Region "Create or Remove Subset"
    Public Shared Function GetSubset(Of T)(ByVal Array() As T, ByVal Index As Integer, ByVal Length As Integer) As T()
        If (Array Is Nothing) Then
            Return Nothing
        End If

        ' A Length of 0 gives an empty array. If Index+Length runs past the source, Array.Copy
        ' throws.
        Dim subset(Length - 1) As T
        System.Array.Copy(Array, Index, subset, 0, Length)
        Return subset
    End Function
#End Region

#Region "Get in Reverse methods"
    Public Shared Function GetInReverse(Of T)(ByVal Array() As T) As T()
        If (Array Is Nothing) Then
            Return Nothing
        End If

        Return GetInReverse(Of T)(Array, 0, Array.Length)
    End Function

    Public Shared Function GetInReverse(Of T)(ByVal Array() As T, ByVal Length As Integer) As T()
        If (Array Is Nothing) Then
            Return Nothing
        End If

        Return GetInReverse(Of T)(Array, 0, Length)
    End Function

    Public Shared Function GetInReverse(Of T)(ByVal Array() As T, ByVal Index As Integer, ByVal Length As Integer) As T()
        If (Array Is Nothing) Then
            Return Nothing
        End If

        Dim ReversedArray(Length - 1) As T
        CopyAndReverse(Of T)(Array, Index, ReversedArray, 0, Length)
        Return ReversedArray
    End Function
#End Region

#Region "Put in Reverse methods"
    Public Shared Sub PutInReverse(Of T)(ByVal SrcArray() As T, ByVal DstArray() As T, ByVal DstIndex As Integer)
        ' For example, {1,2,3} placed at index 2 of a five-element array fills positions 2-4 with
        ' 3,2,1.
        CopyAndReverse(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
    End Sub
#End Region

#Region "Append methods"
    Public Shared Sub Append(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
        ' DstArray.Length is read first, so a Nothing DstArray throws.
        Dim DstIndex As Integer = DstArray.Length
        ' ReDim Preserve allocates a new array and rebinds the caller's ByRef variable. Other
        ' references to the old array do not see the appended items.
        ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
        System.Array.Copy(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
    End Sub

    Public Shared Sub AppendAndReverse(Of T)(ByVal SrcArray() As T, ByRef DstArray() As T)
        Dim DstIndex As Integer = DstArray.Length
        ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
        CopyAndReverse(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
    End Sub
#End Region

#Region "Concatenation methods"
    ''' <summary>Concatenation of two objects.</summary>
    ''' <typeparam name="T">The array type, could also be thought of as the object type.</typeparam>
    ''' <param name="Value1">The first object to concatenate.</param>
    ''' <param name="Data2">The second object to concatenate.</param>
    ''' <returns>A new array containing the contents of the two source objects.</returns>
    Public Shared Function Concat(Of T)(ByVal Value1 As T, ByVal Data2() As T) As T()
        Dim Data1() As T = New T() {}

        ' A Nothing reference value adds no element here. For value types this test is always
        ' true.
        If (Value1 IsNot Nothing) Then
            Data1 = New T() {Value1}
        End If

        ' When Data2 is Nothing the result always has exactly one element, {Value1}, even if
        ' Value1 is Nothing.
        If (Data2 Is Nothing) Then
            Return New T() {Value1}
        End If

        Return DoConcat(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    ''' <summary>Concatenation of an object and an array.</summary>
    ''' <typeparam name="T">The array type, could also be thought of as the object type.</typeparam>
    ''' <param name="Data1">The array to concatenate.</param>
    ''' <param name="Value2">The object to concatenate.</param>
    ''' <returns>A new array containing the contents of the two source objects.</returns>
    Public Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Value2 As T) As T()
        If (Data1 Is Nothing) Then
            Data1 = New T() {}
        End If

        Dim Data2 As T() = New T() {}
        If (Value2 IsNot Nothing) Then
            Data2 = New T() {Value2}
        End If

        Return DoConcat(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    ''' <summary>Concatenation of two arrays.</summary>
    ''' <typeparam name="T">The array type.</typeparam>
    ''' <param name="Data1">The first array to concatenate.</param>
    ''' <param name="Data2">The second array to concatenate.</param>
    ''' <returns>A new array containing the contents of the two source arrays.</returns>
    Public Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data2() As T) As T()
        If (Data1 Is Nothing) Then
            Data1 = New T() {}
        End If

        If (Data2 Is Nothing) Then
            Data2 = New T() {}
        End If

        Return DoConcat(Data1, Data1.Length, Data2, Data2.Length)
    End Function

    ''' <summary>Concatenation of three arrays.</summary>
    ''' <typeparam name="T">The array type.</typeparam>
    ''' <param name="Data1">The first array to concatenate.</param>
    ''' <param name="Data2">The second array to concatenate.</param>
    ''' <param name="Data3">The third array to concatenate.</param>
    ''' <returns>A new array containing the combined contents of the three source arrays.</returns>
    Public Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data2() As T, ByVal Data3() As T) As T()
        ' Nothing arrays are handled as empty by the two-array overload.
        Return Concat(Of T)(Concat(Data1, Data2), Data3)
    End Function

    ''' <summary>Concatenation of subsets of two arrays.</summary>
    ''' <typeparam name="T">The array type.</typeparam>
    ''' <param name="Data1">The first array to concatenate.</param>
    ''' <param name="Data1Count">The number of elements to concatenate from Data1, starting with the first.</param>
    ''' <param name="Data2">The second array to concatenate.</param>
    ''' <param name="Data2Count">The number of elements to concatenate from Data2, starting with the first.</param>
    ''' <returns>A new array containing the combined contents.</returns>
    Public Shared Function Concat(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
        If (Data1 Is Nothing) Then
            Data1 = New T() {}
        End If

        If (Data2 Is Nothing) Then
            Data2 = New T() {}
        End If

        ' Only the upper bound is checked here. Negative counts fail later in DoConcat's
        ' allocation or copy.
        If (Data1Count > Data1.Length) Then
            Throw New ArgumentOutOfRangeException("Data1Count", Data1Count, "Data1Count must be less than or equal to length of Data1")
        End If

        If (Data2Count > Data2.Length) Then
            Throw New ArgumentOutOfRangeException("Data2Count", Data2Count, "Data2Count must be less than or equal to length of Data2")
        End If

        Return DoConcat(Data1, Data1Count, Data2, Data2Count)
    End Function

    Private Shared Function DoConcat(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
        ' The result size is Data1Count+Data2Count. For example, counts 3 and 2 give five
        ' elements, with Data2 starting at index 3, and 0 and 0 give an empty array.
        Dim NewArray(Data1Count + Data2Count - 1) As T
        System.Array.Copy(Data1, 0, NewArray, 0, Data1Count)
        System.Array.Copy(Data2, 0, NewArray, Data1Count, Data2Count)

        Return NewArray
    End Function

    ' Deprecated "Join" methods
    <Obsolete("The Join method is deprecated, use Concat instead.")>
    Public Shared Function Join(Of T)(ByVal Data1() As T, ByVal Data2() As T) As T()
        Return Concat(Data1, Data2)
    End Function
    <Obsolete("The Join method is deprecated, use Concat instead.")>
    Public Shared Function Join(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
        Return Concat(Data1, Data1Count, Data2, Data2Count)
    End Function

#End Region

#Region "String formatting methods"
    ''' <summary>
    ''' CompositeFormat is applied to each element separately. For example, {1,255} with "{0:X2}"
    ''' and ", " gives "01, FF".
    ''' </summary>
    Public Shared Function Format(Of T)(ByVal CompositeFormat As String, ByVal Data() As T, Optional ByVal Separator As String = ", ") As String
        If ((Data Is Nothing) OrElse (Data.Length = 0)) Then
            Return ""
        End If

        ' Set 'Separator' to empty string if it came in Nothing
        If (Separator Is Nothing) Then
            Separator = ""
        End If

        ' Build up the string
        Dim ReturnStr As String = ""
        For Index As Integer = 0 To Data.Length - 1
            ReturnStr &= String.Format(CompositeFormat, Data(Index)) & Separator
        Next

        ' Remove the trailing comma
        If (Separator.Length > 0) Then
            ' Only the single trailing separator is removed. An empty separator leaves the joined
            ' text unchanged.
            ReturnStr = ReturnStr.Substring(0, ReturnStr.Length - Separator.Length)
        End If

        ' Return the formatted string
        Return ReturnStr
    End Function

    Public Shared Function AsString(Of T As IFormattable)(ByVal Data() As T, Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = ", ") As String
        If ((Data Is Nothing) OrElse (Data.Length = 0)) Then
            Return ""
        End If

        ' Set 'Separator' to empty string if it came in Nothing
        If (Separator Is Nothing) Then
            Separator = ""
        End If

        ' Build up the string
        Dim ReturnStr As String = ""
        For Index As Integer = 0 To Data.Length - 1
            ' A Nothing format provider uses the current culture, and a Nothing Format gives the
            ' general format.
            ReturnStr &= Data(Index).ToString(Format, Nothing) & Separator
        Next

        ' Remove the trailing comma
        If (Separator.Length > 0) Then
            ReturnStr = ReturnStr.Substring(0, ReturnStr.Length - Separator.Length)
        End If

        ' Return the formatted string
        Return ReturnStr
    End Function
#End Region
#End Region

End Class
End Namespace
