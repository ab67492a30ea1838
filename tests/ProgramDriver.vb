Imports System.Data
Imports System.Data.SqlClient
Imports R1732___QualaTro

''' <summary>
''' Runs the program in the test's own process as its user would: frmMain's default instance, the
''' program's globals and the ToolSaver database behind the SQL Server stand-in. The modal dialogs
''' the program opens (badge and tool prompts, message and input boxes, editors) are answered in
''' order by the answers the test gives; a dialog with no answer left is closed and recorded.
''' </summary>
Friend Class ProgramDriver
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 50}
    Private ReadOnly mAnswers As New Queue(Of Action(Of Form))
    Private ReadOnly mOpen As New List(Of Form)
    Private mMain As frmMain
    Private ReadOnly mTestContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
    ''' <summary>The title of each dialog the program opened, in order.</summary>
    Public ReadOnly Dialogs As New List(Of String)

    Public Sub New(ParamArray Answers() As Action(Of Form))
        DBMgr = Nothing : ReadBadge = Nothing : ReadTools = Nothing : CurrentUsers = Nothing : IsReadOnly = False
        ' What the program hands back to its UI thread (a background worker's end, a picture box's
        ' loaded image) comes back through this thread's message loop, as in the program's own run.
        ' Mono's own context would hand it to the thread that first made one, and its forms put
        ' that context in place of any other unless AutoInstall is off.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Threading.SynchronizationContext.SetSynchronizationContext(New ThisThreadContext())
        ProgramDriver.Settings.SQLConnectionString = ConnectionString
        ' A user who started this version before: the first start's Upgrade would read the
        ' settings again and drop those that the test set before Start.
        ProgramDriver.Settings.SettingsUpgraded = True
        Answer(Answers)
        mTimer.Start()
    End Sub

    Public Shared ReadOnly Settings As R1732___QualaTro.My.MySettings = R1732___QualaTro.My.MySettings.Default

    ''' <summary>The program's own (app.config), unless TOOLSAVER_CONNECTION names another database.</summary>
    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("TOOLSAVER_CONNECTION"),
        Configuration.ConfigurationManager.AppSettings("SQLConnectionString"))

    Public Sub Answer(ParamArray Answers() As Action(Of Form))
        For Each A As Action(Of Form) In Answers
            mAnswers.Enqueue(A)
        Next
    End Sub

    ''' <summary>Opens the program's main form (its Load asks for the badge) and lets it settle.</summary>
    Public Function Start() As frmMain
        mMain = R1732___QualaTro.My.MyProject.Forms.frmMain
        mMain.Show()
        Pump()
        ' The start-up splash is clicked away, as a user may: its own thread draws beside this one.
        ClickSplashAway(mMain)
        Return mMain
    End Function

    Public Shared Sub Pump(Optional ByVal Milliseconds As Integer = 300)
        Dim Until As Date = Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While Now < Until
    End Sub

    ''' <summary>The open forms, copied again when the splash's thread opens or closes one meanwhile.</summary>
    Public Shared Function OpenForms() As List(Of Form)
        Do
            Try
                Return Application.OpenForms.Cast(Of Form)().ToList()
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        mOpen.RemoveAll(Function(o) o.IsDisposed OrElse Not o.Visible)
        ' A dialog of another thread (the start-up splash runs on its own) is not the user's
        ' to answer here: it is recorded and closed.
        For Each Other As Form In OpenForms().Where(Function(o) o.InvokeRequired AndAlso o.Modal AndAlso Not mOpen.Contains(o)).ToList()
            mOpen.Add(Other)
            Dialogs.Add("other thread: " & String.Join(" ", Descendants(Other).Select(Function(c) c.Text)))
            Other.BeginInvoke(New MethodInvoker(AddressOf Other.Close))
        Next
        ' Only the dialog on top is answered: the one beneath waits until it is on top again.
        Dim F As Form = OpenForms().LastOrDefault(Function(o) Not o.InvokeRequired AndAlso o.Modal AndAlso o.Visible)
        If F Is Nothing OrElse mOpen.Contains(F) Then Return
        mOpen.Add(F)
        Dialogs.Add(F.Text)
        ' Answered from the message loop, not inside this tick: a dialog that the answer opens
        ' gets its own answer from a later tick.
        Dim Reply As Action(Of Form) = If(mAnswers.Count = 0, Nothing, mAnswers.Dequeue())
        F.BeginInvoke(New MethodInvoker(Sub()
                                            Try
                                                Reply(F)
                                            Catch ex As Exception
                                                ' No answer, or the wrong dialog for it.
                                                Dialogs.Add("unanswered: " & String.Join(" ", Descendants(F).Select(Function(c) c.Text)))
                                                F.Close()
                                            End Try
                                        End Sub))
    End Sub

    ' Answers
    Public Shared Function Badge(ByVal Id As String) As Action(Of Form)
        Return Sub(f)
                   Dim Prompt As frmReadBadge = f
                   ' Nine characters submit the badge as they are typed.
                   Prompt.txtBadgeNumber.Text = Id
                   If Id.Length <> 9 Then Prompt.btnOK.PerformClick()
               End Sub
    End Function
    Public Shared Function ToolTag(ByVal Id As String) As Action(Of Form)
        Return Sub(f)
                   Dim Prompt As frmReadTool = f
                   Prompt.txtBadgeNumber.Text = Id
                   Prompt.btnOK.PerformClick()
               End Sub
    End Function
    ''' <summary>Clicks the dialog's button with this text (Yes, No, OK ...).</summary>
    Public Shared Function Click(ByVal ButtonText As String) As Action(Of Form)
        Return Sub(f) Descendants(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = ButtonText).PerformClick()
    End Function
    ''' <summary>Types into an input box and clicks OK.</summary>
    Public Shared Function Typed(ByVal Text As String) As Action(Of Form)
        Return Sub(f)
                   Descendants(f).OfType(Of TextBox)().First().Text = Text
                   Click("OK")(f)
               End Sub
    End Function

    Public Shared Function Descendants(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ' The database, with values as parameters
    Public Shared Function Rows(ByVal Sql As String, ParamArray Values() As Object) As DataTable
        Using Connection As New SqlConnection(ConnectionString), Command As New SqlCommand(Sql, Connection)
            For Index As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & Index, Values(Index))
            Next
            Dim Table As New DataTable()
            Connection.Open()
            Table.Load(Command.ExecuteReader())
            Return Table
        End Using
    End Function
    Public Shared Sub Exec(ByVal Sql As String, ParamArray Values() As Object)
        Rows(Sql, Values)
    End Sub

    ''' <summary>
    ''' The splash (start-up or About) runs on a worker thread of frmMain's: it is clicked away, as a
    ''' user may, until that worker ends (at most 10 s, so that no test waits for good).
    ''' </summary>
    Public Shared Sub ClickSplashAway(ByVal Main As frmMain)
        Dim Until As Date = Now.AddSeconds(10)
        Do While Main IsNot Nothing AndAlso Main.bwSplashy.IsBusy AndAlso Now < Until
            For Each Splash As Form In OpenForms().OfType(Of frmSplashTrans)().Where(Function(f) f.IsHandleCreated).ToList()
                Splash.BeginInvoke(New MethodInvoker(Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Splash, {EventArgs.Empty})))
            Next
            Pump(50)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The splash ends before the forms go.
        ClickSplashAway(mMain)
        mTimer.Stop()
        If VideoCam IsNot Nothing Then VideoCam.Stop()
        For Each F As Form In OpenForms()
            If Not F.InvokeRequired Then F.Dispose()
        Next
        ' The next test starts from new default forms, as a new start of the program would.
        R1732___QualaTro.My.MyProject.Forms.frmMain = Nothing
        R1732___QualaTro.My.MyProject.Forms.frmReadBadge = Nothing
        Pump(100)
        Threading.SynchronizationContext.SetSynchronizationContext(mTestContext)
        WindowsFormsSynchronizationContext.AutoInstall = True
    End Sub

    ''' <summary>Posts to the message loop of the thread that made it.</summary>
    Private Class ThisThreadContext
        Inherits Threading.SynchronizationContext
        Private ReadOnly mControl As New Control()

        Public Sub New()
            mControl.CreateControl()
        End Sub

        Public Overrides Sub Post(ByVal d As Threading.SendOrPostCallback, ByVal state As Object)
            mControl.BeginInvoke(d, state)
        End Sub
    End Class
End Class
