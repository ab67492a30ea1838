' Decodes a notification payload that holds one mandatory 16-bit count into an
' InventoryAttemptCountNtf. TryParse wraps Parse so callers get Nothing instead of an exception,
' and ToString gives a readable summary.
Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class InventoryAttemptCountNtf
        Inherits Mach1Ntf

        Public InventoryAttemptCount As UInt16

        ''' <summary>
        ''' Any exception raised inside Parse is swallowed here, so Nothing is the only sign of
        ''' failure that callers see.
        ''' </summary>
        Friend Shared Function TryParse(ByVal Data() As Byte) As InventoryAttemptCountNtf
            Try
                Return InventoryAttemptCountNtf.Parse(Data)
            Catch ex As Exception
            End Try

            Return Nothing
        End Function
        Friend Shared Function Parse(ByVal Data() As Byte) As InventoryAttemptCountNtf
            Dim NewMessage As New InventoryAttemptCountNtf
            Dim pr As New Mach1ParamReader(Data)

            ' Only the first two bytes are read, so any further bytes in Data are ignored.
            NewMessage.InventoryAttemptCount = pr.ReadManFixUInt16

            Return NewMessage
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Inventory Attempt Count Ntf: {0}", _
                                 InventoryAttemptCount)
        End Function

    End Class
End Namespace
