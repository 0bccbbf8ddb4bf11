' Stand-in for OpenNETCF.GuidEx (OpenNETCF Smart Device Framework), which made random
' GUIDs on devices without one. Used by PocketGuid.vb.
Namespace OpenNETCF

    Public NotInheritable Class GuidEx

        Private Sub New()
        End Sub

        Public Shared Function NewGuid() As Guid
            Return Guid.NewGuid()
        End Function

    End Class

End Namespace
