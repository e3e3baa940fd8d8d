Imports System.Threading
Imports Xunit.Runners

''' <summary>Runs the tests of this assembly in this process and prints each failure and the totals.</summary>
Public Module Program

    ''' <summary>
    ''' Runs the tests in this process without an AppDomain; the first argument, if given, selects
    ''' the test class. Interlocked is used because the callbacks can run on other threads. After
    ''' completion is signalled, it waits for Idle, because disposing a runner that is still busy
    ''' fails. The exit code is 0 only if nothing failed and at least one test passed, so a filter
    ''' that matches nothing also returns 1.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim finished As New ManualResetEvent(False)
        Dim passed, failed, skipped As Integer
        Using runner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Program).Assembly.Location)
            runner.OnTestPassed = Sub(info) Interlocked.Increment(passed)
            runner.OnTestSkipped = Sub(info) Interlocked.Increment(skipped)
            runner.OnTestFailed = Sub(info)
                                                Interlocked.Increment(failed)
                                                Console.WriteLine("[FAIL] " & info.TestDisplayName & vbLf & info.ExceptionMessage & vbLf & info.ExceptionStackTrace)
                                            End Sub
            runner.OnExecutionComplete = Sub(info) finished.Set()
            runner.Start(If(args.Length > 0, args(0), Nothing))
            finished.WaitOne()
            While runner.Status <> AssemblyRunnerStatus.Idle
                Thread.Sleep(50)
            End While
        End Using
        Console.WriteLine(passed & " passed, " & failed & " failed" & If(skipped > 0, ", " & skipped & " skipped", ""))
        Return If(failed = 0 AndAlso passed > 0, 0, 1)
    End Function

End Module
