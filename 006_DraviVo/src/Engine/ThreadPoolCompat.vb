Option Strict Off
Imports System.Threading

''' <summary>net48 form of ThreadPool.PendingWorkItemCount: the thread-pool work items still running.</summary>
Friend Module ThreadPoolCompat
    Friend Function PendingWorkItemCount() As Integer
        Dim maxWorkers, maxIo, freeWorkers, freeIo As Integer
        ThreadPool.GetMaxThreads(maxWorkers, maxIo)
        ThreadPool.GetAvailableThreads(freeWorkers, freeIo)
        Return maxWorkers - freeWorkers
    End Function
End Module
