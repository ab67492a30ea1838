''' <summary> A record forzone user. </summary>
''' <remarks> IT contract requires us to track and store vital
'''                   information about Authorized Zone Users. </remarks>
Public Class EmployeeRecord

    ''' <summary> Zone User Info: The zone user's Employee Id. </summary>
    Public EmployeeId As String

    ''' <summary> Zone User Info: The zone user's Last Name. </summary>
    Public LastName As String

    ''' <summary> Zone User Info: The zone user's First Name. </summary>
    Public FirstName As String

    ''' <summary> Their EmployeeID, or RFID tagid depending on the location's setup </summary>
    Public TagID As String

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Values are stored as given, with no checks, so Nothing is kept.
    ''' </summary>
    Public Sub New(ByVal EmployeeId As String, ByVal LastName As String, ByVal FirstName As String, ByVal TagID As String)
        Me.EmployeeId = EmployeeId
        Me.LastName = LastName
        Me.FirstName = FirstName
        Me.TagID = TagID
    End Sub

    ''' <summary> Returns TagAssocRecord for employee associated with this record.
    '''           This returns the tag or employee id, depending on the setup of the program </summary>
    Public Function GetTagAssocRec() As TagAssocRecord
        ' Exact, case-sensitive match; any other setting uses TagID, which is Nothing after the
        ' parameterless constructor.
        If My.Settings.EmployeeIDType = "BARCODE" Then
            Return New TagAssocRecord(Me.EmployeeId, "E"c, Me.EmployeeId)
        End If

        Return New TagAssocRecord(Me.TagID, "E"c, Me.EmployeeId)
    End Function


    Public Enum EmployeeBadgeType
        RFID
        BARCODE
    End Enum

#Region "Dervived Properties"
    ''' <summary> The zone user's Name. </summary>
    ''' <value> "Lastname, Firstname". </value>
    Public ReadOnly Property Name() As String
        Get
            ' A Nothing part joins as empty: LastName "B" with FirstName Nothing gives "B, ".
            Return Me.LastName + ", " + Me.FirstName
        End Get
    End Property

    ''' <summary> Return this Zone User's info as a String array. </summary>
    ''' <returns> The String array containing { EmployeeId, LastName, FirstName }. </returns>
    Public ReadOnly Property Items() As String()
        Get
            ' Order is fixed as EmployeeId, LastName, FirstName, in a new array each call.
            Return New String(2) {Me.EmployeeId, Me.LastName, Me.FirstName}
        End Get
    End Property
#End Region

    ''' <summary> Returns the components of the User. </summary>
    ''' <returns> A String containing { EmployeeId, LastName, FirstName }. </returns>
    Public Overrides Function ToString() As String
        ' EmployeeId "7", LastName "B", FirstName "A" gives "{ 7, B, A }".
        Return "{ " + String.Join(", ", Items) + " }"
    End Function
End Class
