Imports System.Runtime.CompilerServices
Imports RenleTro.Utility

''' <summary>
''' Lets the ArrayEx methods that callers write on an array (Data.AsString(...)) reach ArrayEx.
''' </summary>
<CLSCompliant(False)> Public Module ArrayExtensions
    ''' <summary>
    ''' Only forwards to ArrayEx.AsString, passing Format and Separator unchanged, so any array of a
    ''' formattable type can call it as Data.AsString().
    ''' </summary>
    <Extension()> Public Function AsString(Of T As IFormattable)(ByVal Data() As T, Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = ", ") As String
        Return ArrayEx.AsString(Data, Format, Separator)
    End Function

    ''' <summary>
    ''' Lets the source array be the receiver: Src.PutInReverse(Dst, Index) is the same as
    ''' ArrayEx.PutInReverse(Src, Dst, Index).
    ''' </summary>
    <Extension()> Public Sub PutInReverse(Of T)(ByVal SrcArray() As T, ByVal DstArray() As T, ByVal DstIndex As Integer)
        ArrayEx.PutInReverse(SrcArray, DstArray, DstIndex)
    End Sub

    ''' <summary>
    ''' Both arrays go to ArrayEx.Concat, each with its own count.
    ''' </summary>
    <Extension()> Public Function Concat(Of T)(ByVal Data1() As T, ByVal Data1Count As Integer, ByVal Data2() As T, ByVal Data2Count As Integer) As T()
        Return ArrayEx.Concat(Data1, Data1Count, Data2, Data2Count)
    End Function
End Module
