''' <summary>
''' Holds status objects in one shared dictionary that is created lazily on the first SetObject
''' call. Until then, GetObject returns Nothing and RemoveObject does nothing.
''' </summary>
Public Class StatusInfo
    Private Shared m_objectDict As Dictionary(Of String, Object)

#Region "Status Object"

    Public Shared Sub SetObject(key As String, val As Object)
        If m_objectDict Is Nothing Then
            m_objectDict = New Dictionary(Of String, Object)
        End If
        ' Setting a key that already exists overwrites its value instead of throwing, so repeated
        ' calls with one key keep only the last value.
        If m_objectDict.ContainsKey(key) Then
            m_objectDict(key) = val
        Else
            m_objectDict.Add(key, val)
        End If
    End Sub

    Public Shared Function GetObject(key As String) As Object
        If m_objectDict IsNot Nothing AndAlso m_objectDict.ContainsKey(key) Then
            Return m_objectDict(key)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub RemoveObject(key As String)
        If m_objectDict IsNot Nothing AndAlso m_objectDict.ContainsKey(key) Then
            m_objectDict.Remove(key)
        End If
    End Sub

#End Region
End Class
