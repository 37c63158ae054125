Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>Process.WaitForExitAsync, which .NET Framework 4.8 and Mono lack.</summary>
Friend Module ProcessExtensions
    ''' <summary>Waits on a pool thread; throws OperationCanceledException when ct fires first.</summary>
    <Extension>
    Friend Function WaitForExitAsync(proc As Process, ct As CancellationToken) As Task
        Return Task.Run(Sub()
                            Do Until proc.WaitForExit(100)
                                ct.ThrowIfCancellationRequested()
                            Loop
                        End Sub)
    End Function
End Module
