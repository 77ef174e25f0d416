' Stand-in for the SuperPro hardware key's .NET class: answers as a machine with no key attached.
Public Class Superpro
    Implements IDisposable

    Private Const SP_SUCCESS As Integer = 0
    Private Const SP_UNIT_NOT_FOUND As Integer = 3

    Public Function RNBOsproFormatPacket(ByVal packetSize As Integer) As Integer
        Return SP_SUCCESS
    End Function

    Public Function RNBOsproInitialize() As Integer
        Return SP_SUCCESS
    End Function

    Public Function RNBOsproSetContactServer(ByVal serverName As String) As Integer
        Return SP_SUCCESS
    End Function

    ''' <summary>
    ''' Reports no unit for any developer ID, unlike the real class, which searches for an attached
    ''' key.
    ''' </summary>
    Public Function RNBOsproFindFirstUnit(ByVal developerId As Integer) As Integer
        Return SP_UNIT_NOT_FOUND
    End Function

    Public Function RNBOsproFindNextUnit() As Integer
        Return SP_UNIT_NOT_FOUND
    End Function

    Public Function RNBOsproRead(ByVal address As Integer, ByRef data As Integer) As Integer
        Return SP_UNIT_NOT_FOUND
    End Function

    Public Function RNBOsproWrite(ByVal writePassword As Integer, ByVal address As Integer, ByVal data As Integer, ByVal accessCode As Integer) As Integer
        Return SP_UNIT_NOT_FOUND
    End Function

    Public Function RNBOsproDecrement(ByVal writePassword As Integer, ByVal address As Integer) As Integer
        Return SP_UNIT_NOT_FOUND
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
