' Builds the parameter section of a Mach1 message in a ByteWriter, using the layouts that
' Mach1ParamReader reads back. Overloads cover each signed and unsigned width from 8 to 64 bits.
' Mandatory fixed values are written raw, and mandatory variable arrays are written as a UInt16
' byte length followed by the elements. The optional forms put a one-byte parameter id in front of
' either layout. Fields land in the buffer in call order, so the sequence of calls is the order on
' the wire, and Data returns the bytes gathered so far.
Imports RenleTro.Utility

Namespace RFID.Impinj
    <CLSCompliant(False)> _
    Public Class Mach1ParamWriter
        ''' <summary>
        ''' Upper bound, in bytes, on the payload of a variable parameter. Every WriteManVar
        ''' overload checks it before writing anything, and a total of exactly 1023 passes.
        ''' </summary>
        Private Const MaxVariableParameterLength As UInt16 = 1023

        ''' <summary>
        ''' Accumulates every written field; this class never resets it, so one instance builds one
        ''' parameter section.
        ''' </summary>
        Private bw As ByteWriter

        Public Sub New()
            bw = New ByteWriter
        End Sub
        ''' <summary>
        ''' Exposes the bytes accumulated so far, as ByteWriter.Data yields them.
        ''' </summary>
        Public ReadOnly Property Data() As Byte()
            Get
                Return bw.Data
            End Get
        End Property

        ''' <summary>
        ''' Mandatory fixed values carry no id or length. The overload picked by the argument's
        ''' static type sets the width, so WriteManFix(5) binds to the Int32 overload and writes 4
        ''' bytes.
        ''' </summary>
        Public Sub WriteManFix(ByVal value As Byte)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As UInt16)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As UInt32)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As UInt64)
            bw.Write(value)
        End Sub

        Public Sub WriteManFix(ByVal value As SByte)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As Int16)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As Int32)
            bw.Write(value)
        End Sub
        Public Sub WriteManFix(ByVal value As Int64)
            bw.Write(value)
        End Sub

        ''' <summary>
        ''' Computes the byte count as element count times element size and rejects totals over 1023
        ''' before writing anything. It then writes the UInt16 count followed by each element; a
        ''' Nothing array fails on values.Length.
        ''' </summary>
        Public Sub WriteManVar(ByVal values() As Byte)
            ' For a byte array the count equals values.Length, so 10 bytes give a length field of
            ' 10 and 12 bytes written in all.
            Dim bytes_written As UInt16 = values.Length * 1

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            ' The length field counts bytes, not elements, which matches how Mach1ParamReader
            ' divides it by the element size.
            bw.Write(bytes_written)

            For Each value As Byte In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As UInt16)
            ' Each element takes two bytes, so 512 values give 1024 and are rejected, while 511
            ' values give 1022 and pass.
            Dim bytes_written As UInt16 = values.Length * 2

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As UInt16 In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As UInt32)
            ' Each element takes four bytes, so at most 255 values fit (1020 bytes); 256 values
            ' give 1024 and throw.
            Dim bytes_written As UInt16 = values.Length * 4

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As UInt32 In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As UInt64)
            ' Each element takes eight bytes, so at most 127 values fit (1016 bytes).
            Dim bytes_written As UInt16 = values.Length * 8

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As UInt64 In values
                bw.Write(value)
            Next
        End Sub

        Public Sub WriteManVar(ByVal values() As SByte)
            Dim bytes_written As UInt16 = values.Length * 1

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As SByte In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As Int16)
            Dim bytes_written As UInt16 = values.Length * 2

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As Int16 In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As Int32)
            Dim bytes_written As UInt16 = values.Length * 4

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As Int32 In values
                bw.Write(value)
            Next
        End Sub
        Public Sub WriteManVar(ByVal values() As Int64)
            Dim bytes_written As UInt16 = values.Length * 8

            If bytes_written > MaxVariableParameterLength Then
                Throw New ArgumentException( _
                    String.Format("values array must be less than {0} bytes total", _
                                  MaxVariableParameterLength))
            End If

            bw.Write(bytes_written)

            For Each value As Int64 In values
                bw.Write(value)
            Next
        End Sub

        ''' <summary>
        ''' The id arrives as an Integer and is narrowed with CByte, so it must lie between 0 and
        ''' 255; the value follows at the width of its overload.
        ''' </summary>
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As Byte)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As UInt16)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As UInt32)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As UInt64)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub

        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As SByte)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As Int16)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As Int32)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub
        Public Sub WriteOptFix(ByVal ParamId As Integer, ByVal value As Int64)
            bw.Write(CByte(ParamId))
            bw.Write(value)
        End Sub

        ''' <summary>
        ''' Writes the id byte, then hands the length and elements to WriteManVar. The id is already
        ''' in the buffer if WriteManVar then rejects the array.
        ''' </summary>
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Byte)
            bw.Write(ParamId)
            ' For id 2 and {&HAA, &HBB} the output is the id, a length field of 2 and the two
            ' bytes, 5 bytes in all, which is the layout ReadOptVarUInt8 expects.
            WriteManVar(values)
        End Sub
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt16)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt32)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As UInt64)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub

        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As SByte)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int16)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int32)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub
        ''' <summary>
        ''' Eight-byte elements again cap the array at 127 values, and the id is written before that
        ''' check runs.
        ''' </summary>
        Public Sub WriteOptVar(ByVal ParamId As Byte, ByVal values() As Int64)
            bw.Write(ParamId)
            WriteManVar(values)
        End Sub

    End Class
End Namespace
