' Integer status codes for S002Comm: zero for success and negative values for host-side
' communication failures, kept apart from the positive codes the reader returns that ErrorMsg also
' translates.
Namespace RFID.TagSys.S002
Partial Public Class S002Comm

    Private Const SRADBUFFERSIZE As Integer = 256
    Private Const MAXTAGITBLOCKSIZE As Integer = 64
    Private Const MAXTAGITBLOCK As Integer = 4

    'COMMRESULT
    Private Const COMMSUCCESS As Integer = 0
    Private Const COMMPORTERROR As Integer = -1
    Private Const COMMBUFFEREMPTY As Integer = -2
    Private Const COMMFAILEDCRC As Integer = -3
    Private Const COMMINVBUFSIZE As Integer = -4
    Private Const COMMANDNOTSUPPORTED As Integer = -5
    Private Const COMMINVPAR As Integer = -7
    Private Const COMMREADERERROR As Integer = -8

End Class
End Namespace
