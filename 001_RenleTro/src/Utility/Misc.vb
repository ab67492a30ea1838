Namespace Utility
Public Module Misc
    ''' <summary>The same eight bits read as a signed byte.</summary>
    <CLSCompliant(False)> Public Function ByteToSByte(ByVal Value As Byte) As SByte
        Return CSByte(If(Value > 127, CInt(Value) - 256, CInt(Value)))
    End Function
End Module
End Namespace
