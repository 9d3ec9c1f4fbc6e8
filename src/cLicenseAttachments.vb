''' <summary>
''' The licence attachments of a TrxCommon: TrxCommon creates one, passes it the ConnectionInfo
''' from its own Connection and disposes it with itself.
''' </summary>
Public Class cLicenseAttachments
    Implements IDisposable

    Private c_oConnectionInfo As ConnectionInfo
    Private disposedValue As Boolean = False

    Public Function Connection(ByRef oConnectionInfo As ConnectionInfo) As Integer
        c_oConnectionInfo = oConnectionInfo
        Return TrxEnums.ReturnCode.Successful
    End Function

    ''' <summary>
    ''' Lets go of the ConnectionInfo; it belongs to the caller, so it is not disposed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Me.disposedValue Then
            c_oConnectionInfo = Nothing
        End If
        Me.disposedValue = True
    End Sub

End Class
