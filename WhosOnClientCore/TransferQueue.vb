' A site's transfer queue (department queue) with its state and load (clsSite.TransferQueues).
Public Class TransferQueue
    Public Enum TransferQueueStatus
        Open
        QueueDisabled
        NoOperator
    End Enum

    Public Property Number As Integer
    Public Property Name As String = ""
    Public Property Status As TransferQueueStatus
    Public Property CurrentQueueCount As Integer
    Public Property MaxInQueue As Integer
End Class
