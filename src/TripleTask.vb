''' <summary>
''' The reply envelope {"K": key, "V": value, "S": session id}.
''' </summary>
Public Class TripleTask(Of T1, T2, T3)
    Public Property K As T1
    Public Property V As T2
    Public Property S As T3

    Public Sub New(key As T1, value As T2, session As T3)
        K = key
        V = value
        S = session
    End Sub
End Class

''' <summary>
''' The reply envelope without a value: {"K": key, "S": session id}.
''' </summary>
Public Class MultiTask(Of T1, T2)
    Public Property K As T1
    Public Property S As T2

    Public Sub New(key As T1, session As T2)
        K = key
        S = session
    End Sub
End Class
