' Produces GUIDs through OpenNETCF's GuidEx. If that throws, it logs a critical message and builds
' one from 16 random bytes instead.
Imports OpenNETCF
Public Class PocketGuid

    ''' <summary>
    ''' The private constructor leaves NewGuid as the only way in.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Overloads Shared Function NewGuid() As System.Guid
        Try
            Return GuidEx.NewGuid()
        Catch ex As Exception
            DebugService.Write("PocketGUID", "OpenNETCF.GuidEx.NewGuid Failed", ClassDebugWriter.DebugTypes.Critical)
            Dim Bytes(15) As Byte
            Dim MyRandom As New Random()
            MyRandom.NextBytes(Bytes)
            Return New System.Guid(Bytes)

        End Try

    End Function
End Class
