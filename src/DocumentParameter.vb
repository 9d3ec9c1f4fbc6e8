Partial Public Class DataStructures
    ''' <summary>
    ''' The three GUID constants below fix the COM identities of the class, its default interface
    ''' and its event interface, so changing any of them makes COM see a different type.
    ''' </summary>
    <ComClass(DocumentParameter.ClassId, DocumentParameter.InterfaceId, DocumentParameter.EventsId)> _
    Public Class DocumentParameter

        Public Const ClassId As String = "6bb52ac5-614d-4817-8389-89ba6dde0ec4"
        Public Const InterfaceId As String = "fea9996d-b510-41c8-82fe-4fcc31968fb3"
        Public Const EventsId As String = "6db5d7df-44b3-4853-a7de-41b39ac11143"

        Private c_sParameterName As String = ""
        ''' <summary>
        ''' Stored as an Object, but ParameterValue converts it to a String on read, and a Nothing
        ''' value reads as Nothing.
        ''' </summary>
        Private c_oParameterValue As Object

        ''' <summary>
        ''' Every parameter creates its own empty nested DocumentParameters list.
        ''' </summary>
        Private c_oDocumentParameters As New DocumentParameters

        Public Property DocumentParameters() As DocumentParameters
            Get
                Return c_oDocumentParameters
            End Get
            Set(ByVal Value As DocumentParameters)
                ' Assigning replaces the nested list created with the instance; Nothing is
                ' accepted, and the getter then returns Nothing.
                c_oDocumentParameters = Value
            End Set
        End Property

        Public Sub New(ByVal ParameterName As String, ByVal ParameterValue As Object)
            c_sParameterName = ParameterName
            ' The value is kept as the caller's Object with no conversion, so an Integer 5 stored
            ' here reads back through ParameterValue as the String "5", and a value with no String
            ' conversion fails only when it is read.
            c_oParameterValue = ParameterValue
        End Sub

        Public Property ParameterName() As String
            Get
                Return c_sParameterName
            End Get
            Set(ByVal Value As String)
                c_sParameterName = Value
            End Set
        End Property

        Public Property ParameterValue() As String
            Get
                Return c_oParameterValue
            End Get
            Set(ByVal Value As String)
                c_oParameterValue = Value
            End Set
        End Property
    End Class
End Class
