Namespace RENTAVIK

    ''' <summary>
    ''' The <c>ChannelState</c> enumeration specifies the RENTAVIK state of the 
    ''' channel 
    ''' </summary>
    ''' <remarks>
    ''' The ChannelState Enumeration is used to identify the state of a RENTAVIK 
    ''' Channel with respect to the activity occuring on the channel.
    ''' Additionally, the ChannelState is used to prevent illegal
    ''' changes in the management of the RENTAVIK channel states
    ''' </remarks>
    <CLSCompliant(True)> Public Enum ChannelState

        ''' <summary>
        ''' Specifies the Channel has been opened for the first time after the object
        ''' was declared.  The value of this enumeration is 0 (Zero)
        ''' </summary>
        Initialized

        ''' <summary>
        ''' Specifies the Channel is currently being opened.
        ''' The value of this enumeration is 1 (One)
        ''' </summary>
        Starting

        ''' <summary>
        ''' Specifies the Channel is open and active.  There are no outstanding pending
        ''' operations on the communications channel.
        ''' The value of this enumeration is 2 (Two)
        ''' </summary>
        Active

        ''' <summary>
        ''' Specifies that the active channel is awaiting a close or abort command.  Once this
        ''' state has been started an Abort call will immediatly close the channel by writting
        ''' a channel Abort message back to the source of the message(s).
        ''' Close messages will be delivered to supress any errors after the Channel Pending
        ''' Close state has been achieved.  Once Pending Close as been set all pending/outstainding
        ''' data transfer will be flushed and an <c>ACK</c> (Acknowledgement) will be written
        ''' before written the Channel set to the Closed (5) enumertion.
        ''' The value of this enumeration is 3 (Three)
        ''' </summary>
        ClosePending

        ''' <summary>
        ''' Specifies the Channel is in the process of gracefully being closed 
        ''' The channel will accept no more messages are accepted by a ClosePending
        ''' channel.  The only exception being Abort messages.
        ''' This state is always passed through when closing the channel.
        ''' The value of this enumeration is 4 (Four)
        ''' </summary>
        Closing

        ''' <summary>
        ''' Specifies the Channel has been closed and is no longer able to transfer messages back
        ''' and forth between the two RENTAVIK Clients.  Any messages sent to a close channel are
        ''' discarded.  The channel will remain in this state until it has been collected by the object
        ''' from the collection.  The value of this enumeration is 5 (Five)
        ''' The value of this enumeration is 5 (Five)
        ''' </summary>
        Closed

        ''' <summary>
        ''' Specifies the Channel was aborted by one of the parties.
        ''' The channel is in the process of reporting an Abort status to the input/output 
        ''' devices.
        ''' The value of this enumeration is 6 (Six)
        ''' </summary>
        Aborted

    End Enum

    ''' <summary>
    ''' The <c>MessageType</c> enumeration specifies the RENTAVIK Message Type 
    ''' </summary>
    ''' <remarks>
    ''' The <c>MessageType</c> Enumeration is used to identify the type of message 
    ''' that is being delivered to or from a client.
    ''' </remarks>
    <CLSCompliant(True)> Public Enum MessageType

        ''' <summary>
        ''' <c>UNKNOWN</c> specifies the message type is not known.
        ''' The value of this enumeration is 0 (Zero)
        ''' </summary>
        UNK

        ''' <summary>
        ''' <c>MESSAGE</c> specifies the packet is a message.
        ''' The follow are examples of a message:
        ''' <code>
        '''     Dim PacketType as MessageType
        '''     PacketType = MessageType.MSG
        ''' </code>
        ''' </summary>
        MSG

        ''' <summary>
        ''' <c>REPLY</c> specifies the packet is a reply (acknowledgement - "ACK").
        ''' </summary>
        RPY

        ''' <summary>
        ''' <c>ANSWER</c> specifies the packet is a answer (response) and can also answer the reply
        ''' </summary>
        ANS

        ''' <summary>
        ''' <c>NULL</c> specifies the packet is an empty message
        ''' </summary>
        NUL

        ''' <summary>
        ''' <c>ERROR</c> specifies the packet is an error message
        ''' </summary>
        ERR


    End Enum

End Namespace
