' Runs the tests on this thread (the window's), and closes with "N passed, N failed".
Public Class TestMain
    ''' <summary>
    ''' Marks the entry thread single-threaded apartment, the thread every test runs on.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Dim runner As New NUnit.Framework.Api.NUnitTestAssemblyRunner(New NUnit.Framework.Api.DefaultTestAssemblyBuilder())
        ' Zero workers makes NUnit run tests on this calling thread, not a worker pool.
        runner.Load(GetType(TestMain).Assembly, New Dictionary(Of String, Object) From {{"NumberOfTestWorkers", 0}})
        Dim result As NUnit.Framework.Interfaces.ITestResult = runner.Run(Nothing, NUnit.Framework.Internal.TestFilter.Empty)
        Program.Close()
        Report(result)
        Console.WriteLine(result.PassCount.ToString() + " passed, " + result.FailCount.ToString() + " failed")
        ' Exits 1 on any failure or when nothing passed, so "0 passed, 0 failed" still fails.
        Environment.Exit(If(result.FailCount = 0 AndAlso result.PassCount > 0, 0, 1))
    End Sub

    ''' <summary>
    ''' Walks results depth first, printing only leaves, so suites and fixtures add no lines.
    ''' </summary>
    Private Shared Sub Report(result As NUnit.Framework.Interfaces.ITestResult)
        If Not result.HasChildren Then
            Console.WriteLine(result.ResultState.Status.ToString().ToUpper() + " " + result.FullName + If(result.Message <> "", ": " + result.Message, ""))
        End If
        For Each child As NUnit.Framework.Interfaces.ITestResult In result.Children
            Report(child)
        Next
    End Sub
End Class
