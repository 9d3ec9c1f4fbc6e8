' Keeps a list of company servers in Startup.XML, in the folder GetCommonAppFolder returns for
' AgilityRoot, as a CompanyServers table with Server, LastUsed and Color columns. Each method
' reads the whole file into a DataSet, edits rows in memory and writes the whole file back, while
' the two read methods hand back a DataView sorted newest LastUsed first when that column exists.
' Adding a server writes the file without its schema, but the update and remove methods write it
' with one, so column types depend on which call wrote last. The readers therefore turn a text
' LastUsed into dates before sorting. Every public method returns 0 on success, by reaching End
' Function, and -1 on failure.
Imports DevExpress.XtraEditors

Imports System.IO

Imports Fenbenex.AllSystem.TrxEnums

Public Class StartupXml

    ''' <summary>
    ''' Appends sNewServer, trimmed, as a new row whose LastUsed is a fixed early date, so under
    ''' LastUsed DESC it sorts below servers stamped by UpdateStartupXMLDateLastUsed. No check is
    ''' made for a server already listed, so a second call adds a second row.
    ''' </summary>
    Public Function AddNewServerToStartupXML(ByVal sNewServer As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRetCode As Integer = 0
            Dim sFolder As String = ""

            Dim oCommon As New TrxCommon
            ' A nonzero result ends the call with -1; sRtnErrMsg is handed to that call and is not
            ' set by this method on that path.
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oDataSet As New DataSet
            Dim oSnapShotList As New Collection

            ' When the file is missing, it is started with an empty CompanyServers table.
            If IO.File.Exists(sFolder & "\Startup.XML") Then
                'Import existing file
                oDataSet.ReadXml(sFolder & "\Startup.XML")
            Else
                ' The new table gets only Server here; LastUsed is added just below, as for a file
                ' that lacks it.
                oDataSet.Tables.Add("CompanyServers").Columns.Add("Server")
            End If
            ' A file with no CompanyServers table makes Tables(...) return Nothing, so this line
            ' throws and the Catch returns -1.
            If oDataSet.Tables("CompanyServers").Columns.Contains("LastUsed") = False Then
                oDataSet.Tables("CompanyServers").Columns.Add("LastUsed", Type.GetType("System.String"))
            End If
            If oDataSet.Tables("CompanyServers").Columns.Contains("LastUsed") = False Then
                oDataSet.Tables("CompanyServers").Columns.Add("LastUsed")
            End If
            Dim oNewCompanyServersRow As DataRow = Nothing
            oNewCompanyServersRow = oDataSet.Tables("CompanyServers").NewRow
            oNewCompanyServersRow("Server") = sNewServer.Trim
            ' When LastUsed is a String column, the date is stored as its text form.
            oNewCompanyServersRow("LastUsed") = #1/1/1753#
            oDataSet.Tables("CompanyServers").Rows.Add(oNewCompanyServersRow)
            oDataSet.Tables("CompanyServers").AcceptChanges()

            ' WriteXml without a mode writes no schema, so on the next read every column, Color
            ' and LastUsed included, is inferred as text.
            oDataSet.WriteXml(sFolder & "\Startup.XML")


        Catch ex As Exception
            sRtnErrMsg = "Failed updating Startup.XML:" & ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Sets Color to iColorValue on every row whose Server matches sServer, ignoring case and
    ''' surrounding spaces, so " srv1 " matches "SRV1". A missing file or an unlisted server writes
    ''' nothing and still returns 0.
    ''' </summary>
    Public Function UpdateStartupXMLColor(ByVal sServer As String, ByVal iColorValue As Integer, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRetCode As Integer = 0
            Dim sFolder As String = ""

            Dim oCommon As New TrxCommon
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oDataSet As New DataSet
            Dim mNewCol_InList As DevExpress.XtraEditors.Controls.ImageComboBoxItem = Nothing
            Dim oSnapShotList As New Collection

            If IO.File.Exists(sFolder & "\Startup.XML") Then
                'Import existing file
                oDataSet.ReadXml(sFolder & "\Startup.XML")
                ' Color is added as Int32 only when absent; a Color already present in a file
                ' written without schema is read as text, so the value is then stored as its
                ' digits, 255 as "255".
                If oDataSet.Tables("CompanyServers").Columns.Contains("Color") = False Then
                    Dim cNew_ColorColumn As System.Data.DataColumn = New System.Data.DataColumn
                    cNew_ColorColumn = oDataSet.Tables("CompanyServers").Columns.Add("Color", Type.GetType("System.Int32"))
                End If

                If oDataSet.Tables("CompanyServers").Columns.Contains("Color") = True Then
                    Dim rsooocRow As System.Data.DataRow = Nothing
                    For Each rsooocRow In oDataSet.Tables("CompanyServers").Rows
                        If rsooocRow("Server").ToString.Trim.ToUpper = sServer.Trim.ToUpper Then
                            rsooocRow("Color") = iColorValue
                            oDataSet.Tables("CompanyServers").AcceptChanges()
                            ' The file is rewritten once for each matching row. WriteSchema
                            ' keeps column types such as Int32 for Color in the file, so they
                            ' read back the same. The name is spelt as where it is read, as
                            ' file names are case-sensitive off Windows.
                            oDataSet.WriteXml(sFolder & "\Startup.XML", XmlWriteMode.WriteSchema)
                        End If
                    Next

                End If

            End If

        Catch ex As Exception
            sRtnErrMsg = "Failed updating company date last used:" & ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Stamps LastUsed with the current local time on each row matching sServer, compared as in
    ''' UpdateStartupXMLColor, and rewrites the file with its schema after each match. A missing
    ''' file or unmatched server returns 0 with no write.
    ''' </summary>
    Public Function UpdateStartupXMLDateLastUsed(ByVal sServer As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRetCode As Integer = 0
            Dim sFolder As String = ""

            Dim oCommon As New TrxCommon
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oDataSet As New DataSet
            Dim mNewCol_InList As DevExpress.XtraEditors.Controls.ImageComboBoxItem = Nothing
            Dim oSnapShotList As New Collection

            If IO.File.Exists(sFolder & "\Startup.XML") Then
                'Import existing file
                oDataSet.ReadXml(sFolder & "\Startup.XML")
                ' LastUsed added as String means Date.Now below is stored as text; the read
                ' methods convert it back to dates before sorting.
                If oDataSet.Tables("CompanyServers").Columns.Contains("LastUsed") = False Then
                    oDataSet.Tables("CompanyServers").Columns.Add("LastUsed", Type.GetType("System.String"))
                End If

                If oDataSet.Tables("CompanyServers").Columns.Contains("LastUsed") = True Then
                    Dim rsooocRow As System.Data.DataRow = Nothing
                    For Each rsooocRow In oDataSet.Tables("CompanyServers").Rows
                        If rsooocRow("Server").ToString.Trim.ToUpper = sServer.Trim.ToUpper Then
                            rsooocRow("LastUsed") = Date.Now
                            oDataSet.Tables("CompanyServers").AcceptChanges()
                            oDataSet.WriteXml(sFolder & "\Startup.XML", XmlWriteMode.WriteSchema)
                        End If
                    Next

                End If

            End If

        Catch ex As Exception
            sRtnErrMsg = "Failed updating company date last used:" & ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Removes only the first row whose Server matches sServerName, ignoring case and surrounding
    ''' spaces; any later duplicates stay. A missing file or no match returns 0 with no write.
    ''' </summary>
    Public Function RemoveServerFromStartupXML(ByVal sServerName As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRetCode As Integer = 0
            Dim sFolder As String = ""

            Dim oCommon As New TrxCommon
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oDataSet As New DataSet
            Dim mNewCol_InList As DevExpress.XtraEditors.Controls.ImageComboBoxItem = Nothing
            Dim oSnapShotList As New Collection

            If IO.File.Exists(sFolder & "\Startup.XML") Then
                'Import existing file
                oDataSet.ReadXml(sFolder & "\Startup.XML")

                Dim oCompanyServerRow As System.Data.DataRow = Nothing
                For Each oCompanyServerRow In oDataSet.Tables("CompanyServers").Rows
                    If oCompanyServerRow("Server").ToString.Trim.ToUpper = sServerName.Trim.ToUpper Then
                        ' Delete followed by AcceptChanges takes the row out of Rows while For
                        ' Each is on it. Exit For ends the loop before the enumerator moves on,
                        ' which would otherwise throw because the collection changed.
                        oCompanyServerRow.Delete()
                        oDataSet.Tables("CompanyServers").AcceptChanges()
                        oDataSet.WriteXml(sFolder & "\Startup.XML", XmlWriteMode.WriteSchema)
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            sRtnErrMsg = "Failed removing server from startup.xml:" & ex.Message
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' A file written without its schema gives LastUsed back as text, which sorts by its characters:
    ''' the copy returned then holds it as a date. A LastUsed that is already a date keeps its table.
    ''' </summary>
    Private Function WithDatedLastUsed(ByVal oTable As DataTable) As DataTable
        If oTable.Columns("LastUsed").DataType IsNot GetType(String) Then Return oTable
        ' Clone copies the columns but no rows, and a column's DataType can change only while its
        ' table holds no data, so the copy is retyped before loading.
        Dim oDatedTable As DataTable = oTable.Clone
        oDatedTable.Columns("LastUsed").DataType = GetType(Date)
        ' Load reads every row of the original through a reader and converts each LastUsed text to
        ' a Date on the way in; the original table is left as read.
        oDatedTable.Load(oTable.CreateDataReader)
        Return oDatedTable
    End Function
    ''' <summary>
    ''' Returns in dvRtnServers a view of the CompanyServers rows. With rows and a LastUsed column
    ''' it is a view over a dated copy sorted LastUsed DESC, so the most recently used server comes
    ''' first. Otherwise it is the table's unsorted DefaultView, which for an empty table has no
    ''' rows but still returns 0. A missing file, table or Server column gives -1 with a message
    ''' naming it, and on every -1 path dvRtnServers keeps what the caller passed.
    ''' </summary>
    Public Function ReadStartupXMLForServers(ByRef dvRtnServers As DataView, ByRef sRtnErrMsg As String) As Integer
        Dim sAgilityRootAppDataFolder As String = ""
        Dim iRetCode As Integer = 0
        Dim sOSUser As String = ""
        Dim sStartupNotFoundMsg As String = vbCrLf & "The company list can not be presented." & vbCrLf & "Make sure your Fenbenex Client Updater is up to date."

        Try

            Dim oCommon As New TrxCommon
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityRootAppDataFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oCompanyServerRow As System.Data.DataRow = Nothing
            Dim oDataSet As New DataSet
            Dim oCompanyServersDataTable As DataTable = Nothing

            If IO.File.Exists(sAgilityRootAppDataFolder & "\Startup.XML") Then
                oDataSet.ReadXml(sAgilityRootAppDataFolder & "\Startup.XML")
                If oDataSet.Tables.Contains("CompanyServers") Then
                    oCompanyServersDataTable = oDataSet.Tables("CompanyServers")
                    If oCompanyServersDataTable.Columns.Contains("Server") Then
                        If oCompanyServersDataTable.Rows.Count > 0 Then
                            If oCompanyServersDataTable.Columns.Contains("LastUsed") Then
                                dvRtnServers = oCompanyServersDataTable.DefaultView
                                ' The view is over a table in oDataSet, or its copy, which stays
                                ' reachable through the view after this method returns.
                                dvRtnServers = New DataView(WithDatedLastUsed(oCompanyServersDataTable), "", "LastUsed DESC", DataViewRowState.CurrentRows)
                            Else
                                dvRtnServers = oCompanyServersDataTable.DefaultView
                            End If
                        Else
                            dvRtnServers = oCompanyServersDataTable.DefaultView
                        End If
                    Else
                        sRtnErrMsg = "No entry for Server found in " & sAgilityRootAppDataFolder & "\Startup.XML" & sStartupNotFoundMsg
                        Return -1
                    End If
                Else
                    sRtnErrMsg = "Table CompanyServers was not found in " & sAgilityRootAppDataFolder & "\Startup.XML" & sStartupNotFoundMsg
                    Return -1
                End If
            Else
                sRtnErrMsg = "File " & sAgilityRootAppDataFolder & "\Startup.XML was not found." & sStartupNotFoundMsg
                Return -1
            End If

        Catch ex As Exception
            sRtnErrMsg = "GetDefaultServerNames:" & ex.Message & sStartupNotFoundMsg
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Repeats ReadStartupXMLForServers step for step: same file, checks, sort, messages and return
    ''' codes, so a change to one needs the same change here.
    ''' </summary>
    Public Function ReadStartupXMLForServersHana(ByRef dvRtnServers As DataView, ByRef sRtnErrMsg As String) As Integer
        Dim sAgilityRootAppDataFolder As String = ""
        Dim iRetCode As Integer = 0
        Dim sOSUser As String = ""
        Dim sStartupNotFoundMsg As String = vbCrLf & "The company list can not be presented." & vbCrLf & "Make sure your Fenbenex Client Updater is up to date."

        Try

            Dim oCommon As New TrxCommon
            iRetCode = oCommon.GetCommonAppFolder(TrxCommon.SettingsFolderType.AgilityRoot, sAgilityRootAppDataFolder, sRtnErrMsg)
            If Not iRetCode = 0 Then
                Return -1
            End If

            Dim oCompanyServerRow As System.Data.DataRow = Nothing
            Dim oDataSet As New DataSet
            Dim oCompanyServersDataTable As DataTable = Nothing

            If IO.File.Exists(sAgilityRootAppDataFolder & "\Startup.XML") Then
                oDataSet.ReadXml(sAgilityRootAppDataFolder & "\Startup.XML")
                If oDataSet.Tables.Contains("CompanyServers") Then
                    oCompanyServersDataTable = oDataSet.Tables("CompanyServers")
                    If oCompanyServersDataTable.Columns.Contains("Server") Then
                        If oCompanyServersDataTable.Rows.Count > 0 Then
                            If oCompanyServersDataTable.Columns.Contains("LastUsed") Then
                                dvRtnServers = oCompanyServersDataTable.DefaultView
                                dvRtnServers = New DataView(WithDatedLastUsed(oCompanyServersDataTable), "", "LastUsed DESC", DataViewRowState.CurrentRows)
                            Else
                                dvRtnServers = oCompanyServersDataTable.DefaultView
                            End If
                        Else
                            dvRtnServers = oCompanyServersDataTable.DefaultView
                        End If
                    Else
                        sRtnErrMsg = "No entry for Server found in " & sAgilityRootAppDataFolder & "\Startup.XML" & sStartupNotFoundMsg
                        Return -1
                    End If
                Else
                    sRtnErrMsg = "Table CompanyServers was not found in " & sAgilityRootAppDataFolder & "\Startup.XML" & sStartupNotFoundMsg
                    Return -1
                End If
            Else
                sRtnErrMsg = "File " & sAgilityRootAppDataFolder & "\Startup.XML was not found." & sStartupNotFoundMsg
                Return -1
            End If

        Catch ex As Exception
            sRtnErrMsg = "GetDefaultServerNames:" & ex.Message & sStartupNotFoundMsg
            Return -1
        End Try

    End Function
End Class
