' Plain record classes hold tool, tag-association, cart-log and activity data, and each one's
' Items property lists its fields as strings in a fixed order. Each ToString override renders
' those items as "{ a, b, ... }". ToolRecord and FENROZAActivityRecord can also be filled from a
' DataRow. The activity record's row constructor reads its columns first and then uses the ToolId
' it read to fetch photos and the matching ToolRecord through DBMgr. Errors in the row
' constructors are caught and logged rather than thrown, so a caller can receive a partly filled
' object.
Imports RenleTro.Logger
Imports GardeNix.Utilities

Public Class ToolRecord
    ''' <summary>
    ''' CheckedIn is the first member and so the default value: a record made by the parameterless
    ''' or two-argument constructor reports CheckedIn. The row constructor sets only CheckedIn or
    ''' CheckedOut.
    ''' </summary>
    Enum ToolStatus
        CheckedIn
        CheckedOut
        UnKnown
    End Enum
    Public ToolId As String
    Public UTCNumber As String
    Public Description As String
    Public SerialNumber As String
    Public CatID As String
    Public MFRName As String
    Public MFRPart As String
    Public LastCalDate As Date
    Public CalDueDate As Date
    Public InServiceDate As Date
    Public OutServiceDate As Date
    Public MaxComRating As String
    Public MaxComCategory As String
    Public SAMMId As String
    Public SAMMStatus As String
    Public ShelfLife As String
    Public TagID As String
    Public Tool_Status As ToolStatus
    Public CheckedOutBy As String
    Public CheckedOutDate As Date
    Public Disposition As ToolDispositionEnum

    Public Sub New()
        'do nothing
    End Sub
    Public Sub New(ByVal ToolId As String, ByVal Description As String)
        Me.ToolId = ToolId
        Me.Description = Description
    End Sub
    ''' <summary>
    ''' Column names are upper-cased before matching, so "ToolId" and "TOOLID" both fill ToolId.
    ''' Columns not listed are ignored, and fields with no matching column keep their defaults.
    ''' </summary>
    Public Sub New(oDR As System.Data.DataRow)
        'oDR should be a row retrieved from TOOL_MASTER_RECORDS table
        Try

            'for each column in row...
            For Each oCol As DataColumn In oDR.Table.Columns
                Select Case oCol.ColumnName.ToUpper
                    ' A DBNull value turns into an empty string through ToString, so text fields
                    ' filled from a null column hold "" rather than Nothing.
                    Case "UTCNUMBER" : UTCNumber = oDR(oCol.ColumnName).ToString & ""
                    Case "DESCRIPTION" : Me.Description = oDR(oCol.ColumnName).ToString & ""
                    ' Only an exact "I" counts as checked in. Any other value, including a null
                    ' column (read as "") or a lower-case "i", sets CheckedOut.
                    Case "TOOLSTATUS" : If oDR(oCol.ColumnName).ToString = "I" Then
                            Me.Tool_Status = ToolStatus.CheckedIn
                        Else
                            Me.Tool_Status = ToolStatus.CheckedOut
                        End If
                    Case "TOOLID" : Me.ToolId = oDR(oCol.ColumnName).ToString & ""
                    Case "SERIALNUMBER" : Me.SerialNumber = oDR(oCol.ColumnName).ToString & ""
                    Case "CATID" : Me.CatID = oDR(oCol.ColumnName).ToString & ""
                    Case "MFRNAME" : Me.MFRName = oDR(oCol.ColumnName).ToString & ""
                    Case "MFRPART" : Me.MFRPart = oDR(oCol.ColumnName).ToString & ""
                    ' The text is converted to Date with the current culture. A null column keeps
                    ' the field's default.
                    Case "LASTCALDATE" : If Not oDR.IsNull(oCol) Then Me.LastCalDate = oDR(oCol.ColumnName).ToString & ""
                    Case "CALDUEDATE" : If Not oDR.IsNull(oCol) Then Me.CalDueDate = oDR(oCol.ColumnName).ToString & ""
                    Case "INSERVICEDATE" : If Not oDR.IsNull(oCol) Then Me.InServiceDate = oDR(oCol.ColumnName).ToString & ""
                    Case "OUTSERVICEDATE" : If Not oDR.IsNull(oCol) Then Me.OutServiceDate = oDR(oCol.ColumnName).ToString & ""
                    Case "MAXCOMRATING" : Me.MaxComRating = oDR(oCol.ColumnName).ToString & ""
                    Case "MAXCOMCATEGORY" : Me.MaxComCategory = oDR(oCol.ColumnName).ToString & ""
                    Case "SAMM_ID" : Me.SAMMId = oDR(oCol.ColumnName).ToString & ""
                    Case "SAMM_STATUS" : Me.SAMMStatus = oDR(oCol.ColumnName).ToString & ""
                    Case "SHELFLIFE" : Me.ShelfLife = oDR(oCol.ColumnName).ToString & ""
                    Case "TAGID" : Me.TagID = oDR(oCol.ColumnName).ToString & ""
                End Select
            Next

            Exit Sub
        Catch ex As Exception
            ' The exception is logged and not rethrown, so fields read before the failing column
            ' keep their values and the rest keep their defaults.
            AppLogger.LogMsg(LogLevel.Normal, "Globals: Exception in DBManager.LookupToolByUTC: {0}", ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Pairs of fields are joined with no separator. For example, CatID "12" and MFRName "Ab" give
    ''' "12Ab". Tool_Status, CheckedOutBy, CheckedOutDate, TagID and Disposition do not appear.
    ''' </summary>
    Public ReadOnly Property Items() As String()
        Get
            ' A VB array bound of 11 gives twelve elements, indexes 0 to 11.
            Dim sItems(11) As String
            'UTCNum,Desc,SerNumb,CatID+Mfr,MfrParNum,CalDue,InSev+OutSev,MaxComRat+Type,SAMMCode?+SAMMStat,ShelfLife
            sItems(0) = Me.ToolId
            sItems(1) = Me.Description
            sItems(2) = Me.SerialNumber
            sItems(3) = Me.CatID & Me.MFRName
            sItems(4) = MFRPart
            ' Dates never set print as the short date of Date.MinValue, in the current culture's
            ' format.
            sItems(5) = Me.LastCalDate.ToShortDateString.ToString & Me.CalDueDate.ToShortDateString
            sItems(6) = Me.InServiceDate.ToShortDateString & OutServiceDate.ToShortDateString
            sItems(7) = MaxComRating
            sItems(8) = MaxComCategory & SAMMId
            sItems(9) = Me.SAMMStatus
            sItems(10) = Me.ShelfLife
            sItems(11) = Me.UTCNumber

            Return sItems
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' With Items ["T1", "Drill", ...], the result is "{ T1, Drill, ... }".
        Return "{ " & String.Join(", ", Me.Items()) & " }"
    End Function
End Class
''' <summary>
''' Links a tag to an asset, with a one-character asset type.
''' </summary>
Public Class TagAssocRecord
    Public TagId As String
    ''' <summary>
    ''' Nothing for a Char is the null character, so an unset AssetType shows up in Items as a
    ''' one-character string holding that character, not as an empty string.
    ''' </summary>
    Public AssetType As Char = Nothing
    Public AssetId As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal TagId As String, ByVal AssetType As Char, ByVal AssetId As String)
        Me.TagId = TagId
        Me.AssetType = AssetType
        Me.AssetId = AssetId
    End Sub
    Public ReadOnly Property Items() As String()
        Get
            Dim sItems(2) As String
            sItems(0) = Me.TagId
            sItems(1) = Me.AssetType.ToString
            sItems(2) = Me.AssetId
            Return sItems
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "{ " & String.Join(", ", Me.Items()) & " }"
    End Function
End Class
''' <summary>
''' LogId is a Date, so it and Timestamp print through Date.ToString in the current culture.
''' </summary>
Public Class FENROZALogMasterRecord
    Public LogId As Date
    Public CartId As String
    Public Zone As String
    Public ActionCode As Char
    Public EmployeeId As String
    Public WorkGroup As String
    Public Timestamp As Date

    Public ReadOnly Property Items() As String()
        Get
            Dim sItems(6) As String
            sItems(0) = Me.LogId.ToString
            sItems(1) = Me.CartId
            sItems(2) = Me.Zone
            ' The Char converts implicitly to a one-character String.
            sItems(3) = Me.ActionCode
            sItems(4) = Me.EmployeeId
            sItems(5) = Me.WorkGroup
            sItems(6) = Me.Timestamp.ToString

            Return sItems
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "{ " & String.Join(", ", Me.Items()) & " }"
    End Function
End Class
''' <summary>
''' Carries the same LogId and CartId fields as the master record, plus a sequence number and a tool
''' per line.
''' </summary>
Public Class FENROZALogDetailRecord
    Public LogId As Date
    Public CartId As String
    Public SeqNum As Integer
    Public ToolId As String
    Public Timestamp As Date

    Public ReadOnly Property Items() As String()
        Get
            Dim sItems(4) As String
            sItems(0) = Me.LogId.ToString
            sItems(1) = Me.CartId
            sItems(2) = Me.SeqNum.ToString
            sItems(3) = Me.ToolId
            sItems(4) = Me.Timestamp.ToString

            Return sItems
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "{ " & String.Join(", ", Me.Items()) & " }"
    End Function

End Class
''' <summary>
''' Puts master fields, employee names and detail fields (SeqNum, ToolId, Description) into one
''' twelve-item row.
''' </summary>
Public Class FENROZALogEntry
    Public LogId As Date
    Public CartId As String
    Public Zone As String
    Public ActionCode As Char
    Public EmployeeId As String
    Public LastName As String
    Public FirstName As String
    Public WorkGroup As String
    Public Timestamp As Date
    Public SeqNum As Integer
    Public ToolId As String
    Public Description As String

    Public ReadOnly Property Items() As String()
        Get
            Dim sItems(11) As String
            sItems(0) = Me.LogId.ToString
            sItems(1) = Me.CartId
            sItems(2) = Me.Zone
            sItems(3) = Me.ActionCode
            sItems(4) = Me.EmployeeId
            sItems(5) = Me.LastName
            sItems(6) = Me.FirstName
            sItems(7) = Me.WorkGroup
            sItems(8) = Me.Timestamp.ToString
            sItems(9) = SeqNum.ToString
            sItems(10) = ToolId
            sItems(11) = Description

            Return sItems
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "{ " & String.Join(", ", Me.Items()) & " }"
    End Function


End Class
''' <summary>
''' Describes one cart or tool action. It can be built empty, from a tag ID, from an existing
''' ToolRecord, or from a database row.
''' </summary>
Public Class FENROZAActivityRecord
    Public EntryID As Integer
    Public CartId As String
    Public Zone As String
    Public ActionCode As Char
    Public EmployeeId As String
    Public LastName As String
    Public FirstName As String
    Public WorkGroup As String
    Public Timestamp As Date
    Public TagID As String
    Public ToolId As String
    Public Remarks As String
    Public Disposition As Integer
    Public Inspected As Boolean
    Public Lanyard As Boolean
    Public Quantity As Integer
    Public ToolRec As ToolRecord
    Public DateIN As Date
    Public DateOut As Date
    ''' <summary>
    ''' Only the DataRow constructor fills this list. The other constructors leave it Nothing.
    ''' </summary>
    Public Photos As List(Of String)


    Public Sub New()
    End Sub
    Public Sub New(ByVal TID As String)
        Try
            ' TagID is assigned before the lookup, so it stays set even if the lookup throws.
            TagID = TID
            '   CLEANER TO CREATE TOOLRECORD WITH SQLQUERY ON TAGID
            ToolRec = DBMgr.LookUpToolByTagID(TID)

        Catch ex As Exception
            ' The error is shown to the user and the object is still built, with ToolRec possibly
            ' unset.
            MsgBox("Error creating new FENROZA Activity record:  " & getFullErrorMessage(ex))
        End Try
    End Sub
    Public Sub New(ByVal ToolRec As ToolRecord)
        Me.ToolRec = ToolRec
    End Sub
    Public Sub New(ByVal oDR As DataRow)
        Try
            ' Each column is read by name and converted implicitly; a null date or number keeps
            ' its default. The first missing or unconvertible column ends the constructor, and
            ' the fields after it keep their defaults.
            EntryID = oDR("EntryID").ToString()
            CartId = oDR("CartID").ToString()
            Zone = oDR("Zone").ToString()
            ' Assigning text to a Char keeps its first character. For example, "OUT" gives "O".
            ActionCode = oDR("ActionCode").ToString()
            FirstName = oDR("FirstName").ToString()
            LastName = oDR("LastName").ToString()
            WorkGroup = oDR("WorkGroup").ToString()
            If Not oDR.IsNull("TimeStamp") Then Timestamp = oDR("TimeStamp").ToString()
            ToolId = oDR("ToolID").ToString()
            TagID = oDR("TagID").ToString()
            Remarks = oDR("Remarks").ToString()
            Inspected = anythingToBoolean(oDR("Inspected"))
            Lanyard = anythingToBoolean(oDR("Lanyard"))
            ' Quantity is converted implicitly from the column's object value.
            If Not oDR.IsNull("Quantity") Then Quantity = oDR("Quantity")
            ' The Disposition text is converted implicitly to Integer.
            If Not oDR.IsNull("Disposition") Then Disposition = oDR("Disposition").ToString()
            If Not oDR.IsNull("DateIN") Then DateIN = oDR("DateIN").ToString()
            If Not oDR.IsNull("DateOUT") Then DateOut = oDR("DateOUT").ToString()
            ' These lookups depend on the ToolId read above, and they run only if every column
            ' before them was read without error.
            Photos = DBMgr.GetPhotosForTool(ToolId)
            ToolRec = DBMgr.LookupToolByToolID(ToolId)
        Catch ex As Exception
            ' The error is logged unconditionally and not rethrown, so the caller gets whatever
            ' fields were filled before the failure.
            AppLogger.LogMsgUncond(LogLevel.Important, getFullErrorMessage(ex))
        End Try

    End Sub
End Class
