Imports System.Text.RegularExpressions

Namespace GS1

''' <summary>
''' Global Trade Item Number (GTIN)
''' </summary>
<CLSCompliant(False)>
Public Class GTIN
    ''' <summary>
    ''' Values are always stored as 14 digits: indicator at position 0, then company prefix, item
    ''' reference, and the check digit at position 13.
    ''' </summary>
    Public Const Length As Integer = 14

    Private mData As String
    Private mCompanyPrefixLength As Integer

    ''' <summary>
    ''' The 14-digit GTIN value, including check digit
    ''' </summary>
    Public ReadOnly Property Data() As String
        Get
            Return Me.mData
        End Get
    End Property

    ''' <summary>
    ''' The length of Company Prefix, such as 1234567 is 7 digits.
    ''' </summary>
    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return Me.mCompanyPrefixLength
        End Get
    End Property
    ''' <summary>
    ''' The first digit of the bar code (0-9)
    ''' </summary>
    Public ReadOnly Property IndicatorDigit() As String
        Get
            Return Me.mData.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' Company Prefix, fixed for a given company (Variable Length)
    ''' </summary>
    Public ReadOnly Property CompanyPrefix() As String
        Get
            Return Me.mData.Substring(1, Me.mCompanyPrefixLength)
        End Get
    End Property

    ''' <summary>
    ''' Item Reference (Variable Length, and part of GTIN Identifier Key)
    ''' </summary>
    Public ReadOnly Property ItemReference() As String
        Get
            ' Company prefix and item reference share the 12 digits between indicator and check
            ' digit. A prefix length of 7 leaves a 5-digit item reference at positions 8 to 12.
            ' Lengths outside 0 to 12 make these properties throw.
            Return Me.mData.Substring(Me.mCompanyPrefixLength + 1, 12 - Me.mCompanyPrefixLength)
        End Get
    End Property

    ''' <summary>
    ''' Calculated last digit of bar code (Check Digit)
    ''' </summary>
    Public ReadOnly Property CheckDigit() As String
        Get
            Return Me.mData.Substring(13, 1)
        End Get
    End Property

    ''' <summary>
    ''' Constructor for a 14-digit GTIN.  The value MUST be a valid GTIN.
    ''' If it is an 8 (GTIN-8) or 12 (UPC_A) digit GTIN, it will return
    ''' a copy that has been padded with leading zeros to 14 bytes.
    ''' Setting HasCheckDigit=False will cause the check-digit to be
    ''' calculate before validation.
    ''' </summary>
    Public Sub New(ByVal Text As String, ByVal CompanyPrefixLength As Integer, Optional ByVal HasCheckDigit As Boolean = True)
        ' Without a check digit the length is counted as if one were appended, so 7, 11, 12 and 13
        ' digits are accepted in that mode.
        Dim l As Integer = Text.Length

        ' Check Length
        If Not HasCheckDigit Then
            l += 1
        End If

        Select Case l
            Case 8, 12, 13, 14
                ' Do Nothing
            Case Else
                Throw New ArgumentException("GTIN Value Length is Invalid (Must be 8, 12, 13, or 14 with Check Digit)", "Text")
        End Select

        ' Make sure is ONLY decimal digits
        If Not Regex.IsMatch(Text, "\A[0-9]+\Z") Then
            Throw New ArgumentException("GTIN Value Is NOT Numberic", "Text")
        End If

        ' Pad out all values to 14 bytes, and check check-digit.
        Dim data As String = Nothing

        ' Padding with leading zeros leaves the check digit unchanged, because zero digits add
        ' nothing to the weighted sum.
        If HasCheckDigit Then
            ' Pad it out with zeros
            data = Text.PadLeft(GTIN.Length, "0")

            ' Make sure the check-digit matches
            If CalcCheckDigit(data.Substring(0, 13)) <> data.Chars(13) Then
                Throw New ArgumentException("GTIN Value Has Invalid Check Digit", "Text")
            End If
        Else
            ' Pad it out with zeros
            data = Text.PadLeft(13, "0")

            ' Concat the check-digit
            data += CalcCheckDigit(data)
        End If

        ' The prefix length is stored as given and only used when the part properties are read.
        mCompanyPrefixLength = CompanyPrefixLength
        mData = data
    End Sub

    ''' <summary>
    ''' Two GTINs with the same digits but a different prefix length compare unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim GTIN As GTIN = TryCast(obj, GTIN)
        If GTIN Is Nothing OrElse
            Not Me.Data.Equals(GTIN.Data) OrElse
            Me.CompanyPrefixLength <> GTIN.CompanyPrefixLength Then
            ' Not a GTIN OR Different Value OR Different Prefix Length
            Return False
        Else
            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return Me.mData
    End Function

    ''' <summary>
    ''' Calculates the 'Check Digit' for the specified String, and returns it, else
    ''' raises an ArgumentOutOfRangeException if the length is not 13.
    ''' </summary>
    Public Shared Function CalcCheckDigit(ByVal GTINBaseStr As String) As Char
        ' Only the length is checked here; the caller must pass decimal digits.
        If GTINBaseStr.Length <> 13 Then Throw New ArgumentOutOfRangeException()
        Return GTIN.CalcGS1CheckDigit(GTINBaseStr)
    End Function

    ''' <summary>
    ''' Calculates the standard modulo-10 check digit for a string of digits.
    ''' </summary>
    Friend Shared Function CalcGS1CheckDigit(ByVal Digits As String) As Char
        Dim Sum As Integer = 0
        Dim Weight As Integer = 3
        ' Weights run 3, 1, 3, ... from the rightmost digit, so leading zeros do not change the
        ' result and one routine serves both GTIN and SSCC. Example: 629104150021 sums to 57,
        ' giving check digit 3.
        For i As Integer = Digits.Length - 1 To 0 Step -1
            Sum += (AscW(Digits.Chars(i)) - AscW("0"c)) * Weight
            Weight = 4 - Weight
        Next
        ' The outer Mod 10 turns a sum ending in 0 into check digit 0 rather than 10.
        Return ChrW(AscW("0"c) + (10 - Sum Mod 10) Mod 10)
    End Function
End Class

End Namespace
