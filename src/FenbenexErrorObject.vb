''' <summary>
''' The facts of one error for frmErrorMessage: ConnectionInfo and DesktopConnection fill it when a
''' check fails and hand it to the form through ShowErrorScreen, which lists every non-empty value.
''' The strings start empty because the form trims each of them.
''' </summary>
Public Class FenbenexErrorObject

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
    ''' The error point as text: "", as nothing in the library gives an error one.
    ''' </summary>
    Public Function ReturnErrorPoint() As String
        Return ""
    End Function

    ''' <summary>
    ''' The quantity as text: "", as nothing in the library gives an error one.
    ''' </summary>
    Public Function ReturnQuantity() As String
        Return ""
    End Function

End Class
