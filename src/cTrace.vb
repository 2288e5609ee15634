' Writes timestamped error, warning, info and verbose lines through the shared
' System.Diagnostics.Trace, filtered by a TraceSwitch, into a size-capped file in the user's
' Personal folder. All state is shared, so initTrace must set the file and switch names before the
' first trace call. Each trace method lazily creates the switch. The first message that passes it
' opens the file, attaches a listener and writes a header, and Terminate closes the Trace
' listeners once.
Imports System
Imports System.Reflection
Imports System.Diagnostics
Imports System.IO

Public Class cTrace

    Shared mvartraceSwitch As TraceSwitch
    Shared mvarbIsInitialize As Boolean
    Shared mvarbIsTerminate As Boolean
    Shared mvarFileWriter As FileStream

    Shared mvarSwitchname As String
    Shared mvarFilename As String
    Shared mvarTextListener As TextWriterTraceListener

    ''' <summary>
    ''' Size limit in bytes. A longer file is deleted and started fresh when the file is opened;
    ''' otherwise new lines are appended.
    ''' </summary>
    Const MAXTRACESIZE As Long = 1000000
    Shared mvarbIsTraceLogHeader As Boolean

    Private Shared Sub IniTraceFile()
        Dim bRecreated As Boolean = True
        Dim traceFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), mvarFilename)
        If File.Exists(traceFilePath) Then
            Dim fi As New FileInfo(traceFilePath)
            If fi.Length > MAXTRACESIZE Then
                fi.Delete()
            Else
                bRecreated = False
            End If
        End If
        If bRecreated Then
            mvarFileWriter = New FileStream(traceFilePath, FileMode.OpenOrCreate)
        Else
            mvarFileWriter = New FileStream(traceFilePath, FileMode.Append)
        End If
        mvarTextListener = New System.Diagnostics.TextWriterTraceListener(mvarFileWriter)
        ' The listener joins the process-wide Trace listener list, so other Trace output in the
        ' process also lands in this file.
        System.Diagnostics.Trace.Listeners.Add(mvarTextListener)
    End Sub

    Private Shared Sub InternalInit()
        If Not mvarbIsInitialize Then

            ' With AutoFlush on, each line is flushed to the file as soon as it is written rather
            ' than only on Terminate.
            System.Diagnostics.Trace.AutoFlush = True
            ' The switch level is read by name from the application configuration; levels run
            ' Error, Warning, Info, Verbose, and each check is true at its own level and above.
            ' Example: level Warning lets TraceError and TraceWarning through but skips TraceInfo
            ' and TraceVerbose.
            mvartraceSwitch = New Diagnostics.TraceSwitch(mvarSwitchname, "")
            mvarbIsInitialize = True
        End If
    End Sub

    Private Shared Sub TraceLogHeader()
        If Not mvarbIsTraceLogHeader Then
            IniTraceFile()
            ' Set once the file is open, so the file is opened and the header written only once
            ' per process.
            mvarbIsTraceLogHeader = True
            System.Diagnostics.Trace.WriteLine("")
            System.Diagnostics.Trace.WriteLine("------------------------------------------------------------------------")
            System.Diagnostics.Trace.WriteLine("Name      : " + Assembly.GetExecutingAssembly().GetName.Name)
            System.Diagnostics.Trace.WriteLine("Version   : " + Assembly.GetExecutingAssembly().GetName.Version.ToString)
            System.Diagnostics.Trace.WriteLine("------------------------------------------------------------------------")
        End If
    End Sub

    Public Shared Sub initTrace(ByVal sfilename As String, ByVal sWitchName As String)
        mvarSwitchname = sWitchName
        mvarFilename = sfilename
    End Sub

    Public Shared Sub TraceError(ByRef Exception As Exception, ByVal sData As String, Optional ByVal sMsgExt As String = "")
        Dim msg As String
        Try
            InternalInit()
            ' The header, and with it the file, is set up only when a message will actually be
            ' written at this level.
            If mvartraceSwitch.TraceError() Then
                TraceLogHeader()
            End If
            msg = sMsgExt & " Exception: " & Exception.GetType().ToString() & " - Data: " & sData
            System.Diagnostics.Trace.WriteLineIf(mvartraceSwitch.TraceError, "[" & Date.Now.ToString() & "] [ERROR] " & msg)
            ' An exception that was created but never thrown has no stack trace, so that line is
            ' skipped.
            If (Not (Exception.StackTrace) Is Nothing) Then
                Trace.WriteLineIf(mvartraceSwitch.TraceError(), "[" & Date.Now.ToString() & "] [ERROR] " & "Stack" & Exception.StackTrace)
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            Return
        End Try
    End Sub

    Public Shared Sub TraceError(ByVal msg As String)
        Try
            InternalInit()
            If mvartraceSwitch.TraceError() Then
                TraceLogHeader()
            End If
            System.Diagnostics.Trace.WriteLineIf(mvartraceSwitch.TraceError, "[" & Date.Now.ToString() & "] [ERROR] " & msg)
        Catch ex As Exception
            Console.WriteLine(ex)
            Return
        End Try

    End Sub

    Public Shared Sub TraceInfo(ByVal msg As String)
        Try
            InternalInit()
            If mvartraceSwitch.TraceInfo() Then
                TraceLogHeader()
            End If
            System.Diagnostics.Trace.WriteLineIf(mvartraceSwitch.TraceInfo, "[" & Date.Now.ToString() & "] " & msg)
        Catch ex As Exception
            Console.WriteLine(ex)
            Return
        End Try
    End Sub

    Public Shared Sub TraceWarning(ByVal msg As String)

        Try
            InternalInit()
            If mvartraceSwitch.TraceWarning() Then
                TraceLogHeader()
            End If
            System.Diagnostics.Trace.WriteLineIf(mvartraceSwitch.TraceWarning, "[" & Date.Now.ToString() & "] [WARNING] " & msg)

        Catch ex As Exception
            Console.WriteLine(ex)
            Return
        End Try

    End Sub

    Public Shared Sub TraceVerbose(ByVal msg As String)

        Try
            InternalInit()
            If mvartraceSwitch.TraceVerbose() Then
                TraceLogHeader()
            End If
            System.Diagnostics.Trace.WriteLineIf(mvartraceSwitch.TraceVerbose, "[" & Date.Now.ToString() & "] " & msg)
        Catch ex As Exception
            Console.WriteLine(ex)
            Return
        End Try

    End Sub

    Public Shared Sub Terminate()
        ' Closes only once, and only after a trace call has run; Trace.Close flushes and closes
        ' every listener, not just this file.
        If mvarbIsInitialize Then
            If Not mvarbIsTerminate Then
                System.Diagnostics.Trace.Close()
                mvarbIsTerminate = True
            End If
        End If
    End Sub

End Class
