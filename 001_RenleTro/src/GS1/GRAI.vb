Option Explicit On
Option Strict On

Namespace GS1
''' <summary>
''' Fourteen digits laid out as extension digit, company prefix, asset type, then check digit at
''' index 13. The prefix length decides where the middle part splits.
''' </summary>
<CLSCompliant(False)> _
Public Class GRAI
   Public Const Length As Integer = 14

   ''' <summary>
   ''' The Complete GRAI Text Value
   ''' </summary>
   Private mText As String

   ''' <summary>
   ''' The Length in Characters of the GS1 Company Prefix
   ''' </summary>
   Private mCompanyPrefixLength As Integer

#Region " GRAI Values "
   ''' <summary>
   ''' The GRAI value as complete text
   ''' </summary>
   Public ReadOnly Property Text() As String
      Get
         Return mText
      End Get
   End Property

   ''' <summary>
   ''' The Length in Characters of the GS1 Company Prefix
   ''' </summary>
   ''' <remarks>
   ''' This is used to split of the GS1 Compan Prefix from the rest of the GRAI Text
   ''' </remarks>
   Public ReadOnly Property CompanyPrefixLength() As Integer
      Get
         Return mCompanyPrefixLength
      End Get
   End Property

   ''' <summary>
   ''' Extension Digit
   ''' </summary>
   ''' <remarks>
   ''' The leading digit of the GRAI value, used to increase capacity of the individual GS1 Company Prefix serial numbering system.
   ''' It is not part of the GS1 Company Prefix, and is allocated by the user company (not by GS1).
   ''' </remarks>
   Public ReadOnly Property ExtensionDigit() As String
      Get
         Return mText.Substring(0, 1)
      End Get
   End Property

   ''' <summary>
   ''' The Issuing Company's prefix issued by GS1 establishments
   ''' </summary>
   ''' <remarks>
   ''' GS1 Company Prefix unique identifier for the user company, assigned by the local GS1 Member Organization
   ''' </remarks>
   Public ReadOnly Property CompanyPrefix() As String
      Get
         Return mText.Substring(1, mCompanyPrefixLength)
      End Get
   End Property

   ''' <summary>
   ''' Asset Type assigned by the company
   ''' </summary>
   Public ReadOnly Property AssetType() As String
      Get
         ' Reads everything between the prefix and the check digit. With a prefix length of 7 it
         ' reads indexes 8 to 12, five characters. A prefix length of 12 gives an empty string and
         ' anything above 12 throws.
         Return mText.Substring(mCompanyPrefixLength + 1, 12 - mCompanyPrefixLength)
      End Get
   End Property

   ''' <summary>
   ''' Serial Number of GRAI-Barcode (as assigned by the company)
   ''' </summary>
   Public ReadOnly Property SerialNumber() As String
      Get
         Return String.Empty
      End Get
   End Property

   ''' <summary>
   ''' Modulo 10 Checksum Digit
   ''' </summary>
   Public ReadOnly Property CheckDigit() As String
      Get
         Return mText.Substring(13, 1)
      End Get
   End Property
#End Region

   Public Sub New(ByVal Text As String, ByVal CompanyPrefixLength As Integer, Optional ByVal HasCheckDigit As Boolean = True)
      Dim PotentialLength As Integer = Text.Length
      ' Without a check digit the text must be 13 characters. Counting the missing digit lets one
      ' length test cover both forms.
      If (Not HasCheckDigit) Then PotentialLength += 1
      If (PotentialLength <> Length) Then Throw New ArgumentException("SSCC Value Length is Invalid (Must be " & Length.ToString() & " with Check Digit)", "Text")
      If (Not IsNumeric(Text)) Then Throw New ArgumentException("SSCC Value Is NOT Numberic", "Text")

      Dim TempStr As String = Nothing
      If (HasCheckDigit) Then
         TempStr = Text.PadLeft(Length, "0"c)
         ' Only the first 13 digits feed the checksum, and the 14th must match the computed value.
         Dim CheckDigit As Char = CalcCheckDigit(TempStr.Substring(0, 13))
         If (CheckDigit <> Text.Chars(13)) Then Throw New ArgumentException("SSCC Value Has Invalid Check Digit", "Text")
      Else
         TempStr = Text.PadLeft(13, "0"c)
         ' The computed digit is appended, so mText is 14 characters whichever form was passed in.
         TempStr &= CalcCheckDigit(Text)
      End If

      ' All Validation Tests Passed - Store it

      mCompanyPrefixLength = CompanyPrefixLength
      mText = TempStr
   End Sub

   ''' <summary>
   ''' Compares both text and prefix length, so identical digits split at a different prefix length
   ''' are not equal.
   ''' </summary>
   Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim TestValue As GRAI = TryCast(obj, GRAI)
      If (TestValue Is Nothing) Then Return False
      If (Not Text.Equals(TestValue.Text)) Then Return False
      If (CompanyPrefixLength <> TestValue.CompanyPrefixLength) Then Return False
      Return True
   End Function

   Public Overrides Function ToString() As String
      Return mText
   End Function

   ''' <summary>
   ''' Calculate the Modulo 10 Check Digit of the 13 digit base value
   ''' </summary>
   Public Shared Function CalcCheckDigit(ByVal SSCCBaseStr As String) As Char
      If (SSCCBaseStr.Length <> 13) Then Throw New ArgumentOutOfRangeException()
      Dim Sum As Integer = 0
      ' Even indexes weigh 3 and odd indexes weigh 1. For "0000000000001" the last digit sits at
      ' index 12, so the sum is 3 and the result is '7'.
      For idx As Integer = 0 To 12
         Dim Digit As Integer = AscW(SSCCBaseStr.Chars(idx)) - AscW("0"c)
         If (idx Mod 2 = 0) Then Sum += Digit * 3 Else Sum += Digit
      Next
      ' The outer Mod 10 turns a sum that is already a multiple of 10 into '0' instead of the
      ' two-character value 10.
      Return ChrW(AscW("0"c) + (10 - (Sum Mod 10)) Mod 10)
   End Function

End Class
End Namespace
