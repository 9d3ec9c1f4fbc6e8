' Groups enumeration types inside a COM-registered class that has no state and no behavior beyond
' a parameterless constructor, so COM clients can reach the enumerations through it.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
<ComClass("9518f1f8-c06b-4f25-ac56-4c0f4a35b3a6", "db752f2c-c085-4ab1-bff0-ba7caa479e23", "188568f0-bf9f-4b0f-95e1-088682800bd3")> _
Public Class ScrEnums

#Region "COM GUIDs"
    ''' <summary>
    ''' These constants hold the same three GUIDs that are given literally in the ComClass attribute
    ''' above.
    ''' </summary>
    Public Const ClassId As String = "9518f1f8-c06b-4f25-ac56-4c0f4a35b3a6"
    Public Const InterfaceId As String = "db752f2c-c085-4ab1-bff0-ba7caa479e23"
    Public Const EventsId As String = "188568f0-bf9f-4b0f-95e1-088682800bd3"
#End Region

    ''' <summary>
    ''' COM clients can only create a class that has a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Enumeration Region"

    Public Enum GridModeEnum
        None = 0
        Add = 1
        Change = 2
        Delete = 3
        Clearing = 4
        Leaving = 5
        Populating = 6
        ''' <summary>
        ''' Values skip from 6 to 10 and 20, so the members do not form a contiguous range.
        ''' </summary>
        ExecutingTrx = 10
        ItemValidated = 20
    End Enum

    Public Enum ResponseTypeEnum
        None = 0
        Question = 1
    End Enum

    Public Enum ValidationResultsEnum
        NoChange = 0
        Add = 1
        Change = 2
        Delete = 3
        MustBeSuccessful = 99 'post-processing variable
    End Enum

    Public Enum ModeEnum
        None = 0
        Add = 1
        Change = 2
        Delete = 3
        Clearing = 4
        Leaving = 5
        Populating = 6
        ExecutingTrx = 10
        ''' <summary>
        ''' This enum shares values 0 to 10 with GridModeEnum, but 20 is AddRepetitive here and
        ''' ItemValidated there.
        ''' </summary>
        AddRepetitive = 20
    End Enum

    Public Enum ActionEnum
        ''' <summary>
        ''' No member is zero, so a variable left at its default value of 0 matches no named member.
        ''' </summary>
        Prevent = 1
        Change = 2
        Validate = 3
        DefaultValue = 4
    End Enum

    Public Enum ControlTypesEnum
        None = 0
        TextBox = 1
        ComboBox = 2
        DateEdit = 3 '28May2010
        TextBoxSearch = 4 '23Aug2010
        NumberTextBox = 5 '25Aug2010
        CheckEdit = 6 '18Feb2013
    End Enum

    Public Enum QueryResultTypeEnum
        NotUsed = 0
        RecordFound = 1
        RecordNotFound = 2
    End Enum

    Public Enum RuleTypeEnum
        Screen = 1
        ''' <summary>
        ''' Database has no explicit value, so it takes 2, one more than Screen.
        ''' </summary>
        Database
    End Enum

#End Region

End Class
