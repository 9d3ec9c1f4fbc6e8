' Maps a RegistryHive value to one of the predefined Registry root keys, then reads, writes,
' deletes or lists keys beneath it, and is exposed to COM through the ComClass attribute. Every
' public method repeats the same hive Select Case and then works inside Try/Catch/Finally.
' Failures never propagate: the exception text goes into the ByRef ErrInfo, and the Finally block
' closes any opened subkey. Callers should check ErrInfo after each call, because return values
' alone do not always separate success from failure.
Imports Microsoft.Win32
<ComClass(RegistryFunctions.ClassId, RegistryFunctions.InterfaceId, RegistryFunctions.EventsId)> _
Public Class RegistryFunctions
    Implements IDisposable

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed GUIDs that the ComClass attribute uses for the COM class, its interface and its event
    ''' interface; changing them gives COM clients a different identity.
    ''' </summary>
    Public Const ClassId As String = "c6d29cdb-d22a-4c34-8e23-704f3e5f196b"
    Public Const InterfaceId As String = "ef5b4bd5-5b8b-4501-aee5-549120dc0404"
    Public Const EventsId As String = "fed13fb9-ba8d-40f0-930d-0768a5fb3aea"
#End Region

    ''' <summary>
    ''' A Collection of common Registry functions
    ''' </summary>
    ''' <remarks></remarks>
    Public Function SetRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal Value As String, ByVal sCreateSubKeys As Boolean, Optional ByRef ErrInfo As String = "") As Long

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strValue As String
        Dim sreg As Microsoft.Win32.RegistryKey
        ' Writes Value as a string under Key\ValueName and creates Key when it is absent. It
        ' returns -1 when an exception is caught; otherwise the function ends without a Return and
        ' yields 0, the Long default. A Hive outside the listed cases leaves regKey Nothing, so
        ' OpenSubKey throws and the -1 path is taken.
        Select Case Hive

            Case Is = RegistryHive.ClassesRoot
                regKey = Registry.ClassesRoot
            Case Is = RegistryHive.CurrentConfig
                regKey = Registry.CurrentConfig
            Case Is = RegistryHive.CurrentUser
                regKey = Registry.CurrentUser
            Case Is = RegistryHive.DynData
                regKey = Registry.DynData
            Case Is = RegistryHive.LocalMachine
                regKey = Registry.LocalMachine
            Case Is = RegistryHive.PerformanceData
                regKey = Registry.PerformanceData
            Case Is = RegistryHive.Users
                regKey = Registry.Users
        End Select

        Try


            sreg = regKey.OpenSubKey(Key, True)
            If Not (sreg Is Nothing) Then
                ' The previous value is read only for the Finally check below. A missing value
                ' gives Nothing, which VB compares equal to "", so ErrInfo receives the "No value
                ' found" text even though the write still goes ahead.
                strValue = sreg.GetValue(ValueName)
                If (sCreateSubKeys = True) Then
                    ' With sCreateSubKeys set, a subkey named after ValueName is created beside
                    ' the value of the same name; Close releases the handle returned by
                    ' CreateSubKey at once.
                    sreg.CreateSubKey(ValueName).Close()
                End If
                sreg.SetValue(ValueName, Value)
            Else
                'The specified subkey does not exist. We now create it.
                regKey.CreateSubKey(Key).Close()
                ' CreateSubKey's handle is closed and the key is reopened writable, so sreg is the
                ' single handle that the Finally block closes.
                sreg = regKey.OpenSubKey(Key, True)
                If (sCreateSubKeys = True) Then
                    sreg.CreateSubKey(ValueName).Close()
                End If
                sreg.SetValue(ValueName, Value)
            End If
        Catch exp As Exception

            ErrInfo = exp.Message
            ' Finally still runs after this Return, closing sreg before -1 reaches the caller.
            Return -1

        Finally
            If ErrInfo = "" And strValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
            If Not (sreg Is Nothing) Then
                sreg.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns the names of the direct subkeys of Key, which is opened read-only; ValueName and
    ''' DefaultValue do not affect the result. If Key is missing, sreg is Nothing, the call on it
    ''' throws, ErrInfo takes the message and the function returns Nothing. Because strValue is
    ''' never filled here, the Finally check sets the "No value found" text whenever no exception
    ''' occurred.
    ''' </summary>
    Public Function RegValueKeyNames(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByRef DefaultValue As String, Optional ByRef ErrInfo As String = "") As Array
        'We need to translate the hive string into a registry hive

        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strValue As String
        Dim sreg As Microsoft.Win32.RegistryKey
        Select Case Hive

            Case Is = RegistryHive.ClassesRoot
                regKey = Registry.ClassesRoot
            Case Is = RegistryHive.CurrentConfig
                regKey = Registry.CurrentConfig
            Case Is = RegistryHive.CurrentUser
                regKey = Registry.CurrentUser
            Case Is = RegistryHive.DynData
                regKey = Registry.DynData
            Case Is = RegistryHive.LocalMachine
                regKey = Registry.LocalMachine
            Case Is = RegistryHive.PerformanceData
                regKey = Registry.PerformanceData
            Case Is = RegistryHive.Users
                regKey = Registry.Users
        End Select
        Try
            sreg = regKey.OpenSubKey(Key, False)
            Return sreg.GetSubKeyNames
        Catch exp As Exception
            ErrInfo = exp.Message
        Finally
            If ErrInfo = "" And strValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
            If Not (sreg Is Nothing) Then
                sreg.Close()
            End If
        End Try
        If (strValue Is Nothing) Or (strValue = "") Then
            strValue = DefaultValue

        End If
    End Function
    ''' <summary>
    ''' Returns the value as a string, or DefaultValue when the value is missing or empty. For
    ''' example, a stored "abc" returns "abc", while an absent value with DefaultValue "x" returns
    ''' "x". bCreateSubKey decides whether the key is opened writable and whether a missing key or
    ''' value is created with an empty value.
    ''' </summary>
    Public Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByRef DefaultValue As String, ByVal bCreateSubKey As Boolean, Optional ByRef ErrInfo As String = "") As String
        'We need to translate the hive string into a registry hive
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim strValue As String
        Dim sreg As Microsoft.Win32.RegistryKey
        Select Case Hive

            Case Is = RegistryHive.ClassesRoot
                regKey = Registry.ClassesRoot
            Case Is = RegistryHive.CurrentConfig
                regKey = Registry.CurrentConfig
            Case Is = RegistryHive.CurrentUser
                regKey = Registry.CurrentUser
            Case Is = RegistryHive.DynData
                regKey = Registry.DynData
            Case Is = RegistryHive.LocalMachine
                regKey = Registry.LocalMachine
            Case Is = RegistryHive.PerformanceData
                regKey = Registry.PerformanceData
            Case Is = RegistryHive.Users
                regKey = Registry.Users
        End Select
        Try


            sreg = regKey.OpenSubKey(Key, bCreateSubKey)
            If Not (sreg Is Nothing) Then
                ' Under late binding a non-string registry value is converted to text, so a DWORD
                ' 5 comes back as "5".
                strValue = sreg.GetValue(ValueName)
                If (strValue Is Nothing) Then
                    If (bCreateSubKey = True) Then
                        sreg.CreateSubKey(ValueName).Close()
                        ' Stores "" so later reads find the value; strValue stays Nothing, so this
                        ' call still returns DefaultValue.
                        sreg.SetValue(ValueName, "")
                    End If
                End If
            Else
                'The specified subkey does not exist. We now create it.
                If (bCreateSubKey = True) Then

                    ' Only with bCreateSubKey is the missing key created; otherwise sreg stays
                    ' Nothing, nothing is written and DefaultValue is returned.
                    regKey.CreateSubKey(Key).Close()
                    sreg = regKey.OpenSubKey(Key, True)

                    ' This test is always true here, because the enclosing If already required
                    ' bCreateSubKey.
                    If (bCreateSubKey = True) Then
                        sreg.CreateSubKey(ValueName).Close()
                    End If
                    sreg.SetValue(ValueName, "")
                End If
            End If
        Catch exp As Exception

            ErrInfo = exp.Message
        Finally
            ' With no exception, ErrInfo gets the "No value found" text whenever the value was
            ' missing or empty, including when it was just created.
            If ErrInfo = "" And strValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
            If Not (sreg Is Nothing) Then
                sreg.Close()
            End If
        End Try

        If (strValue Is Nothing) Or (strValue = "") Then
            strValue = DefaultValue

        End If
        Return strValue
    End Function
    ''' <summary>
    ''' Deletes Key beneath the hive and returns Key on success. DeleteSubKey throws when the key
    ''' does not exist or still has subkeys; the message then goes to ErrInfo and sKey is left
    ''' Nothing, so Nothing is returned. sKey is set only after a successful delete, which keeps the
    ''' Finally message from firing.
    ''' </summary>
    Public Function DeleteRegKey(ByVal Hive As RegistryHive, ByVal Key As String, Optional ByRef ErrInfo As String = "") As String
        'We need to translate the hive string into a registry hive
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim sKey As String
        Select Case Hive

            Case Is = RegistryHive.ClassesRoot
                regKey = Registry.ClassesRoot
            Case Is = RegistryHive.CurrentConfig
                regKey = Registry.CurrentConfig
            Case Is = RegistryHive.CurrentUser
                regKey = Registry.CurrentUser
            Case Is = RegistryHive.DynData
                regKey = Registry.DynData
            Case Is = RegistryHive.LocalMachine
                regKey = Registry.LocalMachine
            Case Is = RegistryHive.PerformanceData
                regKey = Registry.PerformanceData
            Case Is = RegistryHive.Users
                regKey = Registry.Users
        End Select
        Try

            regKey.DeleteSubKey(Key)
            sKey = Key

        Catch exp As Exception
            ErrInfo = exp.Message
        Finally
            If ErrInfo = "" And sKey = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try
        Return sKey

    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call; the class holds no resources, so disposing only flips this
    ''' flag.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Keeps the standard dispose pattern intact for subclasses that override Dispose(Boolean).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
