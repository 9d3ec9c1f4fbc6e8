Imports System.IO
Imports Microsoft.Win32
Friend Class Cls_Update
#Region " Variables & constants "
    Dim pInt_Found As Integer = 0, pStr_Dir As String = "", pStr_Ret As String = ""
    Dim pReg_FileKey As RegistryKey

#Region "Constants"
    ''' <summary>
    ''' Registry path pieces: the base key plus the subkey and value names that GetESInfo reads.
    ''' </summary>
    Private Const CEXACTINFO As String = "Software\Exact\Exact for Windows\4.0\"
    Private Const CEXACTCONN = "Connection"
    Private Const CEXACTSERVER = "Server"
    Private Const CEXACTPATHS = "Paths"
    Private Const CEXACTROOT = "Root"

    ''' <summary>
    ''' Registry key holding the install path, plus the section marker and config file name that
    ''' GetProgressionInfo parses.
    ''' </summary>
    Private Const CPROGWFE = "SOFTWARE\Macola\Versions\Progression Workflow Explorer"
    Private Const CPROGPATH = "Path"
    Private Const CPROGLANG = "[ENGLISH]"
    Private Const CPROGCFG = "Macsql.cfg"

#End Region


#End Region

    ''' <summary>
    ''' First three characters of the system directory, e.g. "C:\".
    ''' </summary>
    Function GetWinDrive() As String
        Dim sSystemPath As String = System.Environment.SystemDirectory

        GetWinDrive = Mid(sSystemPath, 1, 3)
    End Function


    ''' <summary>
    ''' Format keeps the fixed date text and inserts the current time, then the string is converted
    ''' to Date and one second is added. At 2:30:15 PM the result is 1/1/1900 2:30:16 PM.
    ''' </summary>
    Function GetSystemDate() As Date

        GetSystemDate = Format(Now, "1/1/1900 hh:mm:ss tt")
        GetSystemDate = DateAdd(DateInterval.Second, 1, GetSystemDate)

    End Function

    ''' <summary>
    ''' Reads the server from the current-user key and the root path from the local-machine key,
    ''' each falling back to the Wow6432Node path. If a key is missing in both places, GetValue on
    ''' Nothing throws and the function returns False.
    ''' </summary>
    Function GetESInfo(ByRef vESServer As String, ByRef vESPath As String, ByRef vESDrive As String) As Boolean
        Dim pRegFile As Microsoft.Win32.RegistryKey

        Try
            pRegFile = Registry.CurrentUser.OpenSubKey(CEXACTINFO & CEXACTCONN, False)
            If IsNothing(pRegFile) Then
                pRegFile = Registry.CurrentUser.OpenSubKey("Software\Wow6432Node\Exact\Exact for Windows\4.0\" & CEXACTCONN, False)
            End If

            vESServer = pRegFile.GetValue(CEXACTSERVER)

            pRegFile = Registry.LocalMachine.OpenSubKey(CEXACTINFO & CEXACTPATHS, False)
            If IsNothing(pRegFile) Then
                pRegFile = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Exact\Exact for Windows\4.0\" & CEXACTPATHS, False)
            End If
            vESPath = pRegFile.GetValue(CEXACTROOT)
            vESDrive = Mid(vESPath, 1, 3)

            If IsNothing(vESPath) Then
                'Must be workstation
                vESDrive = GetWinDrive()
                ' IntPtr.Size 8 means a 64-bit process, so the default goes under "Program Files
                ' (x86)".
                If IntPtr.Size = 8 Then
                    vESPath = vESDrive & "Program Files (x86)\Exact Software"
                Else
                    vESPath = vESDrive & "Program Files\Exact Software"
                End If
            End If
            ' Only Nothing fails this test, so empty strings still return True.
            If Not (IsNothing(vESServer)) And Not (IsNothing(vESPath)) And Not (IsNothing(vESDrive)) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads the install path from the registry, then parses the config file found there. Example:
    ''' "...[ENGLISH]\r\nServer=SQL01\r\n" yields "SQL01". The +7 skips the seven characters of
    ''' "Server=", and the value ends at the next carriage return.
    ''' </summary>
    Function GetProgressionInfo(ByRef vProgServer As String, ByRef vProgPath As String, ByRef vProgDrive As String) As Boolean
        Dim sSystemDrive As String = "", iFoundLoc As Integer, iSecond As Integer
        Dim pProgFile As Microsoft.Win32.RegistryKey, sProgInit As String = ""
        Try
            sSystemDrive = System.Environment.SystemDirectory.ToString
            iFoundLoc = InStr(1, UCase(sSystemDrive), "\S")
            sSystemDrive = Mid(sSystemDrive, 1, iFoundLoc - 1)

            iFoundLoc = 0
            iSecond = 0

            pProgFile = Registry.LocalMachine.OpenSubKey(CPROGWFE)
            ' A missing key makes GetValue throw, which returns False.
            vProgPath = pProgFile.GetValue(CPROGPATH).ToString
            vProgDrive = Mid(vProgPath, 1, 3)

            Dim objReader As New StreamReader(vProgPath & "\" & CPROGCFG)
            sProgInit = objReader.ReadToEnd
            objReader.Close()
            iFoundLoc = InStr(1, sProgInit, CPROGLANG)
            iFoundLoc = InStr(iFoundLoc + 1, sProgInit, "Server=")
            iSecond = InStr(iFoundLoc + 1, sProgInit, vbCr)
            vProgServer = Mid(sProgInit, iFoundLoc + 7, iSecond - iFoundLoc - 7)

            If Not (IsNothing(vProgServer)) And Not (IsNothing(vProgPath)) And Not (IsNothing(vProgDrive)) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Opens the key writable, or creates it under SOFTWARE when missing. An exception thrown
    ''' inside the Catch reaches the caller. The caller owns the returned key and must close it.
    ''' </summary>
    Function CreateFenbenexReg() As Microsoft.Win32.RegistryKey
        Try
            CreateFenbenexReg = Registry.LocalMachine.OpenSubKey("SOFTWARE\FenbeNex", True)
            If IsNothing(CreateFenbenexReg) Then
                CreateFenbenexReg = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                CreateFenbenexReg = CreateFenbenexReg.CreateSubKey("FenbeNex")
            End If

        Catch ex As Exception

            CreateFenbenexReg = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
            CreateFenbenexReg = CreateFenbenexReg.CreateSubKey("FenbeNex")

        End Try
    End Function

    ''' <summary>
    ''' sTargetDir is the full file path. FileMode.Create overwrites any existing file. A Nothing
    ''' attachment throws on Length, and the exception propagates to UpdateClient's Catch. Without
    ''' an exception the result is 0.
    ''' </summary>
    Function CreateFile(ByVal sTargetDir As String, ByVal sAttachment() As Byte) As Long
        Dim err As Integer = 0
        Using fs As New System.IO.FileStream(sTargetDir, IO.FileMode.Create, IO.FileAccess.Write)

            fs.Write(sAttachment, 0, sAttachment.Length)
            fs.Flush()
            fs.Close()
        End Using
        CreateFile = 0
    End Function

    Sub New()
        pInt_Found = 0
    End Sub
End Class
