Public Class SystemManager

    Public Enum ReaderType
        L400 = 0
        S002 = 1
    End Enum

    Public Reader_Type As ReaderType
    Public L400Antennas As Integer

    Public Delegate Sub TagReadDelegate(ByVal TID As ULong)
    Public Event TagRead As TagReadDelegate


    Private Sub ProcessTagRead(ByVal TID As ULong)
        ' With no handlers attached this does nothing; handlers run synchronously on the
        ' thread that calls it.
        RaiseEvent TagRead(TID)
    End Sub

    Public DBMgr As DBManager

End Class
