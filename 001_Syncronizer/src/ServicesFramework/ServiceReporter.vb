Namespace ServicesFramework
    ''' <summary>
    ''' Tracing Function 
    ''' 
    ''' </summary>
    ''' <remarks>
    ''' Compiler Contants
    ''' Switch with CONDITIONAL("TRACE")
    '''     #Const TRACE = True
    ''' </remarks>
    Public Class ServiceReporter
        Implements IDisposable
        ''' <summary>
        ''' Built from the calling assembly's simple name in the constructor, and replaced with a
        ''' switch named "TraceLevel" only when that level is Off.
        ''' </summary>
        Private _ts As TraceSwitch
        Public ReadOnly Property ts() As TraceSwitch
            Get
                Return _ts
            End Get
        End Property

        Private callingAssembly As String

        Private callingMethod As String
        'Current stack Frame
        Private s As StackFrame

        'Current Method 
        Private currentMethod As String

        Public Property TransactionID() As String
            Get
                Return _transaction
            End Get
            Set(ByVal Value As String)
                _transaction = Value
            End Set
        End Property

        Private _transaction As String

        ''' <summary>
        ''' Turns on  runtime tracing  through code 
        ''' </summary>
        Public Sub New()
            'Get the calling assembly 
            callingAssembly = System.Reflection.Assembly.GetCallingAssembly.FullName

            ' FullName always carries a comma-separated display name, so this keeps only the
            ' simple name; "MyLib, Culture=neutral" becomes "MyLib".
            callingAssembly = callingAssembly.Substring(0, callingAssembly.IndexOf(","))

            'Create a TraceSwitch object 
            _ts = New TraceSwitch(callingAssembly, "Trace Switch")

            ' Setting Verbose here overrides any configured level for this switch, so entry, exit
            ' and message lines are all written.
            _ts.Level = TraceLevel.Verbose
            'If Switch is off set it to the Default switch 
            'As keeping it off is really resource intensive 
            If _ts.Level = TraceLevel.Off Then
                _ts = New TraceSwitch("TraceLevel", "Trace Switch")
            End If

        End Sub


        Public Sub TraceEnter()
            ' Frame 1 is the method that called TraceEnter, so its name is what gets logged.
            s = New StackFrame(1)
            callingMethod = s.GetMethod.Name
            TraceEnter(callingMethod)
        End Sub
        Public Sub TraceEnter(ByVal message As String)

            If Not _ts.Level < TraceLevel.Verbose Then

                Dim indent As Integer = Trace.IndentLevel
                ' Remembered so TraceWrite can prefix messages with the method until TraceLeave
                ' clears it.
                currentMethod = message
                message = DateTime.Now.ToString("MM/dd HH:mm:ss ") & Space(indent) & "Entering " & message
                ' Indent is zeroed so the listener adds none before the timestamp; Space(indent)
                ' puts it after instead, so level 2 gives "MM/dd HH:mm:ss " plus two spaces.
                Trace.IndentLevel = 0
                Trace.WriteLine(message)
                Trace.IndentLevel = indent
                ' Each TraceEnter must be matched by a TraceLeave or later lines drift deeper.
                Trace.Indent()
            End If
            Trace.Flush()
        End Sub
        'Wipe out the subroutine name after exiting 
        Public Sub TraceLeave()
            s = New StackFrame(1)
            callingMethod = s.GetMethod.Name
            TraceLeave(callingMethod)
        End Sub
        Public Sub TraceLeave(ByVal message As String)
            If Not _ts.Level < TraceLevel.Verbose Then

                Dim indent As Integer
                ' Unindent comes first so the exit line lines up with its matching entry line.
                Trace.Unindent()
                indent = Trace.IndentLevel
                currentMethod = String.Empty
                message = DateTime.Now.ToString("MM/dd HH:mm:ss ") & Space(indent) & "Exiting " & message
                Trace.IndentLevel = 0
                Trace.WriteLine(message)
                Trace.IndentLevel = indent
            End If
            Trace.Flush()
        End Sub

        Public Sub TraceWriteException(ByRef ex As Exception)
            s = New StackFrame(1)
            callingMethod = s.GetMethod.Name

            TraceWrite("Exception occurred in " & callingAssembly & ":" & callingMethod & " Exception -> " & ex.Message)

            If _ts.Level = TraceLevel.Verbose Then
                TraceWrite("Call Stack: " & ex.ToString())
            End If

        End Sub
        Public Sub TraceWrite(ByVal message As String)
            TraceWrite(message, True, _ts.Level)
        End Sub
        Public Sub TraceWrite(ByVal message As String, ByVal TraceLevel As TraceLevel)
            TraceWrite(message, True, _ts.Level)
        End Sub

        Public Sub TraceWrite(ByVal message As String, ByVal ShowDate As Boolean)
            TraceWrite(message, ShowDate, _ts.Level)
        End Sub

        ''' <summary>
        ''' Write Debug Traces with out method name 
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="showdate"></param>
        ''' <remarks>
        ''' Supports Transaction Logging 
        '''     TraceMessage
        '''         [TransactionID]: Message
        ''' </remarks>
        Public Sub TraceWrite(ByVal message As String, ByVal showdate As Boolean, ByVal TraceLevel As TraceLevel)
            Dim Spaces As Integer
            If currentMethod = String.Empty Then
                ' Frame 2 skips this overload and the one-argument wrapper that called it; Start
                ' and Initialize are never recorded as the method name.
                s = New StackFrame(2)
                If Not s.GetMethod.Name = "Start" And Not s.GetMethod.Name = "Initialize" Then
                    currentMethod = s.GetMethod.Name
                End If
            End If


            If _ts.Level >= TraceLevel.Info Then
                ' Only Verbose writes anything; a switch at Info passes the outer test but
                ' produces no line.
                If _ts.Level >= TraceLevel.Verbose Then

                    Spaces = Trace.IndentLevel
                    Trace.IndentLevel = 0
                    'Display TransactionID 
                    If Not TransactionID = String.Empty Then
                        message = "[" & TransactionID & "]: " & message
                    End If

                    If Not currentMethod = String.Empty Then
                        ' Applied after the transaction prefix, giving "Method()-> [T1]: text".
                        message = "" & currentMethod & "()-> " & message
                    End If
                    If showdate Then
                        message = DateTime.Now.ToString("MM/dd HH:mm:ss ") & Space(Spaces) & message
                    End If
                    Trace.WriteLine(message)
                    Trace.IndentLevel = Spaces
                    message = Nothing
                End If
            End If
            Trace.Flush()
        End Sub
#Region "IDisposable Support"
        'Allows this object to be clean'd up manually as well as via the garbage collection
        Private disposedValue As Boolean = False        ' To detect redundant calls 'IDisposable

        'This function actually does the cleanup of the object 
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Trace.Listeners is shared by the whole process, so disposing one reporter
                    ' closes trace output for every other instance too.
                    Dim X As TraceListener
                    'Loop through listeners 
                    For Each X In Trace.Listeners
                        'Flush 
                        X.Flush()
                        'No more writes 
                        X.Close()
                        X.Dispose()
                    Next
                    'CleanUp'ing up 
                    currentMethod = Nothing
                    s = Nothing
                    callingAssembly = Nothing
                    callingMethod = Nothing
                    _ts = Nothing
                End If
            End If
            ' Set even when disposing is False, so a later Dispose(True) skips listener cleanup.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
