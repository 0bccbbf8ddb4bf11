Imports Dime

Public Class ClassHubCacheTraversal

    Private MyHashKeys As ArrayList
    Private IterateIndex As Integer

    ''' <summary>
    ''' Hands out hubs in cache-key order, reloading the keys and starting over after the last one.
    ''' Returns Nothing when the reloaded cache is empty, or when a whole pass (Skipped keys) found
    ''' no hub to hand out.
    ''' </summary>
    Public Function GetNextHub(ByVal Reliable As Boolean, Optional ByVal Skipped As Integer = 0) As ClassHubCacheEntree

        'What if we've gone through the cache once already? AKA IterateIndex = MyHashKeys.count()
        If IterateIndex = MyHashKeys.Count Then
            'Reset the HubCacheKeys so we can iterate through them
            ResetHubCacheKeys()
            'If we really have no HubCache Keys then don't get the next hub, else you'll get a crash
            If MyHashKeys.Count = 0 Then
                GetNextHub = Nothing
                Exit Function
            End If
        End If

        If Skipped >= MyHashKeys.Count Then Return Nothing

        Dim MyKey As String = CType(MyHashKeys(IterateIndex), String)
        GetNextHub = NetworkCore.HubCacheService.GetHubAtHashKey(MyKey)
        ' Advanced before the checks below so each recursive call moves on to the next key.
        IterateIndex += 1
        'If the HubCache didn't return a valid hub
        If GetNextHub Is Nothing Then
            'Call the function again, but this time with the next index
            Return GetNextHub(Reliable, Skipped + 1)
        End If
        If Reliable And Not GetNextHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2 Then
            Return GetNextHub(Reliable, Skipped + 1)
        End If

    End Function

    Public Sub New()

        ' Pump messages until the core and its hub cache both exist, since ResetHubCacheKeys reads
        ' both.
        While NetworkCore Is Nothing
            Application.DoEvents()
        End While

        While NetworkCore.HubCacheService Is Nothing
            Application.DoEvents()
        End While

        ResetHubCacheKeys()

    End Sub

    Private Sub ResetHubCacheKeys()
        MyHashKeys = NetworkCore.HubCacheService.GetHashKeys
        IterateIndex = 0
    End Sub

End Class
