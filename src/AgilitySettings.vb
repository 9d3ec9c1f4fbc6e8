' Stores named settings as rows of one "AgilitySettings" table, kept in AgilitySettings.xml under
' the folder that TrxCommon.GetFenbenexAppFolder reports for AgilityRoot. Each SaveValue overload
' loads the whole DataSet through GetSettingsTable, updates or appends one row, then rewrites the
' whole file with WriteXml, so every save is a full read-modify-write. Read hands the loaded table
' to callers. BuildAppSettingsDataTable supplies the column layout whenever the file is absent or
' lacks that table. Names are matched after trimming and upper-casing, so " theme" and "THEME "
' address the same row.
Imports System.IO
Imports Fenbenex.AllPrint

Public Class AgilitySettings
    ''' <summary>
    ''' These ValueType codes go into new rows only: 1 is string, 2 is integer and 5 is boolean. A
    ''' save that overwrites an existing row's value column leaves that row's ValueType as it was.
    ''' </summary>
    Private Const c_iVALUE_TYPE_STRING As Short = 1
    Private Const c_iVALUE_TYPE_INT As Short = 2
    Private Const c_iVALUE_TYPE_BOOLEAN As Short = 5
    ''' <summary>
    ''' The integer overload sets IntValue on the matching row or appends a row typed 2. The success
    ''' path has no Return, so the function yields the Integer default of 0, and -1 means the
    ''' settings could not be loaded.
    ''' </summary>
    Function SaveValue(ByVal p_sSettingName As String, _
                       ByVal iInteger As Integer, _
                       ByRef sRtnErrMsg As String) As Integer

        Dim rowList As DataRow
        Dim bFound As Boolean = False
        Dim ds As DataSet = Nothing
        Dim iReturn As Integer = 0

        iReturn = GetSettingsTable(bFound, ds, sRtnErrMsg)

        ' A blank folder makes GetSettingsTable return 0 with an empty DataSet, so the Contains
        ' test is what turns that case into -1 before any row work.
        If iReturn <> 0 OrElse Not ds.Tables.Contains("AgilitySettings") Then
            Return -1
        End If

        ' GetSettingsTable used bFound to say whether the file held the table, so it is cleared
        ' here to mean only that a row with this name exists.
        bFound = False

        For Each rowList In ds.Tables("AgilitySettings").Rows

            ' Example: a stored "AutoPrint " and a requested "autoprint" both become "AUTOPRINT",
            ' so the row is updated and no duplicate is added. Exit For stops at the first match
            ' if duplicates already exist.
            If rowList.Item("SettingName").ToString.Trim.ToUpper = p_sSettingName.Trim.ToUpper Then
                bFound = True

                rowList.Item("IntValue") = iInteger

                Exit For

            End If

        Next

        ' When the table came from BuildAppSettingsDataTable, the new row's other columns take
        ' that method's defaults, such as an empty StringValue and a DecimalValue of 0.
        If bFound = False Then

            rowList = ds.Tables("AgilitySettings").NewRow

            rowList.Item("SettingName") = p_sSettingName
            rowList.Item("ValueType") = c_iVALUE_TYPE_INT
            rowList.Item("IntValue") = iInteger

            ds.Tables("AgilitySettings").Rows.Add(rowList)

        End If


        Dim o As New TrxCommon
        Dim sFolder As String = ""
        Dim sXmlFileName As String = "AgilitySettings.xml"

        iReturn = o.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
        ' WriteXml writes every table in the DataSet, so any other tables read from the file are
        ' written back along with this one.
        ds.WriteXml(sFolder & "\" & sXmlFileName)

    End Function
    ''' <summary>
    ''' The boolean overload works like the integer one: it writes BooleanValue, types new rows as 5
    ''' and uses the same 0 or -1 result.
    ''' </summary>
    Function SaveValue(ByVal p_sSettingName As String, _
                       ByVal bBooleanValue As Boolean, _
                       ByRef sRtnErrMsg As String) As Integer

        Dim rowList As DataRow
        Dim bFound As Boolean = False
        Dim ds As DataSet = Nothing
        Dim iReturn As Integer = 0

        iReturn = GetSettingsTable(bFound, ds, sRtnErrMsg)

        If iReturn <> 0 OrElse Not ds.Tables.Contains("AgilitySettings") Then
            Return -1
        End If

        bFound = False

        For Each rowList In ds.Tables("AgilitySettings").Rows

            If rowList.Item("SettingName").ToString.Trim.ToUpper = p_sSettingName.Trim.ToUpper Then
                bFound = True

                rowList.Item("BooleanValue") = bBooleanValue

                Exit For

            End If

        Next

        If bFound = False Then

            rowList = ds.Tables("AgilitySettings").NewRow

            rowList.Item("SettingName") = p_sSettingName
            rowList.Item("ValueType") = c_iVALUE_TYPE_BOOLEAN
            rowList.Item("BooleanValue") = bBooleanValue

            ds.Tables("AgilitySettings").Rows.Add(rowList)

        End If


        Dim o As New TrxCommon
        Dim sFolder As String = ""
        Dim sXmlFileName As String = "AgilitySettings.xml"

        iReturn = o.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
        ds.WriteXml(sFolder & "\" & sXmlFileName)

    End Function


    ''' <summary>
    ''' The string overload runs inside Try, so any exception becomes -1, with sRtnErrMsg set to
    ''' "SaveValue:" plus the message plus "Error point:" and the last checkpoint reached.
    ''' </summary>
    Function SaveValue(ByVal p_sSettingName As String, _
                         ByVal sStringValue As String, _
                         ByRef sRtnErrMsg As String) As Integer


        Dim rowList As DataRow
        Dim bFound As Boolean = False
        Dim ds As DataSet = Nothing
        Dim iReturn As Integer = 0
        Dim dErrorPoint As Double = 0


        Try

            iReturn = GetSettingsTable(bFound, ds, sRtnErrMsg)

            dErrorPoint = 1.0


            If iReturn <> 0 Then
                Return -1
            End If

            ' This overload has no Contains test. With a blank folder the For Each over the
            ' missing table throws, and the message ends "Error point:2", because the Double 2.0
            ' formats as "2".
            dErrorPoint = 2.0

            bFound = False

            For Each rowList In ds.Tables("AgilitySettings").Rows

                dErrorPoint = 2.1

                If rowList.Item("SettingName").ToString.Trim.ToUpper = p_sSettingName.Trim.ToUpper Then
                    dErrorPoint = 2.2
                    bFound = True

                    rowList.Item("StringValue") = sStringValue

                    Exit For

                End If

            Next

            dErrorPoint = 3.0

            If bFound = False Then

                dErrorPoint = 3.1

                rowList = ds.Tables("AgilitySettings").NewRow

                dErrorPoint = 3.2

                rowList.Item("SettingName") = p_sSettingName

                dErrorPoint = 3.3

                rowList.Item("ValueType") = c_iVALUE_TYPE_STRING

                dErrorPoint = 3.4

                rowList.Item("StringValue") = sStringValue

                dErrorPoint = 3.5

                ds.Tables("AgilitySettings").Rows.Add(rowList)

                dErrorPoint = 3.6

            End If


            Dim o As New TrxCommon
            Dim sFolder As String = ""
            Dim sXmlFileName As String = "AgilitySettings.xml"

            dErrorPoint = 4.0

            iReturn = o.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
            ds.WriteXml(sFolder & "\" & sXmlFileName)

            dErrorPoint = 5.0

        Catch ex As Exception
            sRtnErrMsg = "SaveValue:" & ex.Message & " Error point:" & dErrorPoint.ToString
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Read passes through GetSettingsTable's result and found flag and returns the loaded table
    ''' itself. Each SaveValue reloads from the file, so a caller's edits to this table do not reach
    ''' disk through this class.
    ''' </summary>
    Function Read(ByRef bRtnFound As Boolean, _
                  ByRef dtRtnValues As DataTable,
                  ByRef sRtnErrMsg As String) As Integer

        Dim iReturn As Integer = 0
        Dim ds As DataSet = Nothing

        iReturn = GetSettingsTable(bRtnFound, ds, sRtnErrMsg)
        ' When the folder is blank, or the lookup failed before a table was added, the DataSet
        ' holds no such table and the name indexer returns Nothing.
        dtRtnValues = ds.Tables("AgilitySettings")

        Return iReturn

    End Function

    ''' <summary>
    ''' Always hands back a new DataSet. Returns -1 when the folder lookup returns -1 or the file cannot be read.
    ''' bRtnFound is True only when the file was read and held an AgilitySettings table.
    ''' </summary>
    Private Function GetSettingsTable(ByRef bRtnFound As Boolean, _
                                      ByRef dsRtnSettingsTable As DataSet,
                                      ByRef sRtnErrMsg As String) As Integer

        Dim sFolder As String = ""
        Dim iReturn As Integer = 0
        Dim o As New TrxCommon
        Dim dt As DataTable = Nothing

        dsRtnSettingsTable = New DataSet

        bRtnFound = False

        Try

            iReturn = o.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)

            If iReturn = -1 Then
                Return -1
            End If


            Dim sXmlFileName As String = "AgilitySettings.xml"

            ' A blank folder skips both loading and table creation. The DataSet stays empty and
            ' bRtnFound stays False, while the function still returns its default of 0.
            If sFolder.Trim <> "" Then
                If Not File.Exists(sFolder & "\" & sXmlFileName) Then
                    dt = BuildAppSettingsDataTable() 'will build the table and add it to the dataset
                    dsRtnSettingsTable.Tables.Add(dt)
                Else
                    ' Read in the data
                    dsRtnSettingsTable.ReadXml(sFolder & "\" & sXmlFileName)
                End If

                ' This test covers a file whose XML had no AgilitySettings element. When the file
                ' was absent, the table built above is already here, so bRtnFound also becomes
                ' True for a brand-new store.
                If Not dsRtnSettingsTable.Tables.Contains("AgilitySettings") Then
                    dt = BuildAppSettingsDataTable() 'will build the table and add it to the dataset
                    dsRtnSettingsTable.Tables.Add(dt)
                Else
                    bRtnFound = True
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "GetSettingsTable:" & ex.Message
            Return -1
        Finally
            o = Nothing

        End Try

    End Function

    ''' <summary>
    ''' The table name must stay "AgilitySettings", because every lookup and every Contains test
    ''' uses it. Column types can be set after Add because the table has no rows yet. DateValue has
    ''' no default, so new rows hold DBNull there.
    ''' </summary>
    Function BuildAppSettingsDataTable() As DataTable
        'SettingName:StringType
        'StringValue:StringType
        'IntValue:IntType
        'DecimalValue:DecimalType
        'DateValue:DateType

        Dim newColumn As DataColumn = New DataColumn
        Dim oNewTable As DataTable = New DataTable("AgilitySettings")
        Dim oCurTable As DataTable = oNewTable

        With oCurTable

            newColumn = .Columns.Add("SettingName")
            newColumn.DataType = System.Type.[GetType]("System.String")

            newColumn = .Columns.Add("ValueType")
            newColumn.DataType = System.Type.[GetType]("System.Int16")
            newColumn.DefaultValue = 0

            newColumn = .Columns.Add("StringValue")
            newColumn.DataType = System.Type.[GetType]("System.String")
            newColumn.DefaultValue = ""

            newColumn = .Columns.Add("IntValue")
            newColumn.DataType = System.Type.[GetType]("System.Int32")
            newColumn.DefaultValue = 0

            newColumn = .Columns.Add("DecimalValue")
            newColumn.DataType = System.Type.[GetType]("System.Double")
            newColumn.DefaultValue = 0

            newColumn = .Columns.Add("DateValue")
            newColumn.DataType = System.Type.[GetType]("System.DateTime")

            newColumn = .Columns.Add("BooleanValue")
            newColumn.DataType = System.Type.[GetType]("System.Boolean")
            newColumn.DefaultValue = -1

        End With

        oCurTable = Nothing

        Return oNewTable

    End Function

End Class

Public Class SettingsAudit

    Dim c_sOptionGroupName As String = Nothing
    Dim c_sOptionPageName As String = Nothing
    Dim c_sOptionScreenText As String = Nothing
    Dim c_sSettingGroup As String = Nothing
    Dim c_sSettingName As String = Nothing
    Dim c_iValueType As Integer = 0
    Dim c_sStringValue As String = Nothing
    Dim c_iIntValue As Integer = 0
    Dim c_dDecimalValue As Double = 0
    ''' <summary>
    ''' Fields start at Nothing, 0 or DateTime.MinValue, so MinValue in the date field marks a date
    ''' never assigned.
    ''' </summary>
    Dim c_dtDateValue As DateTime = DateTime.MinValue
    Dim c_iLongValue As Integer = 0
    Dim c_dDblValue As Double = 0
    Dim c_dUserName As String = Nothing

End Class
