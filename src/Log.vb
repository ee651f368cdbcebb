' Appends timestamped, tagged lines to a single text file and silently drops any write or
' file-check failure. The constructor stores the path, deletes the file if it is over 4 MB, then
' writes a blank separator and a header with the calling assembly, version, OS and bitness. Every
' public method funnels into the private log(type, content), which opens the file in append mode,
' writes one line and closes it again. No handle is held between calls. The single-argument w, i
' and e walk the stack to prefix the caller's class and method. The three-argument overloads take
' those names from the caller instead.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Public Class Log
#Region "Properties"
    Public Property LogFile() As String = String.Empty
#End Region

    Public Sub New(ByVal logFileName As String, ByVal version As String)
        LogFile = logFileName
        ' check logfile length, if >4M then delete it
        Check()
        ' new line
        newLine()
        ' logo, app name and version
        i("##############################################################")
        ' GetCallingAssembly names the assembly whose code invoked this constructor, not
        ' necessarily the one declaring Log.
        i(System.Reflection.Assembly.GetCallingAssembly.FullName & " Version: " & version)
        Dim bit As String = "32 bit"
        If Environment.Is64BitOperatingSystem Then
            bit = "64 bit"
        End If
        ' OS and architecture
        i(Environment.OSVersion.ToString() & ", " & bit)
    End Sub

    Public Sub Check()
        Try
            If Not String.IsNullOrEmpty(LogFile) Then
                If File.Exists(LogFile) Then
                    Dim fi As New FileInfo(LogFile)
                    ' The limit is 4096 * 1024 = 4,194,304 bytes. A 5,000,000-byte file is deleted
                    ' outright rather than trimmed, and the next write recreates it empty.
                    If fi.Length > (4096 * 1024) Then
                        File.Delete(LogFile)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An empty type together with empty content is the marker for a separator. Any other input
    ''' produces "yyyy/MM/dd HH:mm:ss : TYPE : content". An empty LogFile turns every call into a
    ''' no-op.
    ''' </summary>
    Private Sub log(ByVal type As String, ByVal content As String)
        Try
            If Not String.IsNullOrEmpty(LogFile) Then
                ' Append mode creates the file when it is missing, such as after Check deleted it.
                Dim sw As New StreamWriter(LogFile, True)
                Dim nowstr As String = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
                If [String].IsNullOrEmpty(type) AndAlso [String].IsNullOrEmpty(content) Then
                    ' WriteLine(vbCrLf) writes vbCrLf plus its own line terminator, leaving a
                    ' blank line between runs.
                    sw.WriteLine(vbCrLf)
                Else
                    Dim str As String = nowstr & " : " & type & " : " & content
                    sw.WriteLine(str)
                End If
                sw.Flush()
                sw.Close()
                sw = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub newLine()
        log("", "")
    End Sub

    ''' <summary>
    ''' The enum member's name becomes the tag text, so a member named INFO writes "INFO".
    ''' </summary>
    Public Sub log(ByVal logType As enumLogType, ByVal content As String)
        log(logType.ToString(), content)
    End Sub

    Public Sub w(ByVal content As String)
        Dim className As String = String.Empty
        Dim funcName As String = String.Empty
        Try
            ' Frame 0 is this method itself and frame 1 is its caller, whose class and method
            ' become the prefix.
            Dim stackF As StackFrame = New StackTrace().GetFrames()(1)
            ' Constructors yield ConstructorInfo, not MethodInfo, so calls from a constructor,
            ' including the header lines in New, fall through with an unprefixed message.
            Dim methodInfo As MethodInfo = TryCast(stackF.GetMethod(), MethodInfo)
            If methodInfo IsNot Nothing Then
                funcName = methodInfo.Name
                className = methodInfo.DeclaringType.Name
            End If
        Catch ex As Exception
        End Try
        If Not [String].IsNullOrEmpty(className) AndAlso Not [String].IsNullOrEmpty(funcName) Then
            ' A call from method Bar of class Foo with "x" writes "Foo::Bar: x" under the WARN
            ' tag.
            Me.log("WARN", [String].Format("{0}::{1}: {2}", className, funcName, content))
        Else
            Me.log("WARN", content)
        End If
    End Sub

    Public Sub i(ByVal content As String)
        Dim className As String = String.Empty
        Dim funcName As String = String.Empty
        Try
            Dim stackF As StackFrame = New StackTrace().GetFrames()(1)
            Dim methodInfo As MethodInfo = TryCast(stackF.GetMethod(), MethodInfo)
            If methodInfo IsNot Nothing Then
                funcName = methodInfo.Name
                className = methodInfo.DeclaringType.Name
            End If
        Catch ex As Exception
        End Try
        If Not [String].IsNullOrEmpty(className) AndAlso Not [String].IsNullOrEmpty(funcName) Then
            Me.log("INFO", [String].Format("{0}::{1}: {2}", className, funcName, content))
        Else
            Me.log("INFO", content)
        End If
    End Sub

    Public Sub e(ByVal content As String)
        Dim className As String = String.Empty
        Dim funcName As String = String.Empty
        Try
            Dim stackF As StackFrame = New StackTrace().GetFrames()(1)
            Dim methodInfo As MethodInfo = TryCast(stackF.GetMethod(), MethodInfo)
            If methodInfo IsNot Nothing Then
                funcName = methodInfo.Name
                className = methodInfo.DeclaringType.Name
            End If
        Catch ex As Exception
        End Try
        If Not [String].IsNullOrEmpty(className) AndAlso Not [String].IsNullOrEmpty(funcName) Then
            Me.log("ERRO", [String].Format("{0}::{1}: {2}", className, funcName, content))
        Else
            Me.log("ERRO", content)
        End If
    End Sub

    ''' <summary>
    ''' ex.ToString() includes the exception type, message and stack trace, so one call can write
    ''' several physical lines.
    ''' </summary>
    Public Sub e(ByVal ex As Exception)
        Dim className As String = String.Empty
        Dim funcName As String = String.Empty
        Try
            Dim stackF As StackFrame = New StackTrace().GetFrames()(1)
            Dim methodInfo As MethodInfo = TryCast(stackF.GetMethod(), MethodInfo)
            If methodInfo IsNot Nothing Then
                funcName = methodInfo.Name
                className = methodInfo.DeclaringType.Name
            End If
        Catch stackexp As Exception
        End Try
        If Not [String].IsNullOrEmpty(className) AndAlso Not [String].IsNullOrEmpty(funcName) Then
            Me.log("ERRO", [String].Format("{0}::{1}: {2}", className, funcName, ex.ToString()))
        Else
            Me.log("ERRO", ex.ToString())
        End If
    End Sub

    ''' <summary>
    ''' No stack walk here; the caller's own class and method strings are written verbatim, even if
    ''' empty.
    ''' </summary>
    Public Sub w(ByVal className As String, ByVal funcName As String, ByVal content As String)
        log("WARN", [String].Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

    Public Sub i(ByVal className As String, ByVal funcName As String, ByVal content As String)
        log("INFO", [String].Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

    Public Sub e(ByVal className As String, ByVal funcName As String, ByVal content As String)
        log("ERRO", [String].Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

End Class
