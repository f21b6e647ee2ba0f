''' <summary>
''' The library's resources.
''' </summary>
Public Class Resources

    ''' <summary>
    ''' The only resource asked for, signtool_certificate, is encrypted and hidden from a reader. No
    ''' decoder for it is written, so this gives Nothing.
    ''' </summary>
    Public Shared Function GetFile(ByVal name As String, ByVal decrypt As Boolean, ByVal cryptType As NinjaTools.BufferCryptType) As Byte()
        Return Nothing
    End Function
End Class

Namespace Global.NinjaTools

    Public Enum BufferCryptType
        bctBlowFish
    End Enum
End Namespace
