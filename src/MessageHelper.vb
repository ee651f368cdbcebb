' Wraps User32 messaging so a string can be sent to another window with WM_COPYDATA, and an
' integer message can be sent by handle. Send builds a COPYDATASTRUCT from the string and calls
' SendMessage synchronously. GetWindowMessage does the reverse on the receiving side, marshalling
' a received Message's lParam back into the structure and returning its text. Handles are plain
' integers, and a handle of zero or below makes the send methods return 0 without calling User32.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Public Class MessageHelper
    Public Const WM_USER As Integer = &H400
    Public Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' Field order mirrors the Win32 COPYDATASTRUCT. lpData is marshalled as a pointer to a
    ''' null-terminated ANSI string, which is why Send measures bytes rather than characters.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        <MarshalAs(UnmanagedType.LPStr)>
        Public lpData As String
    End Structure


    ''' <summary>
    ''' Returns the same message id for the same string across processes, so both sides can agree on
    ''' a custom message number.
    ''' </summary>
    <DllImport("User32.dll")>
    Public Shared Function RegisterWindowMessage(ByVal lpString As String) As Integer
    End Function


    <DllImport("User32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer
    End Function


    <DllImport("User32.dll")>
    Private Shared Function PostMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer
    End Function

    <DllImport("User32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function


    <DllImport("User32.dll")>
    Private Shared Function PostMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    Public Shared Function Send(ByVal hWnd As Integer, ByVal msg As String) As Integer
        Dim iResult As Integer = 0
        If hWnd > 0 Then
            ' The byte length uses the default ANSI code page to match LPStr marshalling, and
            ' cbData adds one for the terminating null. For "abc" that is 3 bytes, so cbData = 4.
            Dim len As Integer = Text.Encoding.[Default].GetBytes(msg).Length
            Dim stCopyData As COPYDATASTRUCT
            stCopyData.dwData = CType(100, IntPtr)
            stCopyData.lpData = msg
            stCopyData.cbData = len + 1
            ' SendMessage blocks until the target window has processed WM_COPYDATA; its return
            ' value is passed back unchanged.
            iResult = SendMessage(hWnd, WM_COPYDATA, 0, stCopyData)
        End If
        Return iResult
    End Function


    Public Shared Function SendWindowsMessage(ByVal hWnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim iResult As Integer = 0
        ' The integer overload is chosen here because lParam is an Integer and not a
        ' COPYDATASTRUCT.
        If hWnd > 0 Then iResult = SendMessage(hWnd, Msg, wParam, lParam)
        Return iResult
    End Function

    Public Shared Function GetWindowMessage(ByVal m As Message) As String
        Try
            ' Any marshalling failure is swallowed, so a message without valid copy data yields an
            ' empty string rather than an exception.
            Dim copyData As COPYDATASTRUCT = CType(m.GetLParam(GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
            Return copyData.lpData
        Catch

        End Try

        Return String.Empty
    End Function

End Class
