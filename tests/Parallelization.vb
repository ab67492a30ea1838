' Tests run one at a time: they share the program's globals, forms and database, and under Mono a socat
' that one test starts or stops (SocatPty) can hold up other tests' socket connects past their 1 s timeout.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<Assembly: TestFramework("Tests.DisplayFirst", "Tests")>

''' <summary>
''' Opens Mono's X display before any test runs, and so before any child process: that open fails now
''' and then while a child process ends (a test's socat, xdotool or program), and Mono's WinForms never
''' tries it again in that process.
''' </summary>
Public Class DisplayFirst
    Inherits Xunit.Sdk.XunitTestFramework

    Public Sub New(ByVal Sink As Xunit.Abstractions.IMessageSink)
        MyBase.New(Sink)
        Try
            Application.DoEvents()
        Catch ex As Exception
            ' No display: the tests that need one fail on their own.
        End Try
    End Sub
End Class
