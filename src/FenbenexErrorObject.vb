''' <summary>
''' The facts of one error for frmErrorMessage: ConnectionInfo and DesktopConnection fill it when a
''' check fails and hand it to the form through ShowErrorScreen, which lists every non-empty value.
''' The strings start empty because the form trims each of them.
''' </summary>
Public Class FenbenexErrorObject

    Private c_iErrorPoint As Integer = 0
    Private c_dQuantity As Double = 0

    Public Property ErrorCode As Integer = 0
    Public Property UserFriendlyErrorMessage As String = ""
    Public Property TechnicalErrorMessage As String = ""
    Public Property HelpMessage As String = ""
    Public Property HyperTextHelp As String = ""
    Public Property ExtraInformation As String = ""
    Public Property ObjectName As String = ""
    Public Property Procedure As String = ""
    Public Property ItemNumber As String = ""
    Public Property Location As String = ""
    Public Property BinNumber As String = ""
    Public Property SerialLot As String = ""
    Public Property OrderNo As String = ""

    ''' <summary>
    ''' The error code as text, or "" while no code is set (0), so the form adds no line for it.
    ''' </summary>
    Public Function ReturnErrorCode() As String
        If ErrorCode = 0 Then
            Return ""
        End If
        Return ErrorCode.ToString
    End Function

    ''' <summary>
    ''' The error point as text, or "" while none is set (0). Nothing in the library sets one.
    ''' </summary>
    Public Function ReturnErrorPoint() As String
        If c_iErrorPoint = 0 Then
            Return ""
        End If
        Return c_iErrorPoint.ToString
    End Function

    ''' <summary>
    ''' The quantity as text, or "" while none is set (0). Nothing in the library sets one.
    ''' </summary>
    Public Function ReturnQuantity() As String
        If c_dQuantity = 0 Then
            Return ""
        End If
        Return c_dQuantity.ToString
    End Function

End Class
