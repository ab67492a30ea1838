Imports System.Text.RegularExpressions

Namespace GS1

''' <summary>
''' Serial Shipping Container Code (SSCC)
''' </summary>
''' <remarks>
''' http://www.gs1.org/docs/gsmp/barcodes/GS1_General_Specifications.pdf
''' </remarks>
<CLSCompliant(False)>
Public Class SSCC
    ''' <summary>
    ''' Values are stored as 18 digits: extension digit at position 0, then company prefix, serial
    ''' reference, and the check digit at position 17.
    ''' </summary>
    Public Const Length As Integer = 18

    Private mText As String
    Private mCompanyPrefixLength As Integer

    ''' <summary>
    ''' The 18-digit SSCC value, including check digit
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Return Me.mText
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
    ''' The first digit (in an SSCC code) is the 'Extension Digit' (0-9).
    ''' </summary>
    Public ReadOnly Property ExtensionDigit() As String
        Get
            Return Me.mText.Substring(0, 1)
        End Get
    End Property

    ''' <summary>
    ''' Company Prefix, fixed for a given company (Variable Length)
    ''' Overall, the extension digit, company prefix and serial number
    ''' MUST total 17 digits (then add the calculated check digit).
    ''' </summary>
    ''' <remarks>
    ''' GS1 General Specifications
    ''' Page 9: "The Company Prefix identifies a specific GS1 Member."
    ''' </remarks>
    Public ReadOnly Property CompanyPrefix() As String
        Get
            Return Me.mText.Substring(1, Me.mCompanyPrefixLength)
        End Get
    End Property

    ''' <summary>
    ''' Serial Reference (Variable Length), unique value
    ''' </summary>
    ''' <remarks>
    ''' GS1 General Specifications
    ''' Page 9: "The Serial Reference Number is
    ''' assigned by the Member. Member companies
    ''' create a unique Serial Reference Number for
    ''' every container to be marked locally and
    ''' assign (and print) a unique SSCC for each
    ''' container </remarks>
    Public ReadOnly Property SerialNumber() As String
        Get
            ' Company prefix and serial reference share the 16 digits between extension digit and
            ' check digit. A prefix length of 7 leaves a 9-digit serial reference at positions 8
            ' to 16. Lengths outside 0 to 16 make these properties throw.
            Return Me.mText.Substring(Me.mCompanyPrefixLength + 1, 16 - Me.mCompanyPrefixLength)
        End Get
    End Property

    ''' <summary>
    ''' Calculated last digit of bar code (Check Digit)
    ''' </summary>
    ''' <remarks>
    ''' GS1 General Specifications
    ''' Page 9: "By a standard formula, [the check digit]
    ''' is calculated from the other 17 digits in
    ''' the code. It is used by scanning equipment
    ''' to check the accuracy of the scan. This
    ''' digit is automatically calculated and
    ''' checked by the appropriate functions in the
    ''' bar code printing and scanning software."
    ''' </remarks>
    Public ReadOnly Property CheckDigit() As String
        Get
            Return Me.mText.Substring(17, 1)
        End Get
    End Property

    ''' <summary>
    ''' Constructor for a 18-digit SSCC.  The value MUST be a valid SSCC.
    ''' Setting HasCheckDigit=False will cause the check-digit to be
    ''' calculate before validation.  It doesn't make sense for an SSCC
    ''' to have a shorter length, hence the check in this constructor.
    ''' </summary>
    Public Sub New(ByVal Text As String, ByVal CompanyPrefixLength As Integer, Optional ByVal HasCheckDigit As Boolean = True)
        Dim l As Integer = Text.Length

        ' Check Length
        If Not HasCheckDigit Then
            l += 1
        End If

        ' Unlike GTIN, no shorter form is accepted: exactly 18 digits, or 17 when HasCheckDigit is
        ' False.
        If l <> SSCC.Length Then
            Throw New ArgumentException("SSCC Value Length is Invalid (Must be " & SSCC.Length.ToString() & " with Check Digit)", "Text")
        End If

        ' Make sure is ONLY decimal digits
        If Not Regex.IsMatch(Text, "\A[0-9]+\Z") Then
            Throw New ArgumentException("SSCC Value Is NOT Numberic", "Text")
        End If

        ' Pad out all values to 18 bytes, and check check-digit.
        Dim data As String = Nothing

        ' In both branches Text already has its final length (18, or 17 without check digit).
        ' PadLeft therefore leaves it unchanged, Text.Chars(17) is the same digit as
        ' data.Chars(17), and CalcCheckDigit, which demands exactly 17 characters, can be given
        ' Text directly.
        If HasCheckDigit Then
            ' Pad it out with zeros
            data = Text.PadLeft(SSCC.Length, "0")

            ' Make sure the check-digit matches
            If CalcCheckDigit(data.Substring(0, 17)) <> Text.Chars(17) Then
                Throw New ArgumentException("SSCC Value Has Invalid Check Digit", "Text")
            End If
        Else
            ' Pad it out with zeros
            data = Text.PadLeft(17, "0")

            ' Concat the check-digit
            data += CalcCheckDigit(Text)
        End If

        ' The prefix length is not checked against the 17-digit body; a wrong value only shows
        ' when CompanyPrefix or SerialNumber is read.
        mCompanyPrefixLength = CompanyPrefixLength
        mText = data
    End Sub

    ''' <summary>
    ''' Same digits with a different prefix length compare unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim SSCC As SSCC = TryCast(obj, SSCC)
        If SSCC Is Nothing OrElse
            Not Me.Text.Equals(SSCC.Text) OrElse
            Me.CompanyPrefixLength <> SSCC.CompanyPrefixLength Then
            ' Not an SSCC OR Different Value OR Different Company Prefix Length
            Return False
        Else
            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return Me.mText
    End Function

    ''' <summary>
    ''' Calculates the 'Check Digit' for the specified String, and returns it, else
    ''' raises an ArgumentOutOfRangeException if the length is not 17.
    ''' </summary>
    Public Shared Function CalcCheckDigit(ByVal SSCCBaseStr As String) As Char
        ' With 17 digits the leftmost digit also gets weight 3, as it does for the 13-digit GTIN
        ' base.
        If SSCCBaseStr.Length <> 17 Then Throw New ArgumentOutOfRangeException()
        Return GTIN.CalcGS1CheckDigit(SSCCBaseStr)
    End Function

End Class

End Namespace
