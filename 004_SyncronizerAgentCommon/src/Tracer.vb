''' <summary>
''' Writes timestamped, indented trace lines for method entry, exit and free messages, gated by one
''' shared TraceSwitch chosen in the shared constructor. TraceEnter writes then indents, and
''' TraceLeave unindents then writes, so calls must be paired for nesting to line up. Each writer
''' sets Trace.IndentLevel to zero, pads with its own spaces, then restores the level.
''' </summary>
Public Class Tracer

    ''' <summary>
    ''' Write every call to log (Trace)
    ''' </summary>
    Public Shared ReadOnly Property Switch As System.Diagnostics.TraceSwitch

    ''' <summary>
    ''' The switch is named after the calling assembly's simple name (the text before the first
    ''' comma in its full name), and falls back to a switch named "TraceLevel" when that one is Off.
    ''' </summary>
    Shared Sub New()
        Dim AssemblyName As String = System.Reflection.Assembly.GetCallingAssembly.FullName
        AssemblyName = AssemblyName.Substring(0, AssemblyName.IndexOf(","))

        _Switch = New System.Diagnostics.TraceSwitch(AssemblyName, "Trace Switch")
        If Switch.Level = TraceLevel.Off Then
            _Switch = New System.Diagnostics.TraceSwitch("TraceLevel", "Trace Switch")
        End If

    End Sub

#Region "Tracing"

    Public Shared Sub TraceEnter(Optional ByVal message As String = Nothing)
        If Switch.Level >= TraceLevel.Verbose Then
            Dim IndentLevel As Integer = Trace.IndentLevel
            Trace.IndentLevel = 0
            ' Timestamp plus one space per indent level, so level 3 gives three spaces before the
            ' message.
            Trace.Write(DateTime.Now.ToString("MM/dd HH:mm:ss") + Space(IndentLevel))
            ' In VB an empty string also equals Nothing here, so "" falls back to the caller's
            ' name.
            If message = Nothing Then
                Trace.WriteLine(String.Format(" Enter {0}", GetCallingAssembly()))
            Else
                Trace.WriteLine(String.Format(" Enter {0}", message))
            End If
            Trace.IndentLevel = IndentLevel ' Must restore or Unindent won't work
            Trace.Indent()
        End If
    End Sub

    Public Shared Function GetCallingAssembly() As String

        ' Frame 2 skips this function and TraceEnter or TraceLeave, naming their caller as
        ' Assembly.Method; other callers get a different frame.
        Dim sf As StackFrame = New StackFrame(2)
        Dim CallingMethod As String = sf.GetMethod.Name
        Dim AssemblyName As String = sf.GetMethod.DeclaringType.Assembly.FullName
        AssemblyName = AssemblyName.Substring(0, AssemblyName.IndexOf(","))
        Return String.Format("{0}.{1}", AssemblyName, CallingMethod)
    End Function

    Public Shared Sub TraceLeave(Optional ByVal message As String = Nothing)
        If Switch.Level >= TraceLevel.Verbose Then
            ' Unindenting first aligns the exit line with its matching enter line.
            Trace.Unindent()
            Dim IndentLevel As Integer = Trace.IndentLevel
            Trace.IndentLevel = 0
            Trace.Write(DateTime.Now.ToString("MM/dd HH:mm:ss") + Space(IndentLevel))
            If message = Nothing Then
                Trace.WriteLine(String.Format(" Exit {0}", GetCallingAssembly()))
            Else
                Trace.WriteLine(String.Format(" Exit {0}", message))
            End If
            Trace.IndentLevel = IndentLevel ' Restore
        End If
    End Sub


    Public Shared Sub TraceWrite(ByVal message As String, Optional ByVal TraceLevel As TraceLevel = TraceLevel.Verbose)

        ' Lower levels are more severe, so a switch at Info passes Error, Warning and Info
        ' messages but not Verbose.
        If Switch.Level >= TraceLevel Then
            Dim IndentLevel As Integer = Trace.IndentLevel
            Trace.IndentLevel = 0
            Trace.Write(DateTime.Now.ToString("MM/dd HH:mm:ss") + Space(IndentLevel))
            Trace.WriteLine(message)
            Trace.IndentLevel = IndentLevel ' Restore
        End If

    End Sub

#End Region

End Class
