' Groups shared helpers used across the application: reading and writing string values under the
' current user's registry hive, splitting file paths and moving files without overwriting, mapping
' extensions to MIME types, formatting seconds, coercing values to Boolean, sorting a DataSet's
' first table, and reversible text scrambling in ALPEncryption. Most methods wrap any failure in a
' new Exception whose message names the failing method, and keep the original as InnerException.
' getFullErrorMessage and searchExceptions then walk that InnerException chain. getFilePathBits
' feeds the ExtendedFileMove overloads, which all end in the four-argument version. The splash
' screen and FreeThreadMsgbox each run UI on a separate thread, so the caller is not blocked.
Imports System.IO
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Xml
Imports System.ComponentModel

Imports System.Data.SqlServerCe

Public Class Utilities
    ''' <summary>
    ''' Being WithEvents, every assignment of a new worker to this field attaches bwSplashy_DoWork
    ''' through its Handles clause, so ShowSplashScreen must store the worker here before starting
    ''' it.
    ''' </summary>
    Public Shared WithEvents bwSplashy As BackgroundWorker
    Public Enum myMailFormat
        Text
        HTML
    End Enum
    ' ****************************************************************************
    Public Shared Function RegGetValue(ByVal strPath As String, ByVal strEntry As String) As String
        ' *************************************************************************
        ' * RETRIEVE VALUE FROM REGISTRY
        ' *************************************************************************
        Dim objRegistry As RegistryKey = Nothing

        Try
            ' Opens the key read-only under HKEY_CURRENT_USER. A missing key leaves objRegistry
            ' Nothing, and a missing value makes GetValue return Nothing, so either case ends in
            ' the wrapped exception below rather than an empty string.
            objRegistry = Registry.CurrentUser.OpenSubKey(strPath)
            Return (objRegistry.GetValue(strEntry).ToString())

        Catch ex As Exception
            ' New StackFrame().GetMethod() yields the running method, so the message reads "Error
            ' in RegGetValue()." with the real cause kept as InnerException; the same pattern
            ' recurs throughout the class.
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        Finally
            ' Closing in Finally releases the handle on success and on failure alike.
            If objRegistry IsNot Nothing Then
                objRegistry.Close()
            End If

            objRegistry = Nothing

        End Try
    End Function

    ' ****************************************************************************
    Public Shared Function RegCreateKey(ByVal strKey As String) As Boolean
        ' *************************************************************************
        ' * CREATE NEW SUBKEY
        ' *************************************************************************

        Try
            ' CreateSubKey opens the key if it already exists, so an existing key also returns
            ' True; the Using block only closes the handle at once.
            Using objKey As RegistryKey = Registry.CurrentUser.CreateSubKey(strKey)
            End Using
            Return True

        Catch ex As Exception
            RegCreateKey = False
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Function RegSetValue(ByVal strKey As String, ByVal strValue As String, ByVal strData As String) As Boolean
        ' *************************************************************************
        ' * SET VALUE IN REGISTRY
        ' *************************************************************************

        Dim objRegistry As RegistryKey = Nothing

        Try
            ' Opened writable. The key must already exist (see RegCreateKey), otherwise
            ' objRegistry is Nothing and SetValue throws.
            objRegistry = Registry.CurrentUser.OpenSubKey(strKey, True)
            ' Stores strData as a string value named strValue, replacing any data already held
            ' under that name.
            objRegistry.SetValue(strValue, strData)

            Return True

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        Finally
            If objRegistry IsNot Nothing Then
                objRegistry.Close()
            End If

            objRegistry = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Holds the parts produced by getFilePathBits; a field stays Nothing when that part could not
    ''' be derived.
    ''' </summary>
    Public Structure tFilePathBits
        Public Filename As String
        Public FilenameNoExt As String
        Public Extension As String
        Public Path As String
        Public PathAndFilenameNoExt As String
    End Structure

    ''' <summary>
    ''' Splits both full paths and forwards to the four-argument overload. The returned name may
    ''' differ from the requested one when a file of that name already exists.
    ''' </summary>
    Public Shared Function ExtendedFileMove(ByVal oldFilePath As String, ByVal newFilePath As String) As String
        ' ******************************************************************************
        ' * Converts full file paths into seperate paths and file names
        ' * calls ExtendedFileMove(path, filename, path, filename)
        ' ******************************************************************************

        Try
            ExtendedFileMove = ExtendedFileMove(getFilePathBits(oldFilePath).Path, getFilePathBits(oldFilePath).Filename, _
                                        getFilePathBits(newFilePath).Path, getFilePathBits(newFilePath).Filename)

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Splits only the source path; the destination folder and name are passed through as given.
    ''' </summary>
    Public Shared Function ExtendedFileMove(ByVal oldFilePath As String, ByVal newPath As String, ByVal newFileName As String) As String
        Try
            ExtendedFileMove = ExtendedFileMove(getFilePathBits(oldFilePath).Path, getFilePathBits(oldFilePath).Filename, _
                                        newPath, newFileName)

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    Public Shared Function ExtendedFileMove(ByVal oldPath As String, ByVal oldFileName As String, ByVal newPath As String, ByVal newFileName As String) As String
        ' ******************************************************************************
        ' * RENAME FILE
        ' ******************************************************************************
        Dim workingFileName As String
        Dim intPostfix As Integer = 1                                               ' Uniqueness Postfix value, used in case the filename already exists.

        Try
            ' Add Trailing Slashes
            If oldPath.EndsWith("\") = False Then oldPath = oldPath & "\"
            If newPath.EndsWith("\") = False Then newPath = newPath & "\"

            ' Test that the input file actually exists
            If File.Exists(oldPath & oldFileName) = False Then
                Throw New Exception("Input file does not exist.")

                ' If the FileName already exists, try to append "[n]" to the existing new file name and rename the file
            ElseIf File.Exists(newPath & newFileName) Then
                ' Only the name parts of newBits are used, so the folder prefixed here has no
                ' effect.
                Dim newBits As tFilePathBits = getFilePathBits(oldPath & newFileName)
                ' Example: requesting "photo.jpg" when it is taken gives "photo[1].jpg", and a
                ' name without a dot such as "notes" gives "notes[1]".
                workingFileName = If(newBits.Extension Is Nothing, newBits.Filename & "[" & CStr(intPostfix) & "]", newBits.FilenameNoExt & "[" & CStr(intPostfix) & "]." & newBits.Extension)
                Do While File.Exists(newPath & workingFileName) = True
                    Try
                        ' Raises the bracketed number in place: if "photo[1].jpg" is taken too, it
                        ' becomes "photo[2].jpg", and so on until a free name is found.
                        workingFileName = workingFileName.Replace("[" & intPostfix.ToString & "]", "[" & (intPostfix + 1).ToString & "]")

                    Catch ex As Exception
                        Throw New Exception("Error creating new workingFileName.", ex)
                    End Try
                    intPostfix = intPostfix + 1
                Loop
                File.Move(oldPath & oldFileName, newPath & workingFileName)
                ' Returning the name actually used lets callers find the file after a renamed
                ' move.
                Return workingFileName

                ' The workingFileName is available, rename the file
            Else
                File.Move(oldPath & oldFileName, newPath & newFileName)
                Return newFileName
            End If

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Sub ShowSplashScreen()
        ' A fresh worker is made on each call; the splash form then lives on the worker's thread,
        ' apart from the caller's UI thread.
        bwSplashy = New BackgroundWorker
        bwSplashy.RunWorkerAsync()
    End Sub
    Public Shared Sub bwSplashy_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwSplashy.DoWork
        Dim oSplash As New frmSplash
        ' The worker's thread has no message loop of its own: Run gives the splash one, so it is
        ' painted, and returns when the splash is closed.
        Application.Run(oSplash)
    End Sub

    Public Shared Function getMIMEType(ByVal strFileType As String) As String
        ' *************************************************************************
        ' * Check registry for Content-Type of the specified file extension
        ' *************************************************************************
        Try
            getMIMEType = ""
            ' Every dot is removed and case is ignored, so ".jpg", "jpg" and "JPG" all map alike,
            ' while "tar.gz" becomes "TARGZ".
            strFileType = strFileType.Replace(".", "").ToUpper

            Select Case strFileType
                Case "TIF", "TIFF"
                    getMIMEType = "image/tiff"
                Case "BMP"
                    getMIMEType = "image/bmp"
                Case "GIF"
                    getMIMEType = "image/gif"
                Case "PNG"
                    getMIMEType = "image/png"
                Case "JPG", "JPEG", "JPE"
                    getMIMEType = "image/jpeg"
                Case "HTM", "HTML"
                    getMIMEType = "text/html"
                Case "DOC"
                    getMIMEType = "application/msword"
                Case "XLS"
                    getMIMEType = "application/ms-excel"
                Case "MSG"
                    getMIMEType = "application/octet-stream"
                Case "PDF"
                    getMIMEType = "application/pdf"
                ' Other extensions fall back to the "Content Type" value of the HKEY_CLASSES_ROOT
                ' entry for that extension. Any registry failure is swallowed and leaves the empty
                ' string.
                Case Else
                    ' Read from registry
                    Try
                        Dim objKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("." & strFileType)
                        If objKey IsNot Nothing Then
                            ' CStr of a missing value gives Nothing, which the check after Select
                            ' turns into "".
                            getMIMEType = CStr(objKey.GetValue("Content Type"))
                            objKey.Close()
                        End If
                    Catch ex As Exception
                    End Try
            End Select

            ' No content type is set for specified file type
            If getMIMEType Is Nothing Then getMIMEType = ""

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Function setupXMLDocument() As XmlDocument
        Try
            setupXMLDocument = New XmlDocument
            ' Whitespace nodes are kept when the document is loaded or saved.
            setupXMLDocument.PreserveWhitespace = True
            ' The declaration goes in first, so callers append their root element after it.
            setupXMLDocument.AppendChild(setupXMLDocument.CreateProcessingInstruction("xml", "version='1.0'"))

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Function SecondsToTime(ByVal seconds As Integer) As String
        ' *************************************************************************
        ' * Accepts a seconds value to be placed in hh:mm:ss format
        ' *************************************************************************

        Dim hours, minutes, Int_Seconds As Integer

        Try
            ' Example: 3725 gives 5 seconds, (3725 \ 60) Mod 60 = 2 minutes and 3725 \ 3600 = 1
            ' hour, so "01:02:05". Hours are not wrapped at 24, so 90000 gives "25:00:00".
            Int_Seconds = seconds Mod 60
            minutes = (seconds \ 60) Mod 60
            hours = seconds \ 60 \ 60
            SecondsToTime = Format(hours, "00") & ":" & Format(minutes, "00") & ":" & Format(Int_Seconds, "00")

        Catch
            SecondsToTime = "??:??:??"
        End Try
    End Function

    Public Shared Function ChangeFileExtension(ByVal FileLocation As String, ByVal Ext As String) As String
        ' *************************************************************************
        ' * CHANGE FILE EXTENSION
        ' *************************************************************************

        Dim NewFile As String

        Try
            FileLocation = FileLocation.ToUpper
            Ext = Ext.ToUpper

            ' The path and extension are upper-cased and the last three characters replaced. For
            ' example, "C:\Data\photo.jpg" with "png" moves the file to "C:\DATA\PHOTO.PNG", and
            ' that new path is returned.
            NewFile = Left(FileLocation, Len(FileLocation) - 3) & Ext
            File.Move(FileLocation, NewFile)
            Return NewFile

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Function strRepeat(ByVal str As String, ByVal times As Integer) As String
        ' *************************************************************************
        ' * Repeat char(s) for count
        ' *************************************************************************

        Dim i As Integer
        strRepeat = ""

        Try
            ' A times value of zero or less skips the loop and returns "".
            For i = 1 To times
                strRepeat = strRepeat & str
            Next i

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    Public Shared Function anythingToBoolean(ByVal sValue As Object) As Boolean
        ' *************************************************************************
        ' *  Accepts a Value and returns the True Boolean value.
        ' *  If a string has value="TRUE" or has a numerical value other than zero
        ' *  then return TRUE.  Otherwise, return FALSE.
        ' ************************************************************************* 
        Try
            ' Test for Nothing and return FALSE
            If sValue Is Nothing Then Return False

            ' Test for DBNull and return FALSE
            If sValue Is DBNull.Value Then Return False

            ' Test for numeric values and return thruth
            If IsNumeric(sValue) Then
                ' CLng rounds, so "0.4" counts as zero and gives False while "2.5" gives True.
                ' Numeric strings such as "-3" are settled here, before the text test.
                If CLng(sValue) = 0 Then Return False
                Return True
            End If

            ' Test for String value of "TRUE" and return True
            If sValue.ToString.Trim.ToUpper = "TRUE" Then Return True

            ' Otherwise, return FALSE
            Return False

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        End Try
    End Function

    ''' <summary>
    ''' Each part is found in its own Try, so a failure leaves only that field Nothing. A name with
    ''' no dot leaves FilenameNoExt and Extension Nothing and PathAndFilenameNoExt equal to Path. Nothing input
    ''' leaves every field Nothing except PathAndFilenameNoExt, which becomes an empty string.
    ''' </summary>
    Public Shared Function getFilePathBits(ByVal strFilepath As String) As tFilePathBits
        ' *************************************************************************
        ' * SPLIT FILE PATH INTO COMPONENT PARTS
        ' * C:\TEST\TEST.JPEG
        ' * Filename = TEST.JPEG
        ' * Extension = JPEG
        ' * Path = C:\TEST\
        ' *************************************************************************
        Try
            ' With no backslash, LastIndexOf returns -1, so the whole string becomes Filename.
            getFilePathBits.Filename = strFilepath.Substring(strFilepath.LastIndexOf("\") + 1)

        Catch
        End Try

        Try
            ' Takes the text after the last dot: "report.tar.gz" gives "gz", and a trailing dot as
            ' in "file." gives an empty string rather than Nothing.
            getFilePathBits.Extension = getFilePathBits.Filename.Substring(getFilePathBits.Filename.LastIndexOf(".")).Substring(1)

        Catch
        End Try

        Try
            ' Takes the text before the last dot, so "report.tar.gz" gives "report.tar".
            getFilePathBits.FilenameNoExt = getFilePathBits.Filename.Substring(0, getFilePathBits.Filename.LastIndexOf("."))

        Catch
        End Try

        Try
            ' Keeps the trailing backslash; a path with no backslash yields "".
            getFilePathBits.Path = strFilepath.Substring(0, strFilepath.LastIndexOf("\") + 1)

        Catch
        End Try

        Try
            ' String concatenation treats Nothing as "", which is why this field never stays
            ' Nothing for a non-Nothing path.
            getFilePathBits.PathAndFilenameNoExt = getFilePathBits.Path & getFilePathBits.FilenameNoExt

        Catch
        End Try
    End Function

    ''' <summary>
    ''' Sorts a dataset based upon the supplied sqlstyle sort order.
    ''' </summary>
    ''' <param name="sortOrder">"field1 asc, field2 desc, field 3 asc"</param>
    Public Shared Function SortDataSet(ByVal oDS As DataSet, ByVal sortOrder As String) As DataSet
        Dim oDV As DataView = Nothing

        Try
            ' Working on a copy leaves the caller's DefaultView sort untouched, and the Finally
            ' disposes only this copy.
            oDS = oDS.Copy
            oDV = oDS.Tables(0).DefaultView
            ' Uses DataView sort syntax, for example "Name ASC, Age DESC"; an unknown column name
            ' throws here.
            oDV.Sort = sortOrder

            ' Clone copies the schema of every table but no rows, so only the first table of the
            ' result holds data.
            SortDataSet = oDS.Clone
            For iRow As Integer = 0 To oDS.Tables(0).Rows.Count - 1
                ' ImportRow copies each row with its values and row state into the clone, in the
                ' order the sorted view yields them.
                SortDataSet.Tables(0).ImportRow(oDV.Item(iRow).Row)
            Next

        Catch ex As Exception
            Throw New Exception("Error in " & New StackFrame().GetMethod().Name & "().", ex)

        Finally
            If oDV IsNot Nothing Then oDV.Dispose()
            oDV = Nothing

            If oDS IsNot Nothing Then oDS.Dispose()
            oDS = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Turns text into a hex string that carries its own random key, and back. The output is two
    ''' hex digits for an 8-position mask, then the encoded characters as hex pairs, with the eight
    ''' key characters spread to the front or the end as the mask says.
    ''' </summary>
    Public Class ALPEncryption
        ''' <summary>
        ''' Sets both the key length and the mask width; encoder and decoder must agree on it.
        ''' </summary>
        Private Const lngALPKeyLength As Long = 8

        Public Shared Function DecryptWithALP(ByVal strdata As String) As String
            Dim blnSwitch As Boolean
            Dim intTemp As Integer
            Dim intLocation As Integer
            Dim strKey As String = ""
            Dim strBin As String = ""
            Dim strTemp As String = ""

            intLocation = 0
            DecryptWithALP = ""

            If Len(strdata) = 0 Then Exit Function

            ' The first two hex digits are the mask. DoubleToBinary drops leading zeros, so the
            ' result is padded back to eight digits: 5 becomes "00000101".
            strBin = Right(Utilities.strRepeat("0", 8) & DoubleToBinary(CLng("&H" & Left(strdata, 2))), 8)

            strdata = Right(strdata, Len(strdata) - 2)

            ' Walks positions 8 down to 1, undoing the encoder's order of placement. A "1" means
            ' that key character was put at the front, otherwise at the end, and prepending
            ' rebuilds the key in its original order.
            For intLocation = lngALPKeyLength To 1 Step -1
                If Mid(strBin, intLocation, 1) = "1" Then
                    strKey = Left(strdata, 1) & strKey
                    strdata = Right(strdata, Len(strdata) - 1)
                Else
                    strKey = Right(strdata, 1) & strKey
                    strdata = Left(strdata, Len(strdata) - 1)
                End If
            Next intLocation

            intLocation = 0

            Do Until Len(strdata) = 0

                ' The alternation must match the encoder: odd characters had the key code added,
                ' so it is subtracted here, and even ones the reverse.
                blnSwitch = Not blnSwitch
                intLocation = intLocation + 1
                If intLocation > lngALPKeyLength Then intLocation = 1

                ' Example: key character "3" (code 51) and the pair "74" (116) give 116 - 51 = 65,
                ' which is "A".
                intTemp = IIf(blnSwitch, CInt("&H" & Left(strdata, 2)) - Asc(Mid(strKey, intLocation, 1)), CInt("&H" & Left(strdata, 2)) + Asc(Mid(strKey, intLocation, 1)))

                If intTemp > 255 Then
                    intTemp = intTemp - 255
                ElseIf intTemp < 0 Then
                    intTemp = intTemp + 255
                End If

                strTemp = strTemp & Chr(intTemp)

                strdata = Right(strdata, Len(strdata) - 2)

            Loop

            Return strTemp
        End Function

        Public Shared Function EncryptWithALP(ByVal strdata As String) As String
            Dim blnSwitch As Boolean
            Dim intTemp As Integer
            Dim intLocation As Integer
            Dim strKey As String = ""
            Dim strBin As String = ""
            Dim strTemp As String = ""

            If Len(strdata) = 0 Then Return ""

            ' Randomize seeds Rnd from the system timer, so each call draws a new key and mask.
            Randomize()
            For intLocation = 1 To lngALPKeyLength
                ' Each key character is one hex digit from 0 to F, so key codes range from 48 to
                ' 70.
                strKey = strKey & Trim(Hex(Int(16 * Rnd)))
                strBin = strBin & Trim(CInt(2 * Rnd))
            Next intLocation

            intLocation = 0

            Do Until Len(strdata) = 0

                blnSwitch = Not blnSwitch
                intLocation = intLocation + 1
                If intLocation > lngALPKeyLength Then intLocation = 1

                ' Example: "A" (65) at an odd position with key character "3" (51) gives 116,
                ' written as "74".
                intTemp = IIf(blnSwitch, Asc(Left(strdata, 1)) + Asc(Mid(strKey, intLocation, 1)), Asc(Left(strdata, 1)) - Asc(Mid(strKey, intLocation, 1)))

                If intTemp > 255 Then
                    intTemp = intTemp - 255
                ElseIf intTemp < 0 Then
                    intTemp = intTemp + 255
                End If

                ' Two hex digits per input character, so the output length is 2 + 8 + 2 × input
                ' length: 14 for "hi".
                strTemp = strTemp & Right(Utilities.strRepeat("0", 2) & Hex(intTemp), 2)

                strdata = Right(strdata, Len(strdata) - 1)

            Loop

            For intLocation = 1 To lngALPKeyLength
                ' A mask "1" puts the key character at the front, otherwise at the end.
                ' DecryptWithALP reverses this by walking the positions backwards.
                If Mid(strBin, intLocation, 1) = "1" Then
                    strTemp = Mid(strKey, intLocation, 1) & strTemp
                Else
                    strTemp = strTemp & Mid(strKey, intLocation, 1)
                End If
            Next intLocation

            ' The mask read as a binary number is written first as two hex digits, so the decoder
            ' can find it before anything else.
            Return Right(Utilities.strRepeat("0", 2) & Hex(BinaryToDouble(strBin)), 2) & strTemp
        End Function

        Private Shared Function BinaryToDouble(ByVal strdata As String) As Double
            Dim dblValue As Double
            Dim intLocation As Integer

            Do Until Len(strdata) = 0

                ' The rightmost digit has weight 1, the next 2, then 4 and so on: "00000101" gives
                ' 5.
                dblValue = dblValue + IIf(Right(strdata, 1) = "1", 2 ^ intLocation, 0)
                strdata = Left(strdata, Len(strdata) - 1)
                intLocation = intLocation + 1

            Loop

            Return dblValue
        End Function

        Private Shared Function DoubleToBinary(ByVal dblData As Double) As String
            Dim intLocation As Integer
            Dim strTemp As String = ""

            ' Builds digits from the least significant upward by prepending: 5 gives "101", and 0
            ' gives "", which DecryptWithALP pads.
            Do While (2 ^ intLocation) <= dblData
                strTemp = IIf(((2 ^ intLocation) And dblData) > 0, "1", "0") & strTemp
                intLocation = intLocation + 1
            Loop

            Return strTemp
        End Function


    End Class

#Region "Thread - MsgBox"
    ''' <remarks>Visual Studio Moans if you name a sub "Thread" as Thread is a class.
    ''' You get around this by prefixing the class name with "Namespace." ie rather than
    ''' "Imports System.Threading", try Namespace.Thread: eg System.Threading.Thread:</remarks>
    Public Class FreeThreadMsgbox
        ''' <summary>
        ''' Prompt and options reach the new thread as its start argument, so each box shows its
        ''' own.
        ''' </summary>
        Private Shared execute As System.Threading.Thread

        '****************************************************************************************************

        Public Shared Sub Show(ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, _
                         Optional ByVal Title As String = "")
            ' Each call starts a new thread, so Show returns at once. The button the user presses
            ' is never reported back.
            execute = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf showMsgbox))
            execute.Start(New Object() {Prompt, Buttons, Title})
        End Sub

        '****************************************************************************************************

        Private Shared Sub showMsgbox(ByVal Args As Object)
            ' The indices follow the array built in Show: prompt, style, then title.
            MsgBox(Args(0), Args(1), Args(2))
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Lists the chain outermost first, one indented line per exception, such as "
    ''' [GardeNix.Utilities.RegGetValue()][Exception] Error in RegGetValue().". ex must not be
    ''' Nothing, because the loop reads it before testing.
    ''' </summary>
    Public Shared Function getFullErrorMessage(ByVal ex As Exception) As String
        ' ************************************************************************
        ' * Full error chain
        ' ************************************************************************
        getFullErrorMessage = String.Empty

        Do
            ' TargetSite is Nothing when no throwing method was recorded, for example for an
            ' exception that was created but never thrown.
            If ex.TargetSite IsNot Nothing Then
                getFullErrorMessage = getFullErrorMessage & "   [" & ex.TargetSite.ReflectedType.FullName & "." & ex.TargetSite.Name & "()][" & ex.GetType().Name & "] " & ex.Message & vbCrLf
            Else
                getFullErrorMessage = getFullErrorMessage & "   [TargetSite Not Found][" & ex.GetType().Name & "]  " & ex.Message & vbCrLf
            End If
            ' Moves one level inward; the loop ends after the innermost exception.
            ex = ex.InnerException
        Loop Until ex Is Nothing

        ex = Nothing

    End Function

    Public Shared Function searchExceptions(ByVal exToSearch As Exception, ByVal exToFind As Exception) As Boolean
        ' ************************************************************************
        ' * Search Exception chain for exception class
        ' ************************************************************************
        Do
            ' Compares exact runtime types, so searching for Exception does not match an
            ' IOException in the chain. exToFind is used only for its type, and neither argument
            ' may be Nothing.
            If exToSearch.GetType.Equals(exToFind.GetType) Then searchExceptions = True
            exToSearch = exToSearch.InnerException
        Loop Until exToSearch Is Nothing Or searchExceptions = True
        exToSearch = Nothing
    End Function

    Public Shared Function getInnerException(ByVal exToSearch As Exception, ByVal exToGet As Exception) As Exception
        Dim returnEx As Exception = Nothing


        Return returnEx
    End Function

End Class

Public Class StatusSnoop


End Class
