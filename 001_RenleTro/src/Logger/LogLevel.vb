Namespace Logger


    ''' <summary>
    '''  This enumeration is used to describe the different logging levels
    '''  which are generally accepted when logging information to a file or event log.  As a general guideline
    '''  any items below Warning (Warning included) should generally be independently verifiable to be considered relevant to the log.  Meaning
    '''  if you write something to the log in "red" it is assumed that the administrator reading the
    '''  log can independently verify that the each condition "red" text exists and is true.  This is 
    '''  important because in a user's environment the application should not have to write any sensitive information
    '''  to the log file which could be used by a malcious hacker to compromise the security of the system.
    ''' </summary>
    ''' <remarks></remarks>
    <CLSCompliant(True)> _
    Public Enum LogLevel

        ''' <summary>
        ''' Logging Level should be set to None while the application is in its development stage.  Once the testing
        ''' has gone sufficiently well it is the hope that the Logging Level can be set to Error.
        ''' </summary>
        ''' <remarks></remarks>
        None = 0

        ''' <summary>
        ''' An error condition exists which prevents part of the application from being used
        ''' or a major function performed by the application does not work.
        ''' We may not be able to prove this exists but we can have a reasonable doubt
        ''' that there was a failure condition.  If several "OK" and "Failed" operations are
        ''' enumerated we should see a failure condition present ("red" in nature) and we
        ''' should see a reason for the failure.  It is importan that the "failure" should not
        ''' provide sensitive data which could be used to compromised the user's security.  Example
        ''' [Comm Port 1 Failure: Invalid username/password combination].
        ''' </summary>
        ''' <remarks>
        ''' This level represents an expected error condition.  This is generally just "red text" such as
        ''' the application cannot find the db.sdf file or it is corrupted.
        ''' </remarks>
        Critical = 1

        ''' <summary>
        ''' This level represents a scenario that should not have happened or it is caught by the
        ''' try-catch (Exception ex) block.  This scenario does not exist because we expect this condition
        ''' to exist if we could think of it ahead of time we would write code to handle it more gracefully.
        ''' </summary>
        ''' <remarks>
        ''' This is the level of Error message that we would create a generic error 
        ''' message to describe and error.  This generic error should allow us to
        ''' try to isolate the reason why the 
        ''' catch (Exception ex) was invoked.
        ''' </remarks>
        [Error] = 2

        ''' <summary>
        ''' This level is Log condition that at some point may need to be reviewed to determine if
        ''' the condition exists.
        ''' </summary>
        ''' <remarks>
        ''' Warning level is a log condition that describes a condition at the time where the process is
        ''' not sure about the state of activity.  Meaning there are some requests that need further analysis
        ''' which may be information of a lower relevance to the general health of the system but may some day
        ''' become relevant to the proper troubleshooting of the system.  Some cases are:
        ''' User requested hours of operation at 7 PM, postponed to 8 PM.  Another example would be anytime
        ''' we log an activity in the system which we do not understand what is happening but we are pretty
        ''' sure that something is different than expected or should have been different from what might have
        ''' been desired.  Example:  PPP Server is not responding to our client PAP request, we should retry
        ''' and we will for a total of [n] times before giving up.
        ''' </remarks>
        Warning = 3

        ''' <summary>
        ''' Any activity which validates the system is working and can be documented
        ''' 
        ''' </summary>
        ''' <remarks>
        ''' This level of Information is used to document what the program is doing via 
        ''' logging messages into the log file.  This is information that an administrator
        ''' would read and walk away with the feeling that the program has enough information
        ''' that they could administer the application.  With help from the development team
        ''' they can understand what is occuring when there is a problem.  This information
        ''' should not be confidential and must be able to be understood by just about anybody.
        ''' Examples of this information could be "Server [SV123456789-00] is off-line,"
        ''' Attempting to retry the connection.  This example should not expose the IP address
        ''' of this server.  This does not mean turn off the off-line logging of this server
        ''' we still need to know at what time this is happening, but the actual IP address
        ''' would not be logged into the informational log.
        ''' </remarks>
        Information = 4

        ''' <summary>
        '''This level is very specific and is most likely a program control change which should not
        ''' happen during the productive phase of the program.
        ''' </summary>
        ''' <remarks>
        ''' This level represents exceptions for the Logging Level where the log level is increased
        ''' above the standard DEBUG or more severe log level.  This is a programmatic change
        ''' and this should not normally occur as an normal production condition.
        ''' This is where the program administrator wants to capture more information
        ''' about a system that is normally too high level.  For examples we may turning
        ''' Informational to the lowest level for 10 minutes so we can see how the system
        ''' reacts during some important system level activity.  Maybe the reader key is 
        ''' not working in the access control system.  We would log "Information" about the 
        ''' key request in order to see how the system is interacting with the server, but the
        ''' rest of the time there is too much noise in the log to pick out the reason why the 
        ''' reader key is not working.
        ''' </remarks>
        Configuration = 5

        ' Other names that callers use for the levels above.
        Fatal = Critical
        Crit = Critical
        ERR = [Error]
        ERR_MSG = [Error]
        Errors = [Error]
        Exception = [Error]
        WARN = Warning
        Important = Warning
        Log = Information
        Normal = Information
        Message = Information
        Trace = Configuration
        Debug = Configuration
        EXTDEBUG = Configuration

    End Enum

    <CLSCompliant(True)> _
    Public Module LogLevelNames
        ''' <summary>
        ''' The first name that LogLevel declares for Level (Error, not ERR or Exception).
        ''' </summary>
        Public Function LevelName(ByVal Level As LogLevel) As String
            Dim Field As Reflection.FieldInfo = Array.Find(GetType(LogLevel).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static), Function(f) Level.Equals(f.GetValue(Nothing)))
            Return If(Field Is Nothing, Level.ToString, Field.Name)
        End Function
    End Module

End Namespace
