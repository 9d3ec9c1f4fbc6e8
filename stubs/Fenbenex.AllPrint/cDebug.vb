' Stand-in for the maker's report engine Fenbenex.AllPrint: cDebug. DebugPrinting tells whether
' printing debug is on, read from the debug options file that the library's DebugFlags keeps:
' DebugOptions.ini in the Fenbenex folder under the user's application data, where a line
' containing "Printing=" and ending in "1" turns it on.
Imports System.IO

Namespace Fenbenex.AllPrint

    Public Class cDebug

        Public ReadOnly Property DebugPrinting As Boolean?
            Get
                Dim sFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Fenbenex", "DebugOptions.ini")
                If Not File.Exists(sFile) Then Return False
                For Each sLine As String In File.ReadAllLines(sFile)
                    sLine = sLine.Trim.ToUpper
                    If sLine.Contains("PRINTING=") AndAlso sLine.EndsWith("1") Then Return True
                Next
                Return False
            End Get
        End Property

    End Class

    ''' <summary>Imported by the library's PickPackEnums.vb, which uses none of its members.</summary>
    Public Class AllPrintSettingEnums
    End Class

End Namespace
