' Takes a named mutex, keyed on the entry assembly's full name, so a second launch can tell one
' already runs; CreateMutex returns True only when this call created it.
Imports System.Threading
Imports System.Reflection
Public Class SingleInstance

    Public Shared Property Mutex() As Mutex = Nothing

    Public Shared Function CreateMutex() As Boolean
        Dim created As Boolean = False

        Try
            Mutex = New Mutex(True, Assembly.GetEntryAssembly().FullName, created)
        Catch ex As Exception
            Return False
        End Try

        Return created
    End Function

    Public Shared Sub ReleaseMutex()
        Try
            If Mutex IsNot Nothing Then Mutex.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
