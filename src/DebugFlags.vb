''' <summary>
''' Keeps a set of on/off debug switches in DebugOptions.ini under the root folder that TrxCommon
''' returns. The file holds lines "Name=1" or "Name=0" grouped under bracketed section headings. The
''' constructor reads the file once into an array, and every property getter searches that array.
''' Property setters only record pending values, which BuildDebugOptionFile merges with the file's
''' current lines when it rewrites the file. ReturnFileDataTable and SaveSettings(DataTable) carry
''' the file to and from a DataTable of GROUP and VALUE rows linked by generated IDs. Getters always
''' show the file as read at construction, and neither setters nor saves refresh them.
''' </summary>
Public Class DebugFlags


  ''' <summary>
  ''' Holds the four section headings filled in by the constructor. IsHeading matches lines against
  ''' them, and BuildDebugOptionFile writes the sections in this collection's order.
  ''' </summary>
  Private c_colSections As New Collection

  Private c_sFILE_NAME As String = "\DebugOptions.ini"

  ''' <summary>
  ''' Holds the file's lines as read at construction. It stays Nothing when the root folder or the
  ''' file is missing, and then every getter returns False.
  ''' </summary>
  Private c_sAllDebugValues() As String

  ''' <summary>
  ''' Each key keeps its trailing "=". IsTurnedOn and CheckIfTurnedOn match it with Contains against
  ''' uppercased lines, so "PRINTING=" is found in "Printing=1". BuildDebugOptionFile appends "1" or
  ''' "0" to the key to form a whole line.
  ''' </summary>
  Private Const c_sCOMPANY_LOAD As String = "CompanyLoad="
  Private Const c_sCONNECTION As String = "Connection="
  Private Const c_sPRINTING As String = "Printing="
  Private Const c_sPP4_CONFIRM_SHIP As String = "PP4ConfirmShip="
  Private Const c_sAGILITY_TRX_DESIGN As String = "TrxDesigner="
  Private Const c_sAGILITY_TRX_FORM As String = "TrxForm="


  Private Const c_sDISTR_CENTER_CHECK As String = "DistrCenter="

  Private Const c_sLAYOUT_BYPASS_SIZE_CHECK As String = "LayoutSizeBypass="

  Private Const c_sLAYOUT_MONITOR_SIZE As String = "LayoutSizeMonitor="

  ''' <summary>
  ''' Holds the pending values given through the property setters. Nothing means
  ''' BuildDebugOptionFile keeps whatever value the file already has for that key.
  ''' </summary>
  Private c_bNewValueCompanyLoad As Nullable(Of Boolean)
  Private c_bNewValueConnection As Nullable(Of Boolean)
  Private c_bNewValuePrinting As Nullable(Of Boolean)
  Private c_bNewValuePP4ConfirmShip As Nullable(Of Boolean)
  Private c_bNewValueTrxDesign As Nullable(Of Boolean)
  Private c_bNewValueTrxForm As Nullable(Of Boolean)
  Private c_bNewValueDcCheck As Nullable(Of Boolean)
  Private c_bNewValueLayoutSize As Nullable(Of Boolean)
  Private c_bLayoutSizeMonitor As Nullable(Of Boolean)

  ''' <summary>
  ''' The section order added here fixes the order in which BuildDebugOptionFile rewrites the file:
  ''' SYSTEM, PP4, AGILITY EXPLORER, AGILITY DESIGNER.
  ''' </summary>
  Public Sub New()

    c_colSections.Add("[SYSTEM]")
    c_colSections.Add("[PP4]")
    c_colSections.Add("[AGILITY EXPLORER]")
    c_colSections.Add("[AGILITY DESIGNER]")

    Dim bFileExists As Boolean = False
    Dim sErrorMsg As String = ""
    Dim iReturnCode As Integer

    ' The return code and error text are not checked. On any failure c_sAllDebugValues simply
    ' stays Nothing and all getters report False.
    iReturnCode = ReadEntireDebugFile(c_sAllDebugValues, bFileExists, sErrorMsg)

  End Sub

  ''' <summary>
  ''' Every debug property follows this pattern. Get searches the lines cached at construction and
  ''' returns a widened Boolean, so it is never Nothing. Set only stores a pending value for
  ''' BuildDebugOptionFile, so a later Get still returns the old value from the file.
  ''' </summary>
  Public Property DebugCompanyLoad() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sCOMPANY_LOAD)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueCompanyLoad = value
    End Set

  End Property

  Public Property DebugLayoutSizeBypass() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sLAYOUT_BYPASS_SIZE_CHECK)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueLayoutSize = value
    End Set

  End Property


  Public Property LayoutSizeMonitor() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sLAYOUT_MONITOR_SIZE)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bLayoutSizeMonitor = value
    End Set

  End Property

  Public Property DebugConnection() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sCONNECTION)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueConnection = value
    End Set

  End Property

  Public Property DebugPrinting() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sPRINTING)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValuePrinting = value
    End Set

  End Property

  Public Property DebugPP4ConfirmShip() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sPP4_CONFIRM_SHIP)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValuePP4ConfirmShip = value
    End Set

  End Property

  Public Property DebugAgilityTrxDesign() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sAGILITY_TRX_DESIGN)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueTrxDesign = value
    End Set

  End Property

  Public Property DebugAgilityTrxForm() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sAGILITY_TRX_FORM)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueTrxForm = value
    End Set

  End Property

  Public Property DebugDistributionCenterCheck() As Nullable(Of Boolean)

    Get
      Return IsTurnedOn(c_sDISTR_CENTER_CHECK)
    End Get

    Set(ByVal value As Nullable(Of Boolean))
      c_bNewValueDcCheck = value
    End Set

  End Property


  ''' <summary>
  ''' Returns -1 with a message when the root folder is missing or any step throws. It returns 0
  ''' with bRtnFileFound False and dtRtnDataTable untouched when there is no file. Otherwise it
  ''' reaches the end and returns the default 0.
  ''' </summary>
  Public Function ReturnFileDataTable(ByRef bRtnFileFound As Boolean, ByRef dtRtnDataTable As DataTable, ByRef sRtnErrMsg As String) As Integer

    Try

      bRtnFileFound = False
      Dim sFenbenexRootDir As String = ""
      Dim clsTrxCommon As New TrxCommon

      clsTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootDir, sRtnErrMsg)

      If sFenbenexRootDir.Trim = "" Then
        sRtnErrMsg = "ReturnFileDataTable:Fenbenex Root folder not found"
        Return -1
      End If

      If System.IO.File.Exists(sFenbenexRootDir & c_sFILE_NAME) Then
        bRtnFileFound = True
      Else
        Return 0
      End If

      ' Columns with no type given default to String. SettingValue is typed Boolean and SeqNo
      ' Int16, so SaveSettings can sort on SeqNo numerically.
      dtRtnDataTable = New DataTable

      ' Build the columns for the datatable
      dtRtnDataTable.Columns.Add("RecordID")
      dtRtnDataTable.Columns.Add("Name")
      dtRtnDataTable.Columns.Add("Type")

      Dim x As New DataColumn
      x = dtRtnDataTable.Columns.Add("SettingValue")
      x.DataType = System.Type.GetType("System.Boolean")

      dtRtnDataTable.Columns.Add("Parent")

      x = dtRtnDataTable.Columns.Add("SeqNo")
      x.DataType = System.Type.GetType("System.Int16")

      ' Read the debug options file
      Dim allFileLines() As String = System.IO.File.ReadAllLines(sFenbenexRootDir & c_sFILE_NAME)
      Dim sLine As String = ""

      Dim drNewTableRow As DataRow = Nothing
      Dim iSeqNo As Short = 0
      Dim sRecordID As String = ""

      For Each sLine In allFileLines
        ' Sequence numbers step by ten from 10, so the third line of the file gets SeqNo 30.
        ' SaveSettings writes rows back in this order.
        iSeqNo = iSeqNo + 10
        drNewTableRow = dtRtnDataTable.NewRow
        ' A heading line becomes a GROUP row. Its new GUID is remembered so each following value
        ' line can point its Parent at it.
        If IsHeading(sLine) Then
          drNewTableRow("Name") = sLine
          drNewTableRow("Type") = "GROUP"
          drNewTableRow("SettingValue") = False
          drNewTableRow("Parent") = ""
          drNewTableRow("SeqNo") = iSeqNo
          drNewTableRow("RecordID") = Guid.NewGuid.ToString
          sRecordID = drNewTableRow("RecordID").ToString
        Else
          ' The last two characters, "=0" or "=1", are cut off the name; for example
          ' "Connection=1" gives the name "Connection". A line shorter than two characters makes
          ' Substring throw, which lands in the Catch and returns -1.
          drNewTableRow("Name") = sLine.Substring(0, sLine.Length - 2)
          drNewTableRow("Type") = "VALUE"
          ' Only a final "1" counts as on; any other last character gives False.
          If sLine.Substring(sLine.Length - 1, 1) = "1" Then
            drNewTableRow("SettingValue") = True
          Else
            drNewTableRow("SettingValue") = False
          End If
          ' Value lines before the first heading get an empty Parent because sRecordID starts as
          ' "".
          drNewTableRow("Parent") = sRecordID
          drNewTableRow("SeqNo") = iSeqNo
          drNewTableRow("RecordID") = Guid.NewGuid.ToString
        End If
        dtRtnDataTable.Rows.Add(drNewTableRow)
      Next

    Catch ex As Exception
      sRtnErrMsg = "ReturnFileDataTable:" & ex.Message
      Return -1
    End Try


  End Function

  ''' <summary>
  ''' Rewrites the file entirely from the table's rows. It returns 0 for a Nothing table or on
  ''' success, and -1 with a message when the root folder is missing or an exception occurs.
  ''' </summary>
  Public Function SaveSettings(ByVal dtDataTable As DataTable, ByRef sRtnErrMsg As String) As Integer

    sRtnErrMsg = ""

    ' Dump the current contents of the debug options file
    Try

      If dtDataTable Is Nothing Then
        Return 0
      End If

      Dim sFenbenexRootDir As String = ""
      Dim clsTrxCommon As New TrxCommon

      clsTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootDir, sRtnErrMsg)

      If sFenbenexRootDir.Trim = "" Then
        sRtnErrMsg = "BuildDebugOptionFile:Fenbenex Root folder not found"
        Return -1
      End If

      Dim bFIleExistedPriorToDelete = False

      ' If the bad file exists, delete it so we can start from scratch.
      If System.IO.File.Exists(sFenbenexRootDir & c_sFILE_NAME) Then
        bFIleExistedPriorToDelete = True
        ' The old file is removed before writing, so the append-mode writer below starts from an
        ' empty file.
        System.IO.File.Delete(sFenbenexRootDir & c_sFILE_NAME)
      End If

      Dim sValue As String = ""
      Dim sName As String = ""
      Dim sSettingValue As String = ""
      Dim sType As String = ""
      Dim bSettingValue As Boolean = False

      ' Sorting on SeqNo with CurrentRows writes rows in their numbered order. Rows deleted in the
      ' table are left out.
      Dim dv As New DataView(dtDataTable, "", "SeqNo", DataViewRowState.CurrentRows)
      Dim drView As DataRowView


      Using sw2 As New System.IO.StreamWriter(sFenbenexRootDir & c_sFILE_NAME, True)

      Dim iValue As Short = 0

      For Each drView In dv

        sType = drView("Type")
        sName = drView("Name")

        ' A blank SettingValue is written as 0.
        If IsDBNull(drView("SettingValue")) Then
          bSettingValue = False
        Else
          bSettingValue = drView("SettingValue")
        End If

        ' This turns the flag into the digit written after "=". For example, a row with Name
        ' "Printing" and SettingValue True is written as "Printing=1", which is the line
        ' ReturnFileDataTable split it from.
        iValue = IIf(bSettingValue = True, 1, 0)

        ' The Type is compared trimmed and uppercased. Rows whose Type is neither GROUP nor VALUE
        ' are skipped without writing anything.
        Select Case sType.Trim.ToUpper
          Case "GROUP"
            sw2.WriteLine(sName)
          Case "VALUE"
            sw2.WriteLine(sName & "=" & iValue.ToString.Trim)
        End Select

      Next

      End Using

    Catch ex As Exception
      sRtnErrMsg = "SaveSettings:" & ex.Message
      Return -1
    End Try


  End Function


  ''' <summary>
  ''' Rewrites the file from the pending property values through BuildDebugOptionFile. It returns -1
  ''' when that call fails and otherwise the default 0, including when an exception is caught here.
  ''' </summary>
  Public Function SaveSettings(ByRef sRtnErrMsg As String) As Integer

    ' Dump the current contents of the debug options file
    Try

      Dim iReturnCode As Integer = BuildDebugOptionFile(sRtnErrMsg)

      If iReturnCode <> 0 Then
        Return -1
      End If

    Catch ex As Exception

    End Try

  End Function

  ''' <summary>
  ''' Matching is trimmed and case-insensitive, so "  [pp4] " counts as the PP4 heading.
  ''' </summary>
  Private Function IsHeading(ByVal sSettingName As String) As Boolean

    Dim sLine As String = ""

    IsHeading = False

    For Each sLine In c_colSections
      If sLine.Trim.ToUpper = sSettingName.Trim.ToUpper Then
        IsHeading = True
        Exit For
      End If
    Next

  End Function

  ''' <summary>
  ''' Returns True only if some cached line contains the key and ends in "1". Lines are trimmed and
  ''' uppercased first, so "printing=1 " matches "Printing=".
  ''' </summary>
  Private Function IsTurnedOn(ByVal sSettingName As String) As Boolean

    Dim bTurnedOn As Boolean = False

    ' If no file, then return false
    If c_sAllDebugValues Is Nothing Then
      ' Exit Function here returns the default False.
      Exit Function
    End If

    ' Read all lines of the file
    Dim sLine As String = ""

    For Each sLine In c_sAllDebugValues

      ' Trim everthing and convert to upper case for more reliable comaprison
      sLine = sLine.Trim.ToUpper

      If sLine.Contains(sSettingName.Trim.ToUpper) Then
        ' A matching line ending in "0" does not end the search. If the key appears twice, as
        ' "Printing=0" and then "Printing=1", the result is True.
        If sLine.Substring(sLine.Length - 1, 1) = "1" Then
          bTurnedOn = True
          Exit For
        End If
      End If

    Next

    Return bTurnedOn

  End Function

  ''' <summary>
  ''' Gives back through sNewSettingValue the full line to write for the key: the key plus "1" if
  ''' the given lines turn it on, otherwise the key plus "0". The key keeps the casing it was passed
  ''' with. The Integer result is never set, so it is always 0, and callers ignore it.
  ''' </summary>
  Private Function CheckIfTurnedOn(ByVal strFileContents() As String, ByVal sSettingName As String, ByRef sNewSettingValue As String) As Integer

    Dim sLine As String = ""

    ' Assume that we are going to turn it off
    sNewSettingValue = sSettingName & "0"

    ' If no file, then return false
    If strFileContents Is Nothing Then
      Exit Function
    End If

    ' Read all lines of the file
    For Each sLine In strFileContents

      ' Trim everthing and convert to upper case for more reliable comaprison
      sLine = sLine.Trim.ToUpper

      ' This uses the same search rule as IsTurnedOn: the first line that contains the key and
      ' ends in "1" wins.
      If sLine.Contains(sSettingName.Trim.ToUpper) Then
        If sLine.Substring(sLine.Length - 1, 1) = "1" Then
          sNewSettingValue = sSettingName & "1"
          Exit For
        End If
      End If

    Next


  End Function

  ''' <summary>
  ''' Returns -1 with a message if the root folder is missing or reading throws. If the file is
  ''' absent it returns 0 with bRtnExists False and leaves strFileContents as it was; otherwise it
  ''' fills strFileContents with every line of the file.
  ''' </summary>
  Private Function ReadEntireDebugFile(ByRef strFileContents() As String, _
                                       ByRef bRtnExists As Boolean, ByRef sRtnErrMsg As String) As Integer

    ' Dump the current contents of the debug options file
    Try

      bRtnExists = False

      Dim sFenbenexRootDir As String = ""
      Dim clsTrxCommon As New TrxCommon

      clsTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootDir, sRtnErrMsg)

      If sFenbenexRootDir.Trim = "" Then
        sRtnErrMsg = "BuildDebugFlagFile:Fenbenex Root folder not found"
        Return -1
      End If

      If System.IO.File.Exists(sFenbenexRootDir & c_sFILE_NAME) Then
        bRtnExists = True
      Else
        Exit Function
      End If

      strFileContents = System.IO.File.ReadAllLines(sFenbenexRootDir & c_sFILE_NAME)

    Catch ex As Exception
      sRtnErrMsg = "DebugFlags:BuildDebugFlagFile:" & ex.Message
      Return -1
    End Try

  End Function

  ''' <summary>
  ''' Rebuilds the file with all four sections and exactly the nine known keys. For each key, a
  ''' pending setter value wins; otherwise the value in the current file is kept, and a key missing
  ''' from the file is written as 0. Lines for any other keys are dropped. It returns 0 on success
  ''' and -1 on failure.
  ''' </summary>
  Public Function BuildDebugOptionFile(ByRef sRtnErrMsg As String) As Integer

    Dim allDebugLines() As String

    Try

      ' Get the fenbenex tree root
      Dim clsTrxCommon As New TrxCommon
      Dim sFenbenexRootDir As String = ""
      clsTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.FenbenexRoot, sFenbenexRootDir, sRtnErrMsg)

      If sFenbenexRootDir.Trim = "" Then
        sRtnErrMsg = "BuildDebugOptionFile:Fenbenex Root folder not found"
        Return -1
      End If

      Dim iReturnCode As Integer

      Dim bFileExists As Boolean = False

      ' allDebugLines stays Nothing when there is no file. CheckIfTurnedOn then produces "=0"
      ' lines for every key.
      iReturnCode = ReadEntireDebugFile(allDebugLines, bFileExists, sRtnErrMsg)

      If iReturnCode <> 0 Then
        sRtnErrMsg = "BuildDebugOptionFile:Fenbenex Root folder not found"
        Return -1
      End If

      ' If the bad file exists, delete it so we can start from scratch.
      If bFileExists = True Then
        ' The old contents are already held in allDebugLines, so deleting the file here loses no
        ' values that are carried over.
        System.IO.File.Delete(sFenbenexRootDir & c_sFILE_NAME)
      End If

      Dim sw2 As New System.IO.StreamWriter(sFenbenexRootDir & c_sFILE_NAME, True)

      Dim sSection As String = ""
      Dim sNEW_SETTING_VALUE As String = ""

      ' Each heading is written before its keys. Within SYSTEM the order is Connection,
      ' CompanyLoad, Printing.
      For Each sSection In c_colSections

        sw2.WriteLine(sSection)

        Select Case sSection.Trim.ToUpper
          Case "[SYSTEM]"
            ' Connection
            CheckIfTurnedOn(allDebugLines, c_sCONNECTION, sNEW_SETTING_VALUE)
            If c_bNewValueConnection IsNot Nothing Then
              If c_bNewValueConnection = True Then
                sw2.WriteLine(c_sCONNECTION & "1")
              Else
                sw2.WriteLine(c_sCONNECTION & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

            'Company Load
            CheckIfTurnedOn(allDebugLines, c_sCOMPANY_LOAD, sNEW_SETTING_VALUE)
            If c_bNewValueCompanyLoad IsNot Nothing Then
              If c_bNewValueCompanyLoad = True Then
                sw2.WriteLine(c_sCOMPANY_LOAD & "1")
              Else
                sw2.WriteLine(c_sCOMPANY_LOAD & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

            'Printing
            CheckIfTurnedOn(allDebugLines, c_sPRINTING, sNEW_SETTING_VALUE)
            If c_bNewValuePrinting IsNot Nothing Then
              If c_bNewValuePrinting = True Then
                sw2.WriteLine(c_sPRINTING & "1")
              Else
                sw2.WriteLine(c_sPRINTING & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

          Case "[PP4]"

            ' PP4 Confirm Ship
            CheckIfTurnedOn(allDebugLines, c_sPP4_CONFIRM_SHIP, sNEW_SETTING_VALUE)
            If c_bNewValuePP4ConfirmShip IsNot Nothing Then
              If c_bNewValuePP4ConfirmShip = True Then
                sw2.WriteLine(c_sPP4_CONFIRM_SHIP & "1")
              Else
                sw2.WriteLine(c_sPP4_CONFIRM_SHIP & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

            'Distribution Center
            CheckIfTurnedOn(allDebugLines, c_sDISTR_CENTER_CHECK, sNEW_SETTING_VALUE)
            If c_bNewValueDcCheck IsNot Nothing Then
              If c_bNewValueDcCheck = True Then
                sw2.WriteLine(c_sDISTR_CENTER_CHECK & "1")
              Else
                sw2.WriteLine(c_sDISTR_CENTER_CHECK & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

          Case "[AGILITY EXPLORER]"

            CheckIfTurnedOn(allDebugLines, c_sAGILITY_TRX_FORM, sNEW_SETTING_VALUE)
            If c_bNewValueTrxForm IsNot Nothing Then
              If c_bNewValueTrxForm = True Then
                sw2.WriteLine(c_sAGILITY_TRX_FORM & "1")
              Else
                sw2.WriteLine(c_sAGILITY_TRX_FORM & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

            CheckIfTurnedOn(allDebugLines, c_sLAYOUT_BYPASS_SIZE_CHECK, sNEW_SETTING_VALUE)
            If c_bNewValueLayoutSize IsNot Nothing Then
              If c_bNewValueLayoutSize = True Then
                sw2.WriteLine(c_sLAYOUT_BYPASS_SIZE_CHECK & "1")
              Else
                sw2.WriteLine(c_sLAYOUT_BYPASS_SIZE_CHECK & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

            CheckIfTurnedOn(allDebugLines, c_sLAYOUT_MONITOR_SIZE, sNEW_SETTING_VALUE)
            If c_bLayoutSizeMonitor IsNot Nothing Then
              If c_bLayoutSizeMonitor = True Then
                sw2.WriteLine(c_sLAYOUT_MONITOR_SIZE & "1")
              Else
                sw2.WriteLine(c_sLAYOUT_MONITOR_SIZE & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

          Case "[AGILITY DESIGNER]"

            CheckIfTurnedOn(allDebugLines, c_sAGILITY_TRX_DESIGN, sNEW_SETTING_VALUE)
            If c_bNewValueTrxDesign IsNot Nothing Then
              If c_bNewValueTrxDesign = True Then
                sw2.WriteLine(c_sAGILITY_TRX_DESIGN & "1")
              Else
                sw2.WriteLine(c_sAGILITY_TRX_DESIGN & "0")
              End If
            Else
              sw2.WriteLine(sNEW_SETTING_VALUE)
            End If

        End Select

      Next

      ' Closing flushes the buffered lines to disk. This step is reached only when no exception
      ' occurs in the loop.
      sw2.Close()

    Catch ex As Exception
      sRtnErrMsg = "DebugFlags:BuildDebugOptionFile:" & ex.Message
      Return -1
    End Try

  End Function


End Class
