Imports System.Text

Namespace RFID.TagSys.L400

	''' <summary>
	''' Class for returning data from a tag reading.
	''' </summary>
	''' <remarks>This class is used to return the results of a tag read from the 
	''' L400 reader.</remarks>
	Public Class TagEvent

#Region "Private Instance Variables"

		Private mEventType As TagEventType
		Private mTimeStamp As ULong
		Private mChannel As Byte
		Private mTagType As TagType
		Private mTagSignal As Byte
		Private mTagInfo As UInt16
		Private mTagData() As Byte

#End Region

		Public Overrides Function ToString() As String
			Return DecodeTagId()
		End Function

#Region "Properties"

		''' <summary>
		''' The event type.  Is essentially a cause for tag presence.
		''' </summary>
		Public Property EventType() As TagEventType
			Get
				Return mEventType
			End Get
			Set(ByVal Value As TagEventType)
				mEventType = Value
			End Set
		End Property

		''' <summary>
		''' The time stamp of the event in milliseconds.
		''' </summary>
		Public Property TimeStamp() As ULong
			Get
				Return mTimeStamp
			End Get
			Set(ByVal Value As ULong)
				mTimeStamp = Value
			End Set
		End Property

		''' <summary>
		''' The time stamp of the event converted as a datetime value.
		''' </summary>
		Public ReadOnly Property TimeStampAsDate() As Date
			Get
				' TimeStamp counts milliseconds from 1980-01-01. For example, 86,400,000 gives
				' 1980-01-02 00:00.
				Dim ReturnDate As Date = New Date(1980, 1, 1)
				Dim ReturnGUI As Date = ReturnDate

				Return ReturnGUI.AddMilliseconds(mTimeStamp)
			End Get
		End Property

		''' <summary>
		''' The channel that was associated with the tag event.
		''' </summary>
		Public Property Channel() As Byte
			Get
				Return mChannel
			End Get
			Set(ByVal value As Byte)
				mChannel = value
			End Set
		End Property

		''' <summary>
		''' The tag type that triggered the reading.
		''' </summary>
		Public Property TagType() As TagType
			Get
				Return mTagType
			End Get
			Set(ByVal Value As TagType)
				mTagType = Value
			End Set
		End Property

		''' <summary>
		''' The strength of the tag signal when it was read.
		''' </summary>
		Public Property TagSignal() As Byte
			Get
				Return mTagSignal
			End Get
			Set(ByVal Value As Byte)
				mTagSignal = Value
			End Set
		End Property

		''' <summary>
		''' The signal strength displayed as a percentage between 0 and 100 percent.
		''' </summary>
		Public ReadOnly Property TagSignalAsPercentage() As String
			Get
				' P0 multiplies by 100, so 75 shows as "75 %". A byte can reach 255, which shows
				' as "255 %".
				Return (mTagSignal / 100).ToString("P0")
			End Get
		End Property

		''' <summary>
		''' Any extra information relating to the tag.  Used by the ISO15693 tags.
		''' </summary>
		Public Property TagInfo() As UInt16
			Get
				Return mTagInfo
			End Get
			Set(ByVal Value As UInt16)
				mTagInfo = Value
			End Set
		End Property

		''' <summary>
		''' The tag data.
		''' </summary>
		Public ReadOnly Property TagData() As Byte()
			Get
				Return mTagData
			End Get
		End Property

#End Region

#Region "Constructors"

		Public Sub New()
		End Sub

		''' <summary>
		''' This class constructor initializes the class from another object.
		''' </summary>
		''' <param name="Value">The Object to copy initialization data from.</param>
		Public Sub New(ByVal Value As TagEvent)
			mChannel = Value.Channel
			mTimeStamp = Value.TimeStamp
			mEventType = Value.EventType
			mTagType = Value.TagType
			mTagInfo = Value.TagInfo
			mTagSignal = Value.TagSignal

			' Copies the bytes, so the two events do not share one buffer. The source TagData must
			' not be Nothing.
			SetTagData(Value.TagData)
		End Sub

#End Region

#Region "Public Methods"

		Public Sub GetTagData(ByRef TagData() As Byte)
			ReDim TagData((mTagData.Length - 1))

			Array.Copy(mTagData, TagData, mTagData.Length)
		End Sub

		''' <summary>
		''' Copies the caller's bytes. A later change to the caller's array does not reach this
		''' event.
		''' </summary>
		Public Sub SetTagData(ByVal TagData() As Byte)
			ReDim mTagData((TagData.Length - 1))

			Array.Copy(TagData, mTagData, TagData.Length)
		End Sub

		Public Function DecodeTagId() As String
			Dim ReturnVal As String = ""

			Select Case mTagType
				Case RFID.TagSys.L400.TagType.ISO15693, RFID.TagSys.L400.TagType.C370
					' Hex with no separators: bytes E0 04 give "E004". Other tag types give "".
					ReturnVal = BitConverter.ToString(mTagData).Replace("-", "")
			End Select

			Return ReturnVal
		End Function

		Public Function DecodeTagData() As String
			Dim ReturnVal As String = ""

			Select Case mTagType
				Case RFID.TagSys.L400.TagType.C370
					' ASCII text after the first 8 bytes. Exactly 8 bytes gives "". Fewer than 8
					' bytes throws, and non-ASCII bytes become "?".
					ReturnVal = Encoding.ASCII.GetString(mTagData, 8, mTagData.Length - 8)
			End Select

			Return ReturnVal
		End Function

#End Region

	End Class
End Namespace
