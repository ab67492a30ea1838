Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Logger

<CLSCompliant(True)>
Public Class GUILogger
    Inherits Logger

    Private Const MAX_LOG_ENTRIES As Integer = 200
    Private mLogListView As ListView

    ''' <summary>
    ''' Touches the ListView directly, so construct this on the thread that owns it. Any existing
    ''' columns are replaced.
    ''' </summary>
    Public Sub New(ByVal LogLevel As LogLevel, ByVal LogListView As ListView)
        MyBase.New(LogLevel)

        ' Initialize ListView Columns
        Dim HdrNames As String() = {"Timestamp", "Level", "Message"}
        Dim HdrWidths As Integer() = {100, 100, 1000}
        mLogListView = LogListView
        mLogListView.Columns.Clear()
        For i As Integer = 0 To HdrNames.Length - 1
            mLogListView.Columns.Add(HdrNames(i), HdrWidths(i), HorizontalAlignment.Left)
        Next
        mLogListView.FullRowSelect = True
        mLogListView.GridLines = True
        mLogListView.View = View.Details
    End Sub

    Public Sub Clear()
        ' Only the items are removed; the columns set up in New are kept.
        mLogListView.Items.Clear()
    End Sub

    Protected Friend Overrides Function LogMessage(
            ByVal Timestamp As DateTime,
            ByVal Level As LogLevel,
            ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            ' Formatting happens on the calling thread, so a malformed Fmt is dropped here with
            ' False.
            Dim Message As String = String.Format(Fmt, Params)
            Me.HandleLogMessage(Timestamp, Level, Message)
            Return True
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
        Return False
    End Function

    '  Could be called from other thread - make sure to use Control.BeginInvoke()
    Protected Delegate Sub LogMessageDelegate(ByVal Timestamp As DateTime, ByVal Level As LogLevel, ByVal Message As String)
    Protected Friend Sub HandleLogMessage(
            ByVal Timestamp As DateTime,
            ByVal Level As LogLevel,
            ByVal Message As String)
        Try
            ' BeginInvoke queues this same method onto the UI thread and returns at once; there
            ' InvokeRequired is False and the other branch runs. If the ListView has no handle
            ' yet, BeginInvoke throws and the message is lost.
            If Me.mLogListView.InvokeRequired Then
                Me.mLogListView.BeginInvoke(
                    New LogMessageDelegate(AddressOf Me.HandleLogMessage),
                    New Object() {Timestamp, Level, Message}
                )
            Else
                '  Get rid of the top item if needed to limit the number of log entries
                While Me.mLogListView.Items.Count >= MAX_LOG_ENTRIES
                    ' Trims to 199 rows before the add, so the list holds at most 200.
                    mLogListView.Items.RemoveAt(0)
                End While

                '  If a CRITICAL or ERROR message, change the background to red
                Dim BackColor As Color
                ' Critical and Error share one colour and Warning has another; every other level
                ' stays white.
                Select Case Level
                    Case LogLevel.Critical
                        BackColor = Color.LightPink
                    Case LogLevel.Error
                        BackColor = Color.LightPink
                    Case LogLevel.Warning
                        BackColor = Color.LightGoldenrodYellow
                    Case LogLevel.Information
                        BackColor = Color.White
                    Case LogLevel.Configuration
                        BackColor = Color.White
                    Case Else
                        BackColor = Color.White
                End Select

                ' Create item
                Dim ts As String = Timestamp.ToString("MM/dd HH:mm:ss")
                Dim levelstr As String = LevelName(Level)
                Dim item As New ListViewItem(
                    New String() {
                        ts,
                        levelstr,
                        Message
                    }
                )
                item.BackColor = BackColor
                mLogListView.Items.Add(item)
                ' Scrolls, only when it is not in view already, so the newest row is visible.
                item.EnsureVisible()
            End If
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
    End Sub
End Class

End Namespace
