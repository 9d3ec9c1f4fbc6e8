Imports System.Globalization
Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Environment
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
''' <summary>
''' Exposed to COM through the ComClass attribute, which takes the class, interface and events
''' identifiers from the three constants below. Most members are stateless code and format
''' conversions. Members that read the database or format customer numbers depend on the
''' ConnectionInfo handed to Connection. The HANA helpers load their provider only at run time.
''' </summary>
<ComClass(TrxCommon.ClassId, TrxCommon.InterfaceId, TrxCommon.EventsId)>
Public Class TrxCommon
    Implements IDisposable

#Region "COM GUIDs"
    ''' <summary>
    ''' COM clients bind to these identifiers once the assembly is registered, so they must stay
    ''' fixed for existing registrations to keep resolving.
    ''' </summary>
    Public Const ClassId As String = "69c10d47-f3bc-45e8-926c-e702448b7ec2"
    Public Const InterfaceId As String = "155a7589-4a66-4b30-a968-06d9c1f4fd68"
    Public Const EventsId As String = "0dcfe685-f49e-43e3-8dca-693f3e9eac36"
#End Region

    ''' <summary>
    ''' Values 0 to 7 follow the same order as the list built by GetAllLanguageCodes, so a value
    ''' plus one is that code's position in the one-based Collection. No lookup in this class
    ''' returns Undefined; unknown input falls back to en_US instead.
    ''' </summary>
    Public Enum LanguageCode As Integer
        en_US = 0
        es_CO = 1
        es_ES = 2
        fr_FR = 3
        ja_JP = 4
        zh_CHT = 5
        de_DE = 6
        pt_BR = 7
        Undefined = 8
    End Enum

    ''' <summary>
    ''' Values are not contiguous and are never used as indexes. GetSpecialAppFolder only switches
    ''' on them to choose a subfolder.
    ''' </summary>
    Public Enum SettingsFolderType
        Filters = 0
        AgilityRoot = 1
        NextPrevious = 2
        Designer = 3
        RepositoryDll = 4
        Docs = 5
        EmailAttachments = 6
        DocumentPrinter = 7
        AgilityMobile = 8
        Printers = 18
        PickpackRoot = 21
        FenbenexRoot = 50
        AgilityExplorer = 25
    End Enum

    ''' <summary>
    ''' Built together with this object, so LicenseAttachment is never Nothing unless a caller
    ''' assigns Nothing. Connection forwards the connection details to it, and Dispose disposes
    ''' whichever instance is current at that moment.
    ''' </summary>
    Private c_oLicenseAttachment As New cLicenseAttachments
    ''' <summary>
    ''' Stays Nothing until Connection is called. GetCompanyDecimalPositions, CalculateQuantityRatio
    ''' and the period-closed checks dereference it directly, so they need Connection first.
    ''' FormatCustomerNo instead returns an empty string while it is unset.
    ''' </summary>
    Private c_oConnectionInfo As ConnectionInfo
    ''' <summary>
    ''' Assembly identity handed to Assembly.Load by the GetNewHANA helpers. The HANA provider is
    ''' therefore bound only when one of them runs, and this class compiles and loads without it.
    ''' </summary>
    Private c_oHANAConnAsmName As New System.Reflection.AssemblyName("Sap.Data.Hana.v3.5, Version=1.0.120.0, Culture=neutral, PublicKeyToken=0326b8ea63db4bc4")

    ''' <summary>
    ''' Stores the connection details for the database members and passes them on to the license
    ''' attachment object. It does no validation and reports success unconditionally. Call it before
    ''' any member that queries the database.
    ''' </summary>
    Public Function Connection(ByRef oConnectionInfo As ConnectionInfo) As Integer
        c_oConnectionInfo = oConnectionInfo
        c_oLicenseAttachment.Connection(oConnectionInfo)
        Return TrxEnums.ReturnCode.Successful
    End Function

    ''' <summary>
    ''' Converts a hex string to bytes, two digits per byte. An odd-length input gets a leading zero
    ''' so the pairs stay aligned: "ABC" becomes "0ABC" and yields 0x0A, 0xBC, while "ABCD" yields
    ''' 0xAB, 0xCD. An empty string gives an empty array, because index ends at -1 and the loop
    ''' never runs.
    ''' </summary>
    Public Function HexStringToBytes(ByVal str As String) As Byte()
        Dim _
            Length,
            index As Integer
        Dim bytes As Byte()

        Length = str.Length

        ' index is the upper bound for ReDim, one less than the byte count. An even length of 4
        ' gives 4\2 - 1 = 1, which is two bytes. An odd length of 3 gives 3\2 = 1 after the string
        ' is padded to four characters.
        index = (Length \ 2)
        If Length Mod 2 = 0 Then
            index = index - 1
        Else
            str = "0" & str
        End If

        ReDim bytes(index)

        For i As Integer = 0 To index
            ' Substring(i * 2, 2) reads pair i, and base-16 parsing accepts either letter case.
            ' Any pair that is not hex makes Convert.ToByte throw out of the method.
            bytes(i) = Convert.ToByte(str.Substring(i * 2, 2), 16)
        Next

        Return bytes
    End Function
    ''' <summary>
    ''' Returns hex string value for a byte array, if the
    ''' optional addSpc parameter is set to True (default = False)
    ''' then the hex string is returned with a space between 
    ''' each byte.
    ''' </summary>
    Public Function ByteArrayToHex(ByVal arr() As Byte, Optional ByVal addSpc As Boolean = False) As String
        ' Each byte is written with "x2", giving two lowercase digits with a leading zero. For
        ' example, {10, 255} becomes "0aff", or "0a ff" when addSpc is True.
        Dim _
            sb As New System.Text.StringBuilder,
            sep As String
        sep = String.Empty

        If addSpc = True Then sep = " "

        For i As Integer = 0 To arr.Length - 1
            sb.Append(arr(i).ToString("x2") & sep)
        Next

        ' TrimEnd removes the separator appended after the last byte; without it, spaced output
        ' would end in a trailing space.
        Return sb.ToString.TrimEnd()
    End Function
    ''' <summary>
    ''' Removes all spaces from both string values and makes
    ''' both uppercase.  It then checks to see if they match.
    ''' </summary>
    ''' <param name="sString1">String</param>
    ''' <param name="sString2">String</param>
    ''' <returns>Boolean</returns>
    Public Function AreStrippedDownStringsEqual(ByVal sString1 As String, ByVal sString2 As String) As Boolean
        ' Two values that are both empty or whitespace-only count as equal. Otherwise only space
        ' characters are removed from inside the strings, Trim clears any other leading or
        ' trailing whitespace, and the upper-cased copies are compared. So "ab c" matches " AB C
        ' ", but a tab between "a" and "b" still prevents a match with "ab".
        Dim sTemp1, sTemp2 As String

        If sString1.Trim = "" And sString2.Trim = "" Then
            Return True
        End If

        sTemp1 = sString1.Replace(" ", "")
        sTemp2 = sString2.Replace(" ", "")

        sTemp1 = sTemp1.Trim.ToUpper
        sTemp2 = sTemp2.Trim.ToUpper

        If sTemp1 = sTemp2 Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Returns the number of decimal places in a double value
    ''' </summary>
    ''' <param name="dNumber">Double Value</param>
    ''' <returns>Number of decimal places</returns>
    Public Function NumberOfDecimalPlaces(ByVal dNumber As Double) As Int16
        Dim _
            nTemp,
            iLengthAfterDecimal As String,
            iPos As Int16

        nTemp = ""
        ' The invariant culture guarantees "." as the decimal separator whatever the user's
        ' locale, so IndexOf(".") can find it. Example: 1.25 formats as "1.25", the dot is at
        ' index 1, iPos becomes 2, and 4 - 2 gives 2 places. A whole number such as 3 formats as
        ' "3", so iPos is 0 and the method returns 0.
        nTemp = Convert.ToString(dNumber, CultureInfo.InvariantCulture)
        iPos = nTemp.IndexOf(".") + 1

        If iPos = 0 Then
            Return 0
        End If

        iLengthAfterDecimal = nTemp.Length - iPos

        Return iLengthAfterDecimal
    End Function
    ''' <summary>
    ''' Returns if the underlying operating system if 64 or 32 Bit
    ''' </summary>
    ''' <value>Boolean</value>
    Public ReadOnly Property Is64BitOS As Boolean
        Get
            Dim sBitSystem As String

            sBitSystem = "32Bit"

            ' A 32-bit process on 64-bit Windows sees a Program Files path containing "x86". A
            ' 64-bit process sees the ProgramFiles(x86) environment variable, which 32-bit Windows
            ' does not define. Either signal is taken to mean a 64-bit OS.
            If InStr(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "x86") > 0 OrElse Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("ProgramFiles(x86)")) Then
                sBitSystem = "64Bit"
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns a Users Full Name
    ''' </summary>
    ''' <param name="sUserName">String</param>
    ''' <param name="sRtnFullName">String</param>
    Public Sub GetUserFullName(ByVal sUserName As String, ByRef sRtnFullName As String)
        ' Looks the account up through the WinNT directory provider under the current user's
        ' domain. Any failure, such as an unknown user, an unreachable domain or an empty FullName
        ' property, is swallowed. In that case sRtnFullName keeps whatever the caller passed in,
        ' so callers should seed it with a fallback.
        Try
            Dim dirEntry As New System.DirectoryServices.DirectoryEntry("WinNT://" & Environment.UserDomainName)
            Dim newUser As System.DirectoryServices.DirectoryEntry
            newUser = dirEntry.Children.Find(sUserName, "user")

            ' Return full name
            sRtnFullName = newUser.Properties("FullName").Value.ToString

        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Returns the Full Security Level Name
    ''' </summary>
    ''' <param name="eUserSecurityLevel">Security Level Enumeration</param>
    ''' <returns>Full Security Level Name</returns>
    Public Function GetSecurityLevelFullName(ByVal eUserSecurityLevel As OnePlaceEnums.UserSecurityLevel) As String
        ' Only three levels have their own names; every other value of the enumeration returns
        ' "User".
        Select Case eUserSecurityLevel

            Case OnePlaceEnums.UserSecurityLevel.Administrator
                Return "Administrator"

            Case OnePlaceEnums.UserSecurityLevel.Developer
                Return "Developer"

            Case OnePlaceEnums.UserSecurityLevel.FenbenexDeveloper
                Return "Fenbenex Developer"

            Case Else
                Return "User"

        End Select

    End Function
    ''' <summary>
    ''' Returns a collection of all available 
    ''' system language codes.
    ''' </summary>
    ''' <returns>Collction of Language Codes</returns>
    Public Function GetAllLanguageCodes() As Collection
        ' The order matches LanguageCode values 0 to 7, and Undefined is left out. Items are added
        ' without keys, so they can be read only by one-based position or by enumeration.
        Dim colLanguages As New Collection
        colLanguages.Add("en_US")
        colLanguages.Add("es_CO")
        colLanguages.Add("es_ES")
        colLanguages.Add("fr_FR")
        colLanguages.Add("ja_JP")
        colLanguages.Add("zh_CHT")
        colLanguages.Add("de_DE")
        colLanguages.Add("pt_BR")
        Return colLanguages
    End Function

    ''' <summary>
    ''' Returns a normalized language index
    ''' from the passed in language string.
    ''' </summary>
    ''' <param name="sCode">String</param>
    ''' <returns>System language code</returns>
    Public Function GetLanguageEnumFromCode(ByVal sCode As String) As LanguageCode
        Dim _
            nCode As String


        ' Trimming and upper-casing let both the underscore and the hyphen form match in any case:
        ' " es-co" becomes "ES-CO" and returns es_CO. Any unrecognised code, including an empty
        ' string, maps to en_US rather than Undefined.
        nCode = sCode.Trim.ToUpper

        If (nCode = "en_US".ToUpper) OrElse (nCode = "en-US".ToUpper) Then
            Return LanguageCode.en_US
        ElseIf (nCode = "es_CO".ToUpper) OrElse (nCode = "es-CO".ToUpper) Then
            Return LanguageCode.es_CO
        ElseIf (nCode = "es_ES".ToUpper) OrElse (nCode = "es-ES".ToUpper) Then
            Return LanguageCode.es_ES
        ElseIf (nCode = "fr_FR".ToUpper) OrElse (nCode = "fr-FR".ToUpper) Then
            Return LanguageCode.fr_FR
        ElseIf (nCode = "ja_JP".ToUpper) OrElse (nCode = "ja-JP".ToUpper) Then
            Return LanguageCode.ja_JP
        ElseIf (nCode = "zh_CHT".ToUpper) OrElse (nCode = "zh-CHT".ToUpper) Then
            Return LanguageCode.zh_CHT
        ElseIf (nCode = "de_DE".ToUpper) OrElse (nCode = "de-DE".ToUpper) Then
            Return LanguageCode.de_DE
        ElseIf (nCode = "pt_BR".ToUpper) OrElse (nCode = "pt-BR".ToUpper) Then
            Return LanguageCode.pt_BR
        Else
            Return LanguageCode.en_US
        End If

    End Function

    ''' <summary>
    ''' Returns the System Language from the passed in String.
    ''' </summary>
    ''' <param name="sCode">String</param>
    ''' <returns>String</returns>
    Public Function GetLanguageFromCode(ByVal sCode As String) As String
        Dim _
            nCode As String

        ' Unlike GetLanguageEnumFromCode, only the underscore form is recognised here, so "fr-FR"
        ' falls through to "English". Unknown codes also return "English".
        nCode = sCode.Trim.ToUpper

        If nCode = "en_US".ToUpper Then
            Return "English"
        ElseIf nCode = "es_CO".ToUpper Then
            Return "Spanish (Latin America)"
        ElseIf nCode = "es_ES".ToUpper Then
            Return "Spanish (Spain)"
        ElseIf nCode = "fr_FR".ToUpper Then
            Return "French"
        ElseIf nCode = "ja_JP".ToUpper Then
            Return "Japanese"
        ElseIf nCode = "zh_CHT".ToUpper Then
            Return "Traditional Chinese"
        ElseIf nCode = "de_DE".ToUpper Then
            Return "German"
        ElseIf nCode = "pt_BR".ToUpper Then
            Return "Portuguese (Brazil)"
        Else
            Return "English"
        End If

    End Function


    ''' <summary>
    ''' Returns a System Language Enumeration.
    ''' </summary>
    ''' <param name="sLanguage">String</param>
    ''' <returns>short language index</returns>
    Public Function GetCodeFromLanguage(ByVal sLanguage As String) As Int16
        ' Inverse of GetLanguageFromCode: the display name must equal one of the strings that
        ' method returns. Any other text returns en_US, and the enum value is returned as a short
        ' integer.
        Select Case sLanguage
            Case "English"
                Return LanguageCode.en_US
            Case "Spanish (Latin America)"
                Return LanguageCode.es_CO
            Case "Spanish (Spain)"
                Return LanguageCode.es_ES
            Case "French"
                Return LanguageCode.fr_FR
            Case "Japanese"
                Return LanguageCode.ja_JP
            Case "Traditional Chinese"
                Return LanguageCode.zh_CHT
            Case "German"
                Return LanguageCode.de_DE
            Case "Portuguese (Brazil)"
                Return LanguageCode.pt_BR
            Case Else
                Return LanguageCode.en_US
        End Select

    End Function

    ''' <summary>
    ''' Creates or updates the Startup.XML file with the company server names.
    ''' </summary>
    Public Function CreateServerNameStartupXML(ByVal colServerNames As Collection, ByRef sRtnErrMsg As String) As Integer
        ' Merges colServerNames into the CompanyServers table of Startup.XML in the machine-wide
        ' AgilityRoot folder. Existing names are read first. If the file is missing or holds no
        ' usable names, the passed names are written as given; otherwise only names not already
        ' present are appended, and the whole file is rewritten. The success path has no Return,
        ' so it yields the Integer default of 0. A folder failure returns ReturnCode.Failure, and
        ' an exception returns -1 with the prefixed message.
        Dim sFolder As String = ""
        Dim nStatus As Integer = 0

        Dim sTmp As String = ""
        Dim row As DataRow = Nothing
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim col As New Collection
        Try


            ' Resolving the folder also creates it when absent, so the file written below always
            ' has a directory to go into.
            nStatus = GetCommonAppFolder(SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)

            If nStatus <> TrxEnums.ReturnCode.Successful Then
                Return TrxEnums.ReturnCode.Failure
            End If


            If File.Exists(sFolder & "\Startup.XML") Then
                ds.ReadXml(sFolder & "\Startup.XML")

                If ds.Tables.Contains("CompanyServers") Then
                    dt = ds.Tables("CompanyServers")
                    If dt.Columns.Contains("Server") Then

                        For Each row In dt.Rows
                            ' Names from the file are trimmed, upper-cased and used as their own
                            ' Collection key, so duplicates in the file collapse to one entry.
                            ' Without the Contains check, the second Add with the same key would
                            ' throw into the Catch.
                            If col.Contains(row("Server").ToString.Trim.ToUpper) = False Then
                                col.Add(row("Server").ToString.Trim.ToUpper, row("Server").ToString.Trim.ToUpper)
                            End If
                        Next

                    End If
                End If
            End If


            ' col is empty when the file is missing, lacks the table or the Server column, or has
            ' no rows. In that case the input names are written unchanged, keeping their original
            ' case and any repeats among them.
            If col.Count = 0 Then

                If File.Exists(sFolder & "\Startup.XML") Then
                    File.Delete(sFolder & "\Startup.XML")
                End If

                ds = New DataSet
                dt = New DataTable("CompanyServers")
                dt.Columns.Add("Server")
                row = Nothing
                sTmp = ""

                For Each sTmp In colServerNames
                    row = dt.NewRow()
                    row("Server") = sTmp
                    dt.Rows.Add(row)

                Next


                dt.AcceptChanges()

                ds.Tables.Add(dt)

                ds.WriteXml(sFolder & "\Startup.XML")

            Else

                Dim sName As String = ""
                Dim sCnme As String = ""
                Dim bFound As Boolean = False
                Dim colNew As New Collection

                ' Each incoming name is compared, trimmed and upper-cased, against the names read
                ' from the file only. Example: the file holds "SRV1" and the input is "srv1 " and
                ' "Srv2"; the first matches, so only "Srv2" is collected into colNew.
                For Each sTmp In colServerNames

                    sName = sTmp

                    bFound = False

                    For Each sCnme In col
                        If sName.ToUpper.Trim = sCnme.ToUpper.Trim Then
                            bFound = True
                        End If
                    Next

                    If bFound = False Then
                        colNew.Add(sTmp)
                    End If

                Next


                ' New names are appended after the file's names without keys. Existing entries
                ' keep their upper-cased form, while new ones keep the caller's spelling and
                ' spacing.
                For Each sTmp In colNew
                    col.Add(sTmp)
                Next


                ' The file is deleted and rebuilt from a fresh DataSet, so only the CompanyServers
                ' table with its single Server column survives. Any other tables the old file held
                ' are dropped.
                If File.Exists(sFolder & "\Startup.XML") Then
                    File.Delete(sFolder & "\Startup.XML")
                End If

                ds = New DataSet
                dt = New DataTable("CompanyServers")
                dt.Columns.Add("Server")
                row = Nothing
                sTmp = ""

                For Each sTmp In col
                    row = dt.NewRow()
                    row("Server") = sTmp
                    dt.Rows.Add(row)
                Next


                dt.AcceptChanges()

                ds.Tables.Add(dt)

                ds.WriteXml(sFolder & "\Startup.XML")
            End If

        Catch ex As Exception
            sRtnErrMsg = "CreateServerNameStartupXML:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Assigning a new instance replaces the one Connection configured. The replacement does not
    ''' receive the stored connection details unless the caller passes them itself, and Dispose will
    ''' dispose the replacement rather than the original.
    ''' </summary>
    Public Property LicenseAttachment() As cLicenseAttachments
        Get
            Return c_oLicenseAttachment
        End Get
        Set(ByVal value As cLicenseAttachments)
            c_oLicenseAttachment = value
        End Set
    End Property

    ''' <summary>
    ''' Machine-wide variant that resolves the subfolder under CommonApplicationData, which is
    ''' shared by all users of the computer.
    ''' </summary>
    Public Function GetCommonAppFolder(ByVal eFolderType As SettingsFolderType,
                                       ByRef sRtnAppFolder As String,
                                       ByRef sRtnErrMsg As String) As Integer
        Dim nStat As Integer

        nStat = GetSpecialAppFolder(Environment.SpecialFolder.CommonApplicationData, eFolderType, sRtnAppFolder, sRtnErrMsg)

        Return nStat

    End Function


    ''' <summary>
    ''' Per-user variant that resolves the same subfolder under the current user's roaming
    ''' ApplicationData.
    ''' </summary>
    Public Function GetFenbenexAppFolder(ByVal eFolderType As SettingsFolderType,
                                      ByRef sRtnAppFolder As String,
                                      ByRef sRtnErrMsg As String) As Integer
        Dim nStat As Integer

        nStat = GetSpecialAppFolder(Environment.SpecialFolder.ApplicationData, eFolderType, sRtnAppFolder, sRtnErrMsg)

        Return nStat

    End Function


    ''' <summary>
    ''' Maps eFolderType to a path under the chosen special folder, creates the folder if missing
    ''' and returns its full path in sRtnAppFolder. sFenbenexFolder holds the absolute path used for
    ''' the existence checks; sAppendToFolder holds the same path relative to the special folder for
    ''' CreateSubdirectory, so the two must stay in step. The success path ends without Return and
    ''' yields 0. Every error message carries the GetFenbenexAppFolder prefix, whichever wrapper
    ''' made the call.
    ''' </summary>
    Public Function GetSpecialAppFolder(ByVal eSpecialFolder As SpecialFolder,
                                        ByVal eFolderType As SettingsFolderType,
                                        ByRef sRtnAppFolder As String,
                                        ByRef sRtnErrMsg As String) As Integer
        Try
            Dim sAppFolder As String = Environment.GetFolderPath(eSpecialFolder)

            Dim outFolder As New System.IO.DirectoryInfo(sAppFolder)

            Dim FenbenexFolder As DirectoryInfo
            Dim sFenbenexFolder As String = ""
            Dim sAppendToFolder As String = ""

            Select Case eFolderType
                Case SettingsFolderType.Printers
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Printers"
                    sAppendToFolder = "Fenbenex\Printers"
                Case SettingsFolderType.FenbenexRoot
                    sFenbenexFolder = sAppFolder & "\Fenbenex"
                    sAppendToFolder = "Fenbenex"
                Case SettingsFolderType.PickpackRoot
                    sFenbenexFolder = sAppFolder & "\Fenbenex\PickPack"
                    sAppendToFolder = "Fenbenex\PickPack"
                Case SettingsFolderType.DocumentPrinter
                    sFenbenexFolder = sAppFolder & "\Fenbenex"
                    sAppendToFolder = "Fenbenex"
                Case SettingsFolderType.EmailAttachments
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\EmailAttachments"
                    sAppendToFolder = "Fenbenex\Agility\EmailAttachments"
                Case SettingsFolderType.Docs
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\Docs"
                    sAppendToFolder = "Fenbenex\Agility\Docs"
                Case SettingsFolderType.Filters
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\Filters"
                    sAppendToFolder = "Fenbenex\Agility\Filters"
                Case SettingsFolderType.AgilityRoot
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility"
                    sAppendToFolder = "Fenbenex\Agility"
                Case SettingsFolderType.NextPrevious
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\Filters\NextPrevious"
                    sAppendToFolder = "Fenbenex\Agility\Filters\NextPrevious"
                Case SettingsFolderType.AgilityExplorer
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\Explorer"
                    sAppendToFolder = "Fenbenex\Agility\Explorer"
                Case SettingsFolderType.Designer
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\Designer"
                    sAppendToFolder = "Fenbenex\Agility\Designer"
                Case SettingsFolderType.RepositoryDll
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility\RepositoryDll"
                    sAppendToFolder = "Fenbenex\Agility\RepositoryDll"
                Case SettingsFolderType.AgilityMobile
                    sFenbenexFolder = sAppFolder & "\Fenbenex\AgilityMobile"
                    sAppendToFolder = "Fenbenex\AgilityMobile"
                ' Values with no case, for example an integer cast to the enum, get the
                ' AgilityRoot path. DocumentPrinter shares the root path with FenbenexRoot.
                Case Else
                    sFenbenexFolder = sAppFolder & "\Fenbenex\Agility"
                    sAppendToFolder = "Fenbenex\Agility"
            End Select


            ' CreateSubdirectory builds every missing level of the relative path in one call, so a
            ' deep type such as NextPrevious works on a clean machine. A new DirectoryInfo is
            ' created afterwards because the earlier instance caches Exists from its first check
            ' and would still report False.
            If outFolder.Exists Then
                FenbenexFolder = New DirectoryInfo(sFenbenexFolder)
                If Not FenbenexFolder.Exists Then
                    outFolder.CreateSubdirectory(sAppendToFolder)
                End If

                FenbenexFolder = New DirectoryInfo(sFenbenexFolder)
                If Not FenbenexFolder.Exists Then
                    sRtnErrMsg = "GetFenbenexAppFolder:Can not create Fenbenex Application Data folder"
                    Return TrxEnums.ReturnCode.Failure
                End If

                sAppFolder = FenbenexFolder.FullName
                sRtnAppFolder = sAppFolder
            Else
                sRtnErrMsg = "GetFenbenexAppFolder:Can not find your Application Data folder"
                Return TrxEnums.ReturnCode.Failure
            End If

        Catch ex As Exception
            sRtnErrMsg = "GetFenbenexAppFolder:" & ex.Message
            Return TrxEnums.ReturnCode.Failure
        End Try
    End Function
    ''' <summary>
    ''' Returns the Full Package Name from the passed in Package Code
    ''' </summary>
    ''' <param name="ePackageCode"> Fenbenex Package Enumeration</param>
    ''' <returns>Full Package Name</returns>
    Public Function ReturnFullPackageName(ByVal ePackageCode As TrxEnums.FenbenexPackage) As String
        ' Returned names follow the enum member names except PocketES, which returns
        ' "PocketESServer". Values outside the cases return "Unknown".
        Select Case ePackageCode
            Case TrxEnums.FenbenexPackage.Agility
                Return "Agility"
            Case TrxEnums.FenbenexPackage.AgilityDesigner
                Return "AgilityDesigner"
            Case TrxEnums.FenbenexPackage.Pickpack
                Return "Pickpack"
            Case TrxEnums.FenbenexPackage.PickTickets
                Return "PickTickets"
            Case TrxEnums.FenbenexPackage.PopDesktop
                Return "PopDesktop"
            Case TrxEnums.FenbenexPackage.ShopfloorDesktop
                Return "ShopfloorDesktop"
            Case TrxEnums.FenbenexPackage.FormStudio
                Return "FormStudio"
            Case TrxEnums.FenbenexPackage.PocketES
                Return "PocketESServer"
            Case Else
                Return "Unknown"
        End Select
    End Function
    ''' <summary>
    ''' Returns the passed in SQL rewritten to return only
    ''' the desired number of top records.
    ''' </summary>
    Public Function ReturnParsedSqlForTopValues(ByVal sRawSql As String, ByVal iDesiredTopValue As Int32) As String
        ' A fresh parser is built for each call, so the row count from one call never carries over
        ' into another.
        Dim _
            oTextParser As New Top50TextParser

        oTextParser.NumberOfRecordsToReturn = iDesiredTopValue
        sRawSql = oTextParser.ReturnParsedSqlForTopValues(sRawSql)
        Return sRawSql
    End Function

    ''' <summary>
    ''' This returns the default Application Skin.
    ''' </summary>
    Public Function ReturnApplicationSkinStyle() As String
        ' Always returns the fixed default skin name; no setting or connection is consulted.
        Dim _
            sDefault As String = "Fenbenex2016",
            bConnected As Boolean = False,
            sValue As String
        Try

            sValue = sDefault

            Return sValue

        Catch ex As Exception
            Return sDefault

        End Try


    End Function

    ''' <summary>
    ''' Counts the True arguments: GetBooleanTrueCount(True, False, True) returns 2, and a call with
    ''' no arguments returns 0 because the ParamArray is empty.
    ''' </summary>
    Public Function GetBooleanTrueCount(ByVal ParamArray bBooleans As Boolean()) As Integer

        Dim _
            bBoolean As Boolean,
            n As Integer = 0

        For Each bBoolean In bBooleans

            If bBoolean = True Then
                n += 1
            End If
        Next

        Return n
    End Function
    ''' <summary>
    ''' Returns the LC Code from the passed in LC type
    ''' </summary>
    ''' <param name="eLandedCostType">Fenbenex Landed Cost Type Enumeration</param>
    ''' <returns>String</returns>
    Public Function ReturnLandedCostType(ByVal eLandedCostType As TrxEnums.LandedCostType) As String
        ' Returns a single-letter landed-cost code. ItemVendor maps to "E" because "V" belongs to
        ' Vendor. Unlisted values return an empty string.
        Dim sLandedCost As String = ""

        Select Case eLandedCostType
            Case TrxEnums.LandedCostType.InventoryItem
                sLandedCost = "I"
            Case TrxEnums.LandedCostType.ItemLocation
                sLandedCost = "L"
            Case TrxEnums.LandedCostType.ItemVendor
                sLandedCost = "E"
            Case TrxEnums.LandedCostType.Setup
                sLandedCost = "S"
            Case TrxEnums.LandedCostType.Transit
                sLandedCost = "T"
            Case TrxEnums.LandedCostType.Vendor
                sLandedCost = "V"
            Case Else
                sLandedCost = ""
        End Select

        Return sLandedCost
    End Function
    ''' <summary>
    ''' Checks whether the passed in Trx Name is a known 
    ''' Fenbenex Trx Object and if so, returns the assembly
    ''' name of it; otherwise, returns -1
    ''' </summary>
    ''' <param name="sTrxName">String</param>
    Public Function ReturnKnownFenbenexTrxObject(ByVal sTrxName As String) As String
        Dim _
            sTrx As String

        ' Input is trimmed and upper-cased, so " po-receipt" matches "PO-RECEIPT". Unrecognised
        ' names return the text "-1" rather than a number, and so does POP-CLOSE. POP-CREATE and
        ' POP-CREATE-I share one type name, and POP-REPRINT returns the same name as
        ' POP-MAT-RETURN.
        sTrx = sTrxName.Trim.ToUpper

        Select Case sTrx
            Case "PO-RECEIPT"
                Return "Fenbenex.PoTrx.Receipt"

            Case "OE-LINE-CHANGE"
                Return "Fenbenex.Oe.OrderLineChange"

            Case "IM-ISSUE"
                Return "Fenbenex.ImTrx.Issue"

            Case "IM-RECEIPT"
                Return "Fenbenex.ImTrx.Receipt"

            Case "IM-TRANS"
                Return "Fenbenex.ImTrx.Transfer"

            Case "POP-PRODUCTION"
                Return "Fenbenex.PopTrx.ReportProduction"

            Case "POP-MAT-ISSUE"
                Return "Fenbenex.PopTrx.WipIssue"

            Case "POP-MAT-RETURN"
                Return "Fenbenex.PopTrx.WipReturn"

            Case "POP-REL"
                Return "Fenbenex.PopTrx.ReleaseOrder"

            Case "POP-CREATE"
                Return "Fenbenex.PopTrx.CreateOrder"
            Case "POP-CREATE-I"
                Return "Fenbenex.PopTrx.CreateOrder"

            Case "POP-REPRINT"
                Return "Fenbenex.PopTrx.WipReturn"

            Case "POP-CLOSE"
                Return "-1"

            Case "OE-CONFIRM-SHIP"
                Return "Fenbenex.OeTrx.ConfirmShip"

            Case "OE-CONFIRM-BILL"
                Return "Fenbenex.OeTrx.ConfirmBill"

            Case "OE-SELECT-BILLING"
                Return "Fenbenex.OeTrx.SelectForBilling"
            Case "OE-UNCONFIRM-SHIP"
                Return "Fenbenex.OeTrx.UnconfirmShip"
            Case "OE-FILLBO"
                Return "Fenbenex.OeTrx.FillBackorders"

            Case "SF-REPORT"
                Return "Fenbenex.MfgTrx.ActivityTrx"
            Case "SF-MAT-ISSUE"
                Return "Fenbenex.MfgTrx.MaterialIssue"

            Case "SF-MAT-RETURN"
                Return "Fenbenex.MfgTrx.MaterialReturn"

            Case Else
                Return "-1"

        End Select

    End Function
    ''' <summary>
    ''' Returns the Fenbenex View Type Enumeration from the passed in Type
    ''' </summary>
    ''' <param name="sViewType"> e.g., GRID </param>
    ''' <returns>Fenbenex View Type Enumeration</returns>
    Public Function ReturnViewType(ByVal sViewType As String) As OnePlaceEnums.ViewTypesEnum
        ' Matching is exact, with no trimming or case change, so "grid" or "GRID " falls to the
        ' default Grid. OE_LINE_GRID maps to AnalyticDashboard, so passing the result to
        ' ReturnViewTypeString gives "ANALYTIC_DASHBOARD", not the original code.
        Select Case sViewType

            Case "ANALYTIC_DASHBOARD"
                Return OnePlaceEnums.ViewTypesEnum.AnalyticDashboard

            Case "SQL_SCRIPT"
                Return OnePlaceEnums.ViewTypesEnum.SqlScript

            Case "OBJ_EVENT"
                Return OnePlaceEnums.ViewTypesEnum.ObjectEvent

            Case "NICELABEL"
                Return OnePlaceEnums.ViewTypesEnum.NiceLabel

            Case "WINFORM"
                Return OnePlaceEnums.ViewTypesEnum.WinForm

            Case "OUTLOOK"
                Return OnePlaceEnums.ViewTypesEnum.OutlookGroup

            Case "BUTTON"
                Return OnePlaceEnums.ViewTypesEnum.Button

            Case "SUMMARY"
                Return OnePlaceEnums.ViewTypesEnum.Summary

            Case "STORED_PROC"
                Return OnePlaceEnums.ViewTypesEnum.StoredProcedure

            Case "DATA_QUERY"
                Return OnePlaceEnums.ViewTypesEnum.DataQuery

            Case "OBJ_TRX"
                Return OnePlaceEnums.ViewTypesEnum.ObjectTransaction

            Case "EXTERNAL"
                Return OnePlaceEnums.ViewTypesEnum.ExternalControl

            Case "EXPLORER"
                Return OnePlaceEnums.ViewTypesEnum.Explorer

            Case "GAUGE"
                Return OnePlaceEnums.ViewTypesEnum.Gauge

            Case "DASHBOARD"
                Return OnePlaceEnums.ViewTypesEnum.Dashboard

            Case "DIALOG"
                Return OnePlaceEnums.ViewTypesEnum.Dialog

            Case "PIVOT"
                Return OnePlaceEnums.ViewTypesEnum.Pivot

            Case "PIVOT_GRAPH"
                Return OnePlaceEnums.ViewTypesEnum.PivotAndGraph

            Case "GRID"
                Return OnePlaceEnums.ViewTypesEnum.Grid

            Case "GRID_DIALOG"
                Return OnePlaceEnums.ViewTypesEnum.GridAndDialog

            Case "HEADER_DETAIL"
                Return OnePlaceEnums.ViewTypesEnum.HeaderDetail

            Case "PANEL"
                Return OnePlaceEnums.ViewTypesEnum.Panel

            Case "GRID_PROCESS"
                Return OnePlaceEnums.ViewTypesEnum.ProcessGrid

            Case "POP_GANTT"
                Return OnePlaceEnums.ViewTypesEnum.PopGantt

            Case "GRAPH"
                Return OnePlaceEnums.ViewTypesEnum.Graph

            Case "SEARCH"
                Return OnePlaceEnums.ViewTypesEnum.Search

            Case "FORM"
                Return OnePlaceEnums.ViewTypesEnum.Form

            Case "CAL"
                Return OnePlaceEnums.ViewTypesEnum.Calendar

            Case "CRYSTAL"
                Return OnePlaceEnums.ViewTypesEnum.Crystal

            Case "OE_LINE_GRID"
                Return OnePlaceEnums.ViewTypesEnum.AnalyticDashboard
            Case "GANTT"
                Return OnePlaceEnums.ViewTypesEnum.Gantt

            Case Else
                Return OnePlaceEnums.ViewTypesEnum.Grid
        End Select
    End Function

    ''' <summary>
    ''' Returns the View Type String from the passed
    ''' in Fenbenex View Type Enumeration
    ''' </summary>
    ''' <param name="eViewTypes">Fenbenex View Type Enumeration</param>
    ''' <returns>String</returns>
    Public Function ReturnViewTypeString(ByVal eViewTypes As OnePlaceEnums.ViewTypesEnum) As String
        ' Reverse of ReturnViewType. Values with no case, as well as Grid itself, come back as
        ' "GRID".
        Select Case eViewTypes

            Case OnePlaceEnums.ViewTypesEnum.AnalyticDashboard
                Return "ANALYTIC_DASHBOARD"

            Case OnePlaceEnums.ViewTypesEnum.SqlScript
                Return "SQL_SCRIPT"

            Case OnePlaceEnums.ViewTypesEnum.ObjectEvent
                Return "OBJ_EVENT"

            Case OnePlaceEnums.ViewTypesEnum.NiceLabel
                Return "NICELABEL"

            Case OnePlaceEnums.ViewTypesEnum.WinForm
                Return "WINFORM"

            Case OnePlaceEnums.ViewTypesEnum.Button
                Return "BUTTON"

            Case OnePlaceEnums.ViewTypesEnum.OutlookGroup
                Return "OUTLOOK"

            Case OnePlaceEnums.ViewTypesEnum.Summary
                Return "SUMMARY"

            Case OnePlaceEnums.ViewTypesEnum.StoredProcedure
                Return "STORED_PROC"

            Case OnePlaceEnums.ViewTypesEnum.DataQuery
                Return "DATA_QUERY"

            Case OnePlaceEnums.ViewTypesEnum.ObjectTransaction
                Return "OBJ_TRX"

            Case OnePlaceEnums.ViewTypesEnum.ExternalControl
                Return "EXTERNAL"

            Case OnePlaceEnums.ViewTypesEnum.Explorer
                Return "EXPLORER"

            Case OnePlaceEnums.ViewTypesEnum.Gauge
                Return "GAUGE"

            Case OnePlaceEnums.ViewTypesEnum.Dashboard
                Return "DASHBOARD"

            Case OnePlaceEnums.ViewTypesEnum.Dialog
                Return "DIALOG"

            Case OnePlaceEnums.ViewTypesEnum.Pivot
                Return "PIVOT"

            Case OnePlaceEnums.ViewTypesEnum.PivotAndGraph
                Return "PIVOT_GRAPH"

            Case OnePlaceEnums.ViewTypesEnum.Grid
                Return "GRID"

            Case OnePlaceEnums.ViewTypesEnum.GridAndDialog
                Return "GRID_DIALOG"

            Case OnePlaceEnums.ViewTypesEnum.HeaderDetail
                Return "HEADER_DETAIL"

            Case OnePlaceEnums.ViewTypesEnum.Panel
                Return "PANEL"

            Case OnePlaceEnums.ViewTypesEnum.ProcessGrid
                Return "GRID_PROCESS"

            Case OnePlaceEnums.ViewTypesEnum.PopGantt
                Return "POP_GANTT"

            Case OnePlaceEnums.ViewTypesEnum.Graph
                Return "GRAPH"

            Case OnePlaceEnums.ViewTypesEnum.Search
                Return "SEARCH"

            Case OnePlaceEnums.ViewTypesEnum.Form
                Return "FORM"

            Case OnePlaceEnums.ViewTypesEnum.Calendar
                Return "CAL"

            Case OnePlaceEnums.ViewTypesEnum.Crystal
                Return "CRYSTAL"
            Case OnePlaceEnums.ViewTypesEnum.Gantt
                Return "GANTT"

            Case Else
                Return "GRID"
        End Select
    End Function

    ''' <summary>
    ''' Returns the Fenbenex Package Code from
    ''' the passed in Fenbenex Document Source.
    ''' </summary>
    ''' <param name="eSourceEnum">Fenbenex Trx Source Enumeration</param>
    ''' <returns>String</returns>
    Public Function ReturnPackageCode(ByVal eSourceEnum As TrxEnums.Source) As String
        ' An unlisted source leaves sPackageCode unassigned, so the method returns Nothing rather
        ' than an empty string. Callers that trim or compare the result must allow for that.
        Dim sPackageCode As String

        Select Case eSourceEnum
            Case TrxEnums.Source.Inventory
                sPackageCode = "IM"
            Case TrxEnums.Source.OrderEntry
                sPackageCode = "OE"
            Case TrxEnums.Source.POP
                sPackageCode = "PP"
            Case TrxEnums.Source.ShopFloor
                sPackageCode = "SF"
            Case TrxEnums.Source.PurchaseOrder
                sPackageCode = "PO"
        End Select

        Return sPackageCode
    End Function

    ''' <summary>
    ''' Returns the Fenbenex Trx Source Code from
    ''' the passed in Fenbenex Trx Source Enumeration.
    ''' This Code gets stored in icseqhst and iatrxhst
    ''' source in the database.
    ''' </summary>
    ''' <param name="eSourceEnum">Fenbenex Trx Source Enumeration</param>
    ''' <returns>String</returns>
    Public Function ReturnTrxSourceCode(ByVal eSourceEnum As TrxEnums.Source) As String
        ' The same pattern applies here: PurchaseOrder stores "R" because "P" is the POP code, and
        ' unlisted sources return Nothing.
        Dim sTrxSrceCode As String

        Select Case eSourceEnum
            Case TrxEnums.Source.Inventory
                sTrxSrceCode = "I"
            Case TrxEnums.Source.OrderEntry
                sTrxSrceCode = "O"
            Case TrxEnums.Source.POP
                sTrxSrceCode = "P"
            Case TrxEnums.Source.ShopFloor
                sTrxSrceCode = "S"
            Case TrxEnums.Source.PurchaseOrder
                sTrxSrceCode = "R"
        End Select

        Return sTrxSrceCode
    End Function

    ''' <summary>
    ''' Returns the Fenbenex Document Source Code from
    ''' the passed in Fenbenex Document Source Enumeration.
    ''' This Code gets stored in icseqhst and iatrxhst
    ''' docu_src in the database.
    ''' </summary>
    ''' <param name="eDocSource">Document Source Enumeration</param>
    ''' <returns>String</returns>
    Public Function ReturnDocSourceCode(ByVal eDocSource As TrxEnums.DocumentSource) As String
        ' NA maps to an empty string, while an unlisted value returns Nothing; neither matches a
        ' real code.
        Dim sDocSrceCode As String

        Select Case eDocSource
            Case TrxEnums.DocumentSource.Manufacturing
                sDocSrceCode = "M"
            Case TrxEnums.DocumentSource.CustomerOrder
                sDocSrceCode = "C"
            Case TrxEnums.DocumentSource.NA
                sDocSrceCode = ""
            Case TrxEnums.DocumentSource.Internal
                sDocSrceCode = "I"
            Case TrxEnums.DocumentSource.PurchaseOrder
                sDocSrceCode = "P"
        End Select

        Return sDocSrceCode
    End Function

    ''' <summary>
    ''' Returns the Document Type Code for the passed in 
    ''' Document Type Enumeration.  This code gets saved to
    ''' both icseqhst and iatrxhst in the database as doc_type.
    ''' </summary>
    ''' <param name="eDocType">Fenbenex TrxEnums.DocumentType</param>
    ''' <returns>String</returns>
    Public Function ReturnDocType(ByVal eDocType As TrxEnums.DocumentType) As String
        ' Issue and WipIssue both store "I", so a code read back cannot be mapped to a single enum
        ' value. Unlisted types return Nothing.
        Dim sDocTypeCode As String

        Select Case eDocType
            Case TrxEnums.DocumentType.Allocation
                sDocTypeCode = "A"
            Case TrxEnums.DocumentType.BeginningBalance
                sDocTypeCode = "H"
            Case TrxEnums.DocumentType.BinAdjustment
                sDocTypeCode = "B"
            Case TrxEnums.DocumentType.CostAdjustment
                sDocTypeCode = "C"
            Case TrxEnums.DocumentType.Issue
                sDocTypeCode = "I"
            Case TrxEnums.DocumentType.OnOrdered
                sDocTypeCode = "O"
            Case TrxEnums.DocumentType.PhysicalCycleCount
                sDocTypeCode = "P"
            Case TrxEnums.DocumentType.QuantityAdjustment
                sDocTypeCode = "Q"
            Case TrxEnums.DocumentType.Receipt
                sDocTypeCode = "R"
            Case TrxEnums.DocumentType.ReportedProduction
                sDocTypeCode = "Z"
            Case TrxEnums.DocumentType.Transfer
                sDocTypeCode = "T"
            Case TrxEnums.DocumentType.LotSerialAdjustment
                sDocTypeCode = "L"
            Case TrxEnums.DocumentType.WipIssue
                sDocTypeCode = "I"
            Case TrxEnums.DocumentType.SelectForBilling
                sDocTypeCode = "F"
        End Select

        Return sDocTypeCode
    End Function

    ''' <summary>
    ''' Returns the Package Type Code for the passed in 
    ''' Package Type Enumeration.  
    ''' </summary>
    ''' <param name="ePackageType">TrxEnums.PackageType</param>
    ''' <returns>String</returns>
    Public Function ReturnPackageType(ByVal ePackageType As PickPackEnums.packageTypes) As String
        ' Only Carton and Pallet have codes; any other value returns an empty string.
        Dim sPackageTypeCode As String = ""

        Select Case ePackageType
            Case PickPackEnums.packageTypes.Carton
                sPackageTypeCode = "CTN"
            Case PickPackEnums.packageTypes.Pallet
                sPackageTypeCode = "PTL"
        End Select

        Return sPackageTypeCode
    End Function


    ''' <summary>
    ''' Returns a number, Double, formatted to the 
    ''' number of decimal places passed in as Int16.
    ''' </summary>
    ''' <param name="dValue">Double</param>
    ''' <param name="iNoOfDecimalPlaces">Int16</param>
    ''' <returns>String</returns>
    Public Function ReturnFormattedNumber(ByVal dValue As Double, ByVal iNoOfDecimalPlaces As Int16) As String
        Dim _
            sFormat As String = ""

        ' Chooses a fixed format with 0 to 6 decimals. Format rounds to that many places and uses
        ' the current culture's decimal separator. Example: 3.14159 with 2 gives "3.14". A count
        ' below 0 or above 6 formats as a whole number, so 2.6 with 7 gives "3".
        Select Case iNoOfDecimalPlaces
            Case 0
                sFormat = Format(dValue, "0")
            Case 1
                sFormat = Format(dValue, "0.0")
            Case 2
                sFormat = Format(dValue, "0.00")
            Case 3
                sFormat = Format(dValue, "0.000")
            Case 4
                sFormat = Format(dValue, "0.0000")
            Case 5
                sFormat = Format(dValue, "0.00000")
            Case 6
                sFormat = Format(dValue, "0.000000")
            Case Else
                sFormat = Format(dValue, "0")
        End Select

        Return sFormat

    End Function

    ''' <summary>
    ''' Returns if the two values are the same or close
    ''' enough (to a specified decimal) to be considered
    ''' the same.  eg. 0 and 0.0000005 (using the default
    ''' dTolerance) are close enough to be considered equal
    ''' whereas 0 and 0.00005 are not.
    ''' </summary>
    ''' <param name="dValue1"></param>
    ''' <param name="dValue2"></param>
    ''' <param name="dTolerance">Tolerance of what is ok.  Default 0.000001</param>
    ''' <returns>Are the supplied nums the same (or close enough)</returns>
    Public Function EqualEnough(ByVal dValue1 As Double, ByVal dValue2 As Double, Optional ByVal dTolerance As Double = 0.000001) As Boolean
        ' The comparison is inclusive. 1.0 and 1.0000005 differ by 5E-07, which is within the
        ' default 1E-06, so they count as equal; a difference of exactly the tolerance also
        ' passes.
        Return (Math.Abs(dValue1 - dValue2) <= dTolerance)
    End Function

    ''' <summary>
    ''' Each character's Asc code is multiplied by the code of every key character and the products
    ''' are summed. This equals the character code times the sum of the key codes. The sum is
    ''' appended as hex digits with no separator. Asc depends on the current ANSI code page, so
    ''' machines with different code pages can produce different output for the same text.
    ''' </summary>
    Public Function Encrypt(ByVal sPassword As String) As String
        Dim sKey As String = "Mikey"
        Dim [cChar] As Char
        Dim sPassChar As Integer
        Dim sEncrypt As String = ""
        Dim i As Integer, j As Integer

        For i = 1 To Len(sPassword)
            [cChar] = Mid(sPassword, i, 1)
            sPassChar = 0

            For j = 1 To Len(sKey)
                sPassChar = sPassChar + Asc(Mid(sKey, j, 1)) * Asc([cChar])
            Next j

            sEncrypt = sEncrypt + Hex(sPassChar)

        Next i

        Return sEncrypt

    End Function

    ''' <summary>
    ''' Reads the input four hex digits at a time and divides each group by a fixed constant. CLng
    ''' rounds the quotient to a whole number, and Chr turns it back into a character. The
    ''' concatenated result is trimmed before it is returned. A group that is not valid hex makes
    ''' Convert.ToInt64 throw out of the method.
    ''' </summary>
    Public Function Decrypt(ByVal sPassword As String) As String
        Dim sKey As String = "Mikey"
        Dim sString As Int64, lFinal As Int64
        Dim sDecrypt As String = ""
        Dim i As Integer, iKey As Integer

        For i = 1 To Len(sPassword) Step 4
            sString = Convert.ToInt64((Mid(sPassword, i, 4)), 16)
            lFinal = sString

            sString = CLng(sString / 511)
            sDecrypt = sDecrypt + Chr(sString)
        Next i

        Return sDecrypt.Trim()

    End Function

    Public Function RoundDown(ByVal number As Double, ByVal num_digits As Integer) As Double
        ' Rounds toward negative infinity at num_digits places. Example: 2.567 with 2 gives
        ' Floor(256.7) = 256, which becomes 2.56. Example: -2.561 gives Floor(-256.1) = -257,
        ' which becomes -2.57.
        Return Math.Floor(Math.Pow(10, num_digits) * number) / Math.Pow(10, num_digits)
    End Function

    Public Function RoundDouble(ByVal dNumber As Double, ByVal iDigits As Int16) As Double
        ' Rounds by formatting to iDigits decimals and parsing the text back. TriState.False turns
        ' off digit grouping, so 1234.5678 becomes "1234.57" rather than "1,234.57", and CDbl
        ' parses it in the same culture to 1234.57.
        Return CDbl(FormatNumber(dNumber, iDigits, , , TriState.False))
    End Function

    Public Function CheckDatabaseVersion(ByVal sConnString As String,
                                         ByRef eRtnDataBaseVersion As TrxEnums.MacolaVersion,
                                         ByRef sRtnErrMsg As String) As Integer
        ' The query returns the table name only when cicmpy exists. ExecuteScalar gives Nothing
        ' when there is no row, and concatenating with "" turns that into an empty string so the
        ' Trim below cannot fail.
        Dim _
            oDbVersion As New SqlClient.SqlCommand("select table_name from INFORMATION_SCHEMA.tables where table_name = 'cicmpy'"),
            sVersion As String = "",
            oConn As New SqlConnection(sConnString)

        Try
            With oDbVersion
                .Connection = oConn
                If oDbVersion.Connection.State <> ConnectionState.Open Then
                    oDbVersion.Connection.Open()
                End If

                sVersion = oDbVersion.ExecuteScalar & ""

            End With

            ' The presence of cicmpy means VersionES; anything else means Version7x. A successful
            ' check has no Return and yields 0. On error, eRtnDataBaseVersion keeps its incoming
            ' value and -1 is returned. The Finally block closes and disposes the connection on
            ' both paths.
            Select Case sVersion.Trim.ToUpper
                Case "cicmpy".ToUpper
                    eRtnDataBaseVersion = TrxEnums.MacolaVersion.VersionES
                Case Else

                    eRtnDataBaseVersion = TrxEnums.MacolaVersion.Version7x
            End Select

        Catch ex As Exception
            sRtnErrMsg = "iTrxCommon:CheckDatabaseVersion:" & ex.Message
            Return -1
        Finally
            oConn.Close()
            oConn.Dispose()
        End Try

    End Function

    Public Function FormatAccountNumber(ByVal sAccountNumber As String,
                                        ByVal eAccountSegment As TrxEnums.AccountSegment,
                                        ByVal eMacolaVersion As TrxEnums.MacolaVersion) As String
        Dim _
            sRtnVal As String = String.Empty

        ' A null or empty input returns an empty string at once. Only VersionES looks at the
        ' segment: the main account is right-aligned in 9 characters with spaces, and other
        ' segments are left-aligned in 8. Any other version pads on the right with zeros, so "123"
        ' becomes "12300000". Values already longer than the width are trimmed but not cut.
        If String.IsNullOrEmpty(sAccountNumber) Then
            Return sRtnVal
        Else

            If eMacolaVersion = TrxEnums.MacolaVersion.VersionES Then


                If eAccountSegment = TrxEnums.AccountSegment.Account Then
                    sRtnVal = sAccountNumber.Trim.PadLeft(9, " ")
                Else
                    sRtnVal = sAccountNumber.Trim.PadRight(8, " ")
                End If


            Else

                sRtnVal = sAccountNumber.Trim.PadRight(8, "0")

            End If

            Return sRtnVal

        End If

    End Function
    ''' <summary>
    ''' Calculates Ratio and Rounds number down to the correct decimal positions
    ''' </summary>
    ''' <param name="dQuantity">Quantity</param>
    ''' <param name="dRatio">Ratio</param>
    ''' <param name="dRtnConvertedRatio">Return quantity multiplied by the ratio and rounded to the corrext decimal positions</param>
    ''' <param name="sRtnErrMsg">Returned error messgae</param>
    ''' <returns>Returns rounded value even if the value didn't change after converting it.</returns>
    Public Function CalculateQuantityRatio(ByVal dQuantity As Double,
                                           ByVal dRatio As Double,
                                           ByRef dRtnConvertedRatio As Double,
                                           ByRef sRtnErrMsg As String) As Integer

        Dim _
            nStatus As Integer = 0,
            nDecimalPositions As Integer = Nothing

        Try

            ' Decimal positions are read from the database on every call, not cached. If that read
            ' fails, its status is returned with a prefixed message, and dRtnConvertedRatio keeps
            ' its incoming value.
            nStatus = GetCompanyDecimalPositions(nDecimalPositions, sRtnErrMsg)

            If nStatus <> 0 Then
                sRtnErrMsg = "CalculateQuantityRatio: " & sRtnErrMsg
                Return nStatus
            End If

            ' Math.Round with no mode rounds a midpoint to the even neighbour. At 0 places, 2.5 ×
            ' 1 gives 2. At 2 places, 3 × 0.3333 = 0.9999 gives 1.
            dRtnConvertedRatio = Math.Round((dQuantity * dRatio), nDecimalPositions)


        Catch ex As Exception
            sRtnErrMsg = "CalculateQuantityRatio: " & ex.Message
            nStatus = -1
        End Try

        Return nStatus

    End Function

    Public Function GetCompanyDecimalPositions(ByRef iDecimalPositions As Integer,
                                               ByRef sRtnErrMsg As String) As Integer

        Dim _
            nStatusNum As Integer,
            bConnectionInTrx As Boolean = False,
            oDecimalPositions As Object = Nothing
        Try

            ' Whether a SQL transaction is currently in use is checked first, and that flag is
            ' handed to ReturnSingleValue together with the command.
            bConnectionInTrx = c_oConnectionInfo.SqlTransactionInUse(sRtnErrMsg)

            Using oCmd As New SqlClient.SqlCommand

                ' Only the first row returned is read.
                oCmd.CommandText = "select top 1 comp_no_of_dec from compfile_sql "

                nStatusNum = c_oConnectionInfo.SqlProcessor.ReturnSingleValue(oCmd, bConnectionInTrx, oDecimalPositions, sRtnErrMsg)

                If nStatusNum <> 0 Then
                    sRtnErrMsg = "GetCompanyDecimalPositions: " & sRtnErrMsg
                    Return nStatusNum
                End If

            End Using

            ' A missing or NULL value yields 0 decimal places. Otherwise the object is converted
            ' implicitly to Integer, and a non-numeric value throws into the Catch, which returns
            ' -1.
            If oDecimalPositions Is Nothing OrElse Information.IsDBNull(oDecimalPositions) Then
                iDecimalPositions = 0
            Else
                iDecimalPositions = oDecimalPositions
            End If


            Return nStatusNum

        Catch ex As Exception
            sRtnErrMsg = "GetCompanyDecimalPositions: " & ex.Message
            Return -1
        End Try
    End Function

    Public Function ReturnOEOrderType(ByVal eOrderType As TrxEnums.OeOrderTypeEnum) As String
        ' Unlisted order types map to "O", the same code as Order.
        Select Case eOrderType
            Case TrxEnums.OeOrderTypeEnum.Blanket
                Return "B"
            Case TrxEnums.OeOrderTypeEnum.CreditMemo
                Return "C"
            Case TrxEnums.OeOrderTypeEnum.Invoice
                Return "I"
            Case TrxEnums.OeOrderTypeEnum.Master
                Return "M"
            Case TrxEnums.OeOrderTypeEnum.Order
                Return "O"
            Case TrxEnums.OeOrderTypeEnum.Quote
                Return "Q"
            Case Else
                Return "O"
        End Select
    End Function

    Public Function ReturnOEOrderTypeEnum(ByVal sOrderType As String) As TrxEnums.OeOrderTypeEnum
        ' Each case compares against the string that TrxEnums.GetStringValue attaches to the enum
        ' member, so the accepted codes come from that mapping. Unmatched input returns Order.
        Select Case sOrderType
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.Blanket)
                Return TrxEnums.OeOrderTypeEnum.Blanket
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.CreditMemo)
                Return TrxEnums.OeOrderTypeEnum.CreditMemo
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.Invoice)
                Return TrxEnums.OeOrderTypeEnum.Invoice
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.Master)
                Return TrxEnums.OeOrderTypeEnum.Master
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.Order)
                Return TrxEnums.OeOrderTypeEnum.Order
            Case TrxEnums.GetStringValue(TrxEnums.OeOrderTypeEnum.Quote)
                Return TrxEnums.OeOrderTypeEnum.Quote
            Case Else
                Return TrxEnums.OeOrderTypeEnum.Order
        End Select
    End Function
    ''' <summary>
    ''' Returns the Order Number with the correct padded spaces
    ''' regardless of whether the Order Number is alphanumeric
    ''' or numeric.
    ''' </summary>
    ''' <param name="eMacolaVersion">eMacolaVersion</param>
    ''' <param name="sOrderNo">Order Number</param>
    ''' <returns>Correctly padded Order Number</returns>
    Public Shared Function FormatOrderNo(ByVal eMacolaVersion As TrxEnums.MacolaVersion,
                                         ByVal sOrderNo As String) As String
        ' Shared, so it takes the version as an argument instead of reading the stored connection.
        ' VersionES right-aligns in 8 characters with spaces, and other versions with zeros, so
        ' "42" becomes "      42" or "00000042". Longer numbers are not cut.
        sOrderNo = sOrderNo.Trim()

        If eMacolaVersion = TrxEnums.MacolaVersion.VersionES Then
            sOrderNo = sOrderNo.PadLeft(8, " ")
        Else
            sOrderNo = sOrderNo.PadLeft(8, "0")
        End If

        Return sOrderNo
    End Function

    Public Function FormatCustomerNo(ByVal sCustomerNo As String) As String
        ' Returns an empty string until Connection has stored the connection details.
        If c_oConnectionInfo Is Nothing Then
            Return ""
        Else
            ' For VersionES the number is trimmed and placed in 20 characters, right- or
            ' left-aligned according to RightAlignCustomerEsOnly. For other versions only numeric
            ' values change: they are trimmed and zero-padded to 12, so "123" becomes
            ' "000000000123". Non-numeric values are returned exactly as passed, untrimmed.
            If c_oConnectionInfo.MacolaVersion = TrxEnums.MacolaVersion.VersionES Then

                sCustomerNo = sCustomerNo.Trim()

                If c_oConnectionInfo.RightAlignCustomerEsOnly Then
                    sCustomerNo = sCustomerNo.PadLeft(20, " ")
                Else
                    sCustomerNo = sCustomerNo.PadRight(20, " ")
                End If

            Else

                If IsNumeric(sCustomerNo) Then
                    sCustomerNo = sCustomerNo.Trim.PadLeft(12, "0")
                End If


            End If

            Return sCustomerNo
        End If
    End Function

    ''' <summary>
    ''' This determines if the period for a given transaction date is closed
    ''' </summary>
    ''' <param name="dDate">Transaction Date</param>
    ''' <param name="ePeriodJournalKey">This is the Journal code in Settings that we need in the <code>Where</code> clause</param>
    ''' <param name="bUseIMCtlCurrentPeriod">Use the inventory control current period</param>
    ''' <param name="bRtnIsPeriodClosed">Returns whether the period is closed</param>
    ''' <param name="sRtnErrMsg">Return error messages</param>
    ''' <returns>0 if successful; otherwise, an error status</returns>
    Public Function IsPeriodClosed(ByVal dDate As Date,
                                   ByVal ePeriodJournalKey As TrxEnums.PeriodJournalKey,
                                   ByVal bUseIMCtlCurrentPeriod As Boolean,
                                   ByRef bRtnIsPeriodClosed As Boolean,
                                   ByRef sRtnErrMsg As String) As Integer
        Dim _
            nStatus As Integer = TrxEnums.ReturnCode.Successful


        Try

            ' The flag is cleared before dispatching, so it reads as open if an exception stops
            ' the check. VersionES uses IsESPeriodClosed, which ignores bUseIMCtlCurrentPeriod.
            ' Other versions use IsProgressionPeriodClosed. The chosen method's status is returned
            ' directly, and the Catch covers failures such as Connection not having been called.
            bRtnIsPeriodClosed = False

            If c_oConnectionInfo.MacolaVersion = TrxEnums.MacolaVersion.VersionES Then
                Return IsESPeriodClosed(dDate, ePeriodJournalKey, bRtnIsPeriodClosed, sRtnErrMsg)
            Else

                Return IsProgressionPeriodClosed(dDate, ePeriodJournalKey, bUseIMCtlCurrentPeriod, bRtnIsPeriodClosed, sRtnErrMsg)

            End If


        Catch ex As Exception
            sRtnErrMsg = "IsPeriodClosed: " & ex.Message
            nStatus = TrxEnums.ReturnCode.Failure
        End Try

        Return nStatus

    End Function

    Public Function IsProgressionPeriodClosed(ByVal dtTrxDate As Date,
                                              ByVal ePeriodJournalKey As TrxEnums.PeriodJournalKey,
                                              ByVal bUseIMCtlCurrentPeriod As Boolean,
                                              ByRef bRtnIsPeriodClosed As Boolean,
                                              ByRef sRtnErrMsg As String) As Integer
        Dim _
            nStatus As Integer = TrxEnums.ReturnCode.Successful,
            oRow As DataRow = Nothing,
            bFound As Boolean = False,
            oIMCtlPeriod As Object = Nothing,
            nPeriod As Integer = 0,
            nCurrentPeriod As Integer = 0,
            nStart As Integer = 0,
            nEnd As Integer = 0


        Try
            bRtnIsPeriodClosed = False

            'Get current Journal Period from SYPRDFIL_sql based upon the passed in ePeriodJournalKey and dtTrxDate
            Using oCmd As New SqlClient.SqlCommand
                ' The SQL works out which of the 13 periods in the journal's row contains the
                ' transaction date, with 0 meaning none. It returns that period together with
                ' every column of the row. True is passed to ReturnSingleRow unconditionally,
                ' whereas GetCompanyDecimalPositions asks SqlTransactionInUse first.
                oCmd.CommandText = GetProgressionPeriodInformationSQL()
                oCmd.Parameters.Add("@prd_key", SqlDbType.Char, 1).Value = TrxEnums.GetStringValue(ePeriodJournalKey)
                oCmd.Parameters.Add("@trxdate", SqlDbType.DateTime).Value = dtTrxDate
                nStatus = c_oConnectionInfo.SqlProcessor.ReturnSingleRow(oCmd, True, oRow, bFound, sRtnErrMsg)
                If nStatus <> TrxEnums.ReturnCode.Successful Then
                    sRtnErrMsg = "IsProgressionPeriodClosed: " & sRtnErrMsg
                    Return nStatus
                End If

                'If we did not find a row in SYPRDFIL_sql, then get out.
                If Not bFound Then
                    bRtnIsPeriodClosed = False
                    Return TrxEnums.ReturnCode.Successful
                End If

                ' current_prd from the journal row is the default current period. When
                ' bUseIMCtlCurrentPeriod is set, it is replaced below by curr_prd from the
                ' inventory control file, where NULL or no row gives 0.
                nCurrentPeriod = oRow("current_prd")
                nPeriod = oRow("Period")
            End Using

            If bUseIMCtlCurrentPeriod Then
                Using oCmd As New SqlClient.SqlCommand
                    'Get IMCTLFIL_Sql current Journal Period
                    oCmd.CommandText = ("select curr_prd from imctlfil_sql where im_ctl_key_1 = 1 ")
                    nStatus = c_oConnectionInfo.SqlProcessor.ReturnSingleValue(oCmd, True, oIMCtlPeriod, sRtnErrMsg)
                    If nStatus <> TrxEnums.ReturnCode.Successful Then
                        Return nStatus
                    End If

                    nCurrentPeriod = If(oIMCtlPeriod Is Nothing OrElse Information.IsDBNull(oIMCtlPeriod), 0, oIMCtlPeriod)
                End Using
            End If

            ' Only a date that falls in a period other than the current one is tested against that
            ' period's flag. Periods 1 to 9 read columns named wrnprv_glprd_fg_N, and periods 10
            ' to 13 read wrnprv_glprdfg_N. A flag of "P" in either case marks the period closed;
            ' NULL or any other value leaves it open. Example: current period 4, date in period 6,
            ' wrnprv_glprd_fg_6 = "p", result closed.
            If nPeriod <> 0 AndAlso Not nCurrentPeriod = nPeriod Then

                If nPeriod < 10 Then
                    bRtnIsPeriodClosed = CBool(If(Information.IsDBNull(oRow("wrnprv_glprd_fg_" & nPeriod.ToString)) OrElse Not oRow("wrnprv_glprd_fg_" & nPeriod.ToString).ToString().ToUpper() = "P", 0, 1))
                Else
                    bRtnIsPeriodClosed = CBool(If(Information.IsDBNull(oRow("wrnprv_glprdfg_" & nPeriod.ToString)) OrElse Not oRow("wrnprv_glprdfg_" & nPeriod.ToString).ToString().ToUpper() = "P", 0, 1))
                End If

            End If

            If Not bRtnIsPeriodClosed Then

                ' When warn_or_prev is "P", a date not yet ruled closed must also lie within the
                ' years of the current period. The first four characters of str_dt_N and end_dt_N
                ' are read as years, and a transaction year outside that range counts as closed. A
                ' NULL start becomes 9999, which makes every earlier year closed. A NULL end also
                ' becomes 9999, which removes the upper limit.
                If oRow("warn_or_prev").ToString.ToUpper = "P" Then

                    nStart = If(Information.IsDBNull(oRow("str_dt_" & nCurrentPeriod.ToString)), 9999, CInt(oRow("str_dt_" & nCurrentPeriod.ToString).ToString.Substring(0, 4)))
                    nEnd = If(Information.IsDBNull(oRow("end_dt_" & nCurrentPeriod.ToString)), 9999, CInt(oRow("end_dt_" & nCurrentPeriod.ToString).ToString.Substring(0, 4)))

                    bRtnIsPeriodClosed = Not (dtTrxDate.Year >= nStart AndAlso dtTrxDate.Year <= nEnd)
                End If

            End If

        Catch ex As Exception
            ' On an exception the status becomes Failure, and bRtnIsPeriodClosed keeps whatever
            ' had been set before the error.
            sRtnErrMsg = "IsProgressionPeriodClosed: " & ex.Message
            nStatus = TrxEnums.ReturnCode.Failure
        End Try


        Return nStatus

    End Function

    Public Function IsESPeriodClosed(ByVal dDate As Date,
                                     ByVal ePeriodJournalKey As TrxEnums.PeriodJournalKey,
                                     ByRef bRtnIsPeriodClosed As Boolean,
                                     ByRef sRtnErrMsg As String) As Integer
        Dim _
            nStatus As Integer = TrxEnums.ReturnCode.Successful,
            iObject As Object = Nothing

        Try

            bRtnIsPeriodClosed = False


            ' The query returns 1 only when a closing row exists for the fiscal year and period
            ' that contain the date and for the journal named in Settings. When there is no such
            ' row the scalar is Nothing, which means the period is open. False is passed as the
            ' transaction flag.
            Using oCmd As New SqlClient.SqlCommand
                oCmd.CommandText = IsESPeriodClosedSQL()
                oCmd.Parameters.Add("@journal", System.Data.SqlDbType.Char, 30).Value = TrxEnums.GetStringValue(ePeriodJournalKey)
                oCmd.Parameters.Add("@date", System.Data.SqlDbType.DateTime).Value = dDate

                nStatus = c_oConnectionInfo.SqlProcessor.ReturnSingleValue(oCmd, False, iObject, sRtnErrMsg)

                If nStatus <> TrxEnums.ReturnCode.Successful Then
                    sRtnErrMsg = "IsESPeriodClosedSQL: " & sRtnErrMsg
                    Return nStatus
                End If

                ' Any non-null scalar counts as closed; the returned value itself is not examined.
                bRtnIsPeriodClosed = IIf(iObject Is Nothing OrElse Information.IsDBNull(iObject), False, True)

            End Using

        Catch ex As Exception
            sRtnErrMsg = "IsESPeriodClosedSQL: " & ex.Message
            nStatus = TrxEnums.ReturnCode.Failure
        End Try

        Return nStatus

    End Function
    ''' <summary>
    ''' Serialize any object into XML.
    ''' </summary>
    ''' <param name="obj">Some Serializable Object</param>
    Public Shared Function Serialize(ByVal obj As Object) As System.IO.StringWriter
        ' Serializes with an XmlSerializer built for the runtime type of obj, so a derived
        ' instance writes its own public members. The StringWriter is returned as it is, and
        ' callers read the XML with ToString. XmlSerializer throws for types it cannot handle,
        ' such as types without a public parameterless constructor.
        Dim xs As New XmlSerializer(obj.GetType)
        Dim stringWriter As New System.IO.StringWriter
        xs.Serialize(stringWriter, obj)
        Return stringWriter
    End Function
    ''' <summary>
    ''' Desrialized XML to an object
    ''' </summary>
    ''' <typeparam name="T">Any Serializable object</typeparam>
    Public Shared Function Deserialize(Of T)(ByVal sXML As String) As T
        ' The XML must describe an instance of T. When the root element does not match,
        ' XmlSerializer throws InvalidOperationException before the cast is reached.
        Dim xs As New XmlSerializer(GetType(T))
        Return DirectCast(xs.Deserialize(New StringReader(sXML)), T)
    End Function

    Private Function IsESPeriodClosedSQL() As String
        Dim _
            sSql As String = ""

        ' Each Perdat subquery must return at most one row, so no more than one Perdat row may
        ' span the date. CONVERT style 111 renders the date as yyyy/mm/dd text without the time of
        ' day, and that text is compared with bgdatum and eddatum. The journal number is looked up
        ' in the eaccount group of Settings under the name bound to @Journal.
        sSql = "SELECT 1 "
        sSql += "FROM   Afgper "
        sSql += "WHERE  Afgper.bkjrcode = (SELECT Perdat.bkjrcode "
        sSql += "                          FROM   Perdat "
        sSql += "                          WHERE  Perdat.bgdatum <= CONVERT(VARCHAR(10), @date, 111) "
        sSql += "                                 AND Perdat.eddatum >= CONVERT(VARCHAR(10), @date, 111)) "
        sSql += "       AND Afgper.periode = (SELECT Perdat.per_fin "
        sSql += "                             FROM   Perdat "
        sSql += "                             WHERE  Perdat.bgdatum <= CONVERT(VARCHAR(10), @date, 111) "
        sSql += "                                    AND Perdat.eddatum >= CONVERT(VARCHAR(10), @date, 111)) "
        sSql += "       AND Afgper.dagbknr = (SELECT Settings.StringValue "
        sSql += "                             FROM   Settings "
        sSql += "                             WHERE  Settings.SettingGroup = 'eaccount' "
        sSql += "                                    AND Settings.SettingName = @Journal)  "

        Return sSql

    End Function

    Private Function GetProgressionPeriodInformationSQL() As String
        Dim _
            sSql As String = ""

        ' Each WHEN converts @trxdate with style 112 into a yyyymmdd integer and tests it against
        ' the start and end columns, which must hold values in the same form. The first matching
        ' period from 1 to 13 wins, and 0 means no period contains the date. The trailing *
        ' returns every column, which IsProgressionPeriodClosed reads by name.
        sSql = "select   "

        sSql += "    case when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_1 and end_dt_1 then 1 "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_2 and end_dt_2 then 2  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_3 and end_dt_3 then 3  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_4 and end_dt_4 then 4 "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_5 and end_dt_5 then 5  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_6 and end_dt_6 then 6  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_7 and end_dt_7 then 7  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_8 and end_dt_8 then 8  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_9 and end_dt_9 then 9  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_10 and end_dt_10 then 10  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_11 and end_dt_11 then 11  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_12 and end_dt_12 then 12  "
        sSql += "         when  cast(convert(varchar,@trxdate, 112) as int) between str_dt_13 and end_dt_13 then 13  "
        sSql += "    else 0 "
        sSql += "    end as period, * "
        sSql += "from    SYPRDFIL_SQL "
        sSql += "where   prd_key = @prd_key "

        Return sSql

    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Guards Dispose so that the license attachment is disposed at most once.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Managed cleanup runs only when disposing is True. The flag is set either way, so any later
    ''' call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                c_oLicenseAttachment.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This Code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object, since cleanup has already been
        ' done.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Loads the HANA provider by name and creates a connection object through reflection; it is
    ''' returned as Object and used late-bound. On a failure, iRtn becomes -1, the error text goes
    ''' to sRtnErr and Nothing is returned. On success iRtn is left untouched, so callers must
    ''' initialise it before the call. CreateInstance returns Nothing without throwing when the type
    ''' name is not found.
    ''' </summary>
    Public Function GetNewHANAConnection(ByRef iRtn As Int16, ByRef sRtnErr As String) As Object
        Try
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return oAssembly.CreateInstance("Sap.Data.Hana.HanaConnection", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern as GetNewHANAConnection, for a command object. Repeat calls to Assembly.Load
    ''' return the assembly already loaded into the process.
    ''' </summary>
    Public Function GetNewHANACommand(ByRef iRtn As Int16, ByRef sRtnErr As String) As Object
        Try
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return oAssembly.CreateInstance("Sap.Data.Hana.HanaCommand", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, for a data adapter.
    ''' </summary>
    Public Function GetNewHANADataAdapter(ByRef iRtn As Int16, ByRef sRtnErr As String) As Object
        Try
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return oAssembly.CreateInstance("Sap.Data.Hana.HanaDataAdapter", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, for a parameter. ConvertHANACommandObject calls this once for each parameter
    ''' occurrence it converts.
    ''' </summary>
    Public Function GetNewHANAParameter(ByRef iRtn As Int16, ByRef sRtnErr As String) As Object
        Try
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return oAssembly.CreateInstance("Sap.Data.Hana.HanaParameter", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern, for a data reader.
    ''' </summary>
    Public Function GetNewHANADataReader(ByRef iRtn As Int16, ByRef sRtnErr As String) As Object
        Try
            Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(c_oHANAConnAsmName)
            Return oAssembly.CreateInstance("Sap.Data.Hana.HanaDataReader", True)
        Catch ex As Exception
            iRtn = -1
            sRtnErr = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a string of iLength "Z" characters; a length of zero or less gives an empty string.
    ''' ConvertHANACommandObject uses it to mask a parameter name it has already recorded, so the
    ''' next search no longer matches it.
    ''' </summary>
    Public Function GetParameterPlaceHolder(ByVal iLength As Integer) As String
        Dim sPlaceHolder As String = ""

        For i As Integer = 0 To iLength - 1
            sPlaceHolder &= "Z"
        Next

        Return sPlaceHolder
    End Function

    ''' <summary>
    ''' Copies a SqlCommand into a HANA command, turning named parameters into positional "?"
    ''' markers. First every occurrence of every parameter name is recorded with its position in the
    ''' text. The records are then sorted by position, and each occurrence in the HANA text is
    ''' replaced, left to right, by "?" with a matching HANA parameter added in the same order, so a
    ''' name used twice yields two parameters. oHANACommand and its parameters are Object, so every
    ''' member access here is late-bound.
    ''' </summary>
    Public Sub ConvertHANACommandObject(ByVal oSQLCommand As SqlCommand, ByRef oHANACommand As Object)
        Dim oParam As SqlParameter
        Dim dtParams As New DataTable
        Dim oRow As DataRow
        Dim iIndex As Int16 = 0
        Dim oRows As DataRow()
        Dim iPos As Integer = 0
        Dim sCmdText As String = ""
        Dim iRtn As Integer = 0
        Dim sRtnErr As String = ""

        ' Holds one row per occurrence: the original name, the value, the position in the text and
        ' the SqlDbType as a number.
        dtParams.Columns.Add("Name")
        dtParams.Columns.Add("Value")
        dtParams.Columns.Add("Index", Type.GetType("System.Int16"))
        dtParams.Columns.Add("Type", Type.GetType("System.Int16"))

        oHANACommand.CommandText = oSQLCommand.CommandText
        sCmdText = oSQLCommand.CommandText

        Dim sBefore As String
        Dim oHANAParam As Object

        For Each oParam In oSQLCommand.Parameters
            iIndex = 1
            While iIndex <> 0
                ' The pattern is the escaped, upper-cased name followed by a word boundary, so @ID
                ' does not match inside @IDX. A failed match reports index 0, which ends the loop,
                ' so a name at the very start of the text is never recorded.
                iIndex = Regex.Match(sCmdText.ToUpper, Regex.Escape(oParam.ParameterName.ToUpper) & "\b").Index
                If iIndex = 0 Then
                    Exit While
                End If

                oRow = dtParams.NewRow
                oRow("Name") = oParam.ParameterName
                oRow("Value") = oParam.Value
                oRow("Index") = iIndex
                oRow("Type") = oParam.SqlDbType
                dtParams.Rows.Add(oRow)

                ' The recorded occurrence is overwritten with Z characters so that the next regex
                ' search moves on to the following occurrence instead of finding the same one
                ' again.
                sCmdText = sCmdText.Remove(iIndex, Len(oParam.ParameterName))
                sBefore = Mid(sCmdText, 1, iIndex)
                sCmdText = sBefore & GetParameterPlaceHolder(Len(oParam.ParameterName)) & Mid(sCmdText, iIndex, Len(sCmdText))
            End While
        Next

        ' Sorting by position puts the parameters in the order of the "?" markers created below,
        ' which HANA binds by position.
        oRows = dtParams.Select("", "Index asc")

        ' Clears any parameters already on the HANA command so that only the converted ones
        ' remain.
        oHANACommand.Parameters.Clear()

        For Each oRow In oRows
            ' The HANA text still holds the original names, and this finds the first remaining
            ' occurrence of this name. Mid keeps the iPos characters before it and resumes just
            ' after the name, so "WHERE a = @p" becomes "WHERE a = ?".
            iPos = oHANACommand.CommandText.ToString.ToUpper.IndexOf(oRow("Name").ToString.ToUpper)
            sCmdText = Mid(oHANACommand.CommandText, 1, iPos)
            oHANACommand.CommandText = sCmdText & "?" & Mid(oHANACommand.CommandText, iPos + Len(oRow("Name").ToString) + 1, Len(oHANACommand.CommandText))

            ' If the parameter cannot be created, oHANAParam is Nothing and the late-bound
            ' assignments below throw.
            oHANAParam = GetNewHANAParameter(iRtn, sRtnErr)

            ' Each SqlDbType is mapped to a numeric HanaDbType code. Types without a case get the
            ' same code as Char and VarChar.
            Select Case CType(CInt(oRow("Type").ToString), SqlDbType)
                Case SqlDbType.Char
                    oHANAParam.HanaDbType = 11
                Case SqlDbType.VarChar
                    oHANAParam.HanaDbType = 11
                Case SqlDbType.Int
                    oHANAParam.HanaDbType = 9
                Case SqlDbType.Float
                    oHANAParam.HanaDbType = 7
                Case SqlDbType.Bit
                    oHANAParam.HanaDbType = 4
                Case SqlDbType.Date
                    oHANAParam.HanaDbType = 6
                Case SqlDbType.DateTime
                    oHANAParam.HanaDbType = 13
                Case SqlDbType.DateTime2
                    oHANAParam.HanaDbType = 13
                Case SqlDbType.BigInt
                    oHANAParam.HanaDbType = 2
                Case SqlDbType.Decimal
                    oHANAParam.HanaDbType = 7
                Case SqlDbType.NChar
                    oHANAParam.HanaDbType = 11
                Case SqlDbType.NText
                    oHANAParam.HanaDbType = 17
                Case SqlDbType.Text
                    oHANAParam.HanaDbType = 17
                Case SqlDbType.NVarChar
                    oHANAParam.HanaDbType = 11
                Case SqlDbType.SmallDateTime
                    oHANAParam.HanaDbType = 13
                Case SqlDbType.SmallInt
                    oHANAParam.HanaDbType = 16
                Case SqlDbType.Time
                    oHANAParam.HanaDbType = 18
                Case SqlDbType.Timestamp
                    oHANAParam.HanaDbType = 19
                Case SqlDbType.TinyInt
                    oHANAParam.HanaDbType = 20
                Case Else
                    oHANAParam.HanaDbType = 11
            End Select

            ' The Value column was added without a data type, so it is a String column and holds
            ' the text form of the original parameter value.
            oHANAParam.Value = oRow("Value")
            oHANACommand.Parameters.Add(oHANAParam)
        Next
    End Sub


    ''' <summary>
    ''' Rewrites the first SELECT of a statement so that it returns at most NumberOfRecordsToReturn
    ''' rows. Four passes run in order: SELECT DISTINCT TOP, SELECT TOP, SELECT DISTINCT, then plain
    ''' SELECT, and bDone stops after the first one that applies. Each pass first checks that no
    ''' more general form appears earlier, because every longer keyword contains the shorter ones.
    ''' Rewritten keywords are inserted as SELECTXX markers and turned back into real keywords at
    ''' the end.
    ''' </summary>
    Private Class Top50TextParser
        ''' <summary>
        ''' Set only through the write-only property. If it is never set, it stays 0 and the rewrite
        ''' inserts TOP 0.
        ''' </summary>
        Private c_iNumberOfRecordsToReturn As Int32

        Public WriteOnly Property NumberOfRecordsToReturn() As Int32
            Set(value As Int32)
                c_iNumberOfRecordsToReturn = value
            End Set
        End Property

        ''' <summary>
        ''' Ignores the match and returns the plain-SELECT marker with the row count. It is
        ''' upper-cased so the final Replace, which compares case-sensitively by default, finds it.
        ''' </summary>
        Private Function ReplaceSelect1(ByVal m As Match) As String
            Dim sTmp As String = "SelectXXTop " & c_iNumberOfRecordsToReturn.ToString & " "
            sTmp = sTmp.ToUpper()
            Return sTmp
        End Function

        ''' <summary>
        ''' Same as ReplaceSelect1, for the SELECT DISTINCT marker.
        ''' </summary>
        Private Function ReplaceSelect2(ByVal m As Match) As String
            Dim sTmp As String = "SelectXXDistinct top " & c_iNumberOfRecordsToReturn.ToString & " "
            sTmp = sTmp.ToUpper()
            Return sTmp
        End Function

        Public Function ReturnParsedSqlForTopValues(ByVal sRawSql As String) As String
            ' Each pattern ends with a space, so longer words such as "SELECTED" do not match.
            ' Every search below ignores case.
            Dim DistinctTop As String = "Select Distinct top ".ToUpper()
            Dim Distinct As String = "Select Distinct ".ToUpper()
            Dim Top As String = "Select top ".ToUpper()
            Dim Normal As String = "Select ".ToUpper()

            Dim TopReplace As String = "SelectXXTop " & c_iNumberOfRecordsToReturn.ToString & " "
            TopReplace = TopReplace.ToUpper()

            Dim DistinctTopReplace As String = "SelectXXDistinct top " & c_iNumberOfRecordsToReturn.ToString & " "
            DistinctTopReplace = DistinctTopReplace.ToUpper()


            Dim DistinctTemp As String = ("SelectXXDistinct").ToUpper()
            Dim DistinctChange As String = ("Select Distinct").ToUpper()

            Dim TopTemp As String = ("SelectXXTop").ToUpper()
            Dim TopChange As String = ("Select Top").ToUpper()

            Dim bLooping As Boolean = True
            Dim iStart As Int16 = -1
            Dim iStart2 As Int16 = 10000
            Dim iStart3 As Int16 = 10000
            Dim iStart4 As Int16 = 10000


            Dim r As Regex
            Dim sTmp As String = ""
            Dim iLen As Int16 = 0

            Dim bDone As Boolean = False

            'Find "Distinct Top"
            While (bLooping = True) And (bDone = False)
                ' All four positions are taken from the same text. This pass rewrites only when
                ' "SELECT DISTINCT TOP " starts no later than the shorter forms it contains.
                iStart = sRawSql.IndexOf(DistinctTop, StringComparison.OrdinalIgnoreCase)
                iStart4 = sRawSql.IndexOf(Top, StringComparison.OrdinalIgnoreCase)
                iStart3 = sRawSql.IndexOf(Distinct, StringComparison.OrdinalIgnoreCase)
                iStart2 = sRawSql.IndexOf(Normal, StringComparison.OrdinalIgnoreCase)



                If (iStart4 >= 0) And (iStart4 < iStart) Then 'We did not find a proper match - As Distinct Top is included in Top, we need to check if Top comes first
                    Exit While
                End If

                If (iStart3 >= 0) And (iStart3 < iStart) Then 'We did not find a proper match - As Distinct Top is included in Distinct, we need to check if Distinct comes first
                    Exit While
                End If

                If (iStart2 >= 0) And (iStart2 < iStart) Then 'We did not find a proper match - As Distinct Top is included in Normal, we need to check if Normal comes first
                    Exit While
                End If

                If (iStart >= 0) Then
                    bLooping = True
                    ' Reads eight characters after the keyword and drops characters from the right
                    ' until the rest is numeric, so "10 a FRO" shrinks to "10 ", which IsNumeric
                    ' accepts. iLen then covers the keyword, the digits and one following
                    ' character. Example with 50 rows: "SELECT DISTINCT TOP 10 a FROM t" loses its
                    ' first 23 characters, gains "SELECTXXDISTINCT TOP 50 ", and ends as "SELECT
                    ' DISTINCT TOP 50 a FROM t".
                    sTmp = sRawSql.Substring(iStart + DistinctTop.Length, 8)

                    While (Not IsNumeric(sTmp)) And (sTmp.Length <> 0)
                        sTmp = sTmp.Substring(0, sTmp.Length - 1)
                    End While

                    If IsNumeric(sTmp) = True Then

                        iLen = DistinctTop.Length + 1 + sTmp.Trim.Length
                        sRawSql = sRawSql.Remove(iStart, iLen)
                        sRawSql = sRawSql.Insert(iStart, DistinctTopReplace)

                    End If

                    ' Set whether or not a number was found. If no number was found the text stays
                    ' as it was, and no later pass runs.
                    bDone = True


                Else
                    bLooping = False
                End If
            End While

            'Find Top
            bLooping = True
            While (bLooping = True) And (bDone = False)
                iStart = sRawSql.IndexOf(Top, StringComparison.OrdinalIgnoreCase)
                iStart3 = sRawSql.IndexOf(Distinct, StringComparison.OrdinalIgnoreCase)
                iStart2 = sRawSql.IndexOf(Normal, StringComparison.OrdinalIgnoreCase)



                If (iStart3 >= 0) And (iStart3 < iStart) Then 'We did not find a proper match
                    Exit While
                End If

                ' "SELECT " is a prefix of "SELECT TOP ", so it is found at or before the TOP
                ' position whenever TOP exists. Only a plain SELECT strictly earlier stops this
                ' pass.
                If (iStart2 < iStart) Then 'We did not find a proper match
                    Exit While
                End If


                If (iStart >= 0) Then
                    bLooping = True
                    ' Uses the same number scan as the DISTINCT TOP pass. With 50 rows, "SELECT
                    ' TOP 5 * FROM t" loses "SELECT TOP 5 ", gains "SELECTXXTOP 50 ", and ends as
                    ' "SELECT TOP 50 * FROM t".
                    sTmp = sRawSql.Substring(iStart + Top.Length, 8)

                    While (Not IsNumeric(sTmp)) And (sTmp.Length <> 0)
                        sTmp = sTmp.Substring(0, sTmp.Length - 1)
                    End While

                    If IsNumeric(sTmp) = True Then

                        iLen = Top.Length + 1 + sTmp.Trim.Length
                        sRawSql = sRawSql.Remove(iStart, iLen)
                        sRawSql = sRawSql.Insert(iStart, TopReplace)

                    End If

                    bDone = True

                Else
                    bLooping = False
                End If


            End While

            'Find "Select Distinct A B Where" && "Select Distinct * Where"
            bLooping = True
            While (bLooping = True) And (bDone = False)
                iStart = sRawSql.IndexOf(Distinct, StringComparison.OrdinalIgnoreCase)
                iStart2 = sRawSql.IndexOf(Normal, StringComparison.OrdinalIgnoreCase)

                If (iStart2 >= 0) And (iStart2 < iStart) Then 'We did not find a proper match
                    Exit While
                End If

                If (iStart >= 0) Then
                    bLooping = True
                    ' Only the first "SELECT DISTINCT " is replaced (count 1), ignoring case, so
                    ' later SELECTs such as subqueries stay unchanged. With 50 rows, "select
                    ' distinct a from t" becomes "SELECT DISTINCT TOP 50 a from t".
                    r = New Regex(Distinct, RegexOptions.IgnoreCase)
                    sRawSql = r.Replace(sRawSql, New MatchEvaluator(AddressOf ReplaceSelect2), 1)

                    bDone = True


                Else
                    bLooping = False
                End If
            End While


            'Find "Select A B Where" && "Select * Where"
            bLooping = True
            While (bLooping = True) And (bDone = False)
                iStart = sRawSql.IndexOf(Normal, StringComparison.OrdinalIgnoreCase)

                If (iStart >= 0) Then
                    bLooping = True
                    r = New Regex(Normal, RegexOptions.IgnoreCase)
                    ' Same first-match rewrite for a plain SELECT: with 50 rows, "select * from t"
                    ' becomes "SELECT TOP 50 * from t".
                    sRawSql = r.Replace(sRawSql, New MatchEvaluator(AddressOf ReplaceSelect1), 1)

                    bDone = True


                Else
                    bLooping = False
                End If
            End While

            ' The markers are swapped back into real keywords last. Text containing no "SELECT "
            ' at all passes through every stage and is returned unchanged.
            sRawSql = Replace(sRawSql, DistinctTemp, DistinctChange)
            sRawSql = Replace(sRawSql, TopTemp, TopChange)


            Return sRawSql

        End Function
    End Class

End Class
