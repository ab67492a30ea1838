' Holds the stored C240 password fields, the baud-rate field and mError, the shared status the
' command methods write.
Namespace RFID.TagSys.S002
Partial Public Class S002Comm

#Region "Local Data, Types and Constants"

    Private Password1 As ULong = &HAAAAAAAAAAAAAAAAUL
    Private Password2 As ULong = &H0
    Private mBaudRate As Integer = 38400
    Private mError As Integer

#End Region

End Class
End Namespace
