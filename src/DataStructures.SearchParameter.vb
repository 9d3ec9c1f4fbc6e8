' Holds one named search value for COM clients, along with a nested SearchParameters list that
' starts empty and can be replaced. The name and value come only from the two-argument
' constructor; there is no parameterless constructor.
Partial Public Class DataStructures
    <ComClass(SearchParameter.ClassId, SearchParameter.InterfaceId, SearchParameter.EventsId)> _
    Public Class SearchParameter

        ''' <summary>
        ''' These three GUIDs give the class, its interface and its event interface their fixed COM
        ''' identities, and editing them gives the class a new identity.
        ''' </summary>
        Public Const ClassId As String = "a84620f5-191d-429c-a8a9-b1253aaf6545"
        Public Const InterfaceId As String = "f12ca642-3eab-4726-95f9-4dca680be905"
        Public Const EventsId As String = "7129c0c0-6a58-4711-9f87-04090fc899ca"

        Private c_sParameterName As String = ""
        Private c_oParameterValue As Object

        Private c_oSearchParameters As New SearchParameters

        Public Property SearchParameters() As SearchParameters
            Get
                Return c_oSearchParameters
            End Get
            Set(ByVal Value As SearchParameters)
                c_oSearchParameters = Value
            End Set
        End Property

        Public Sub New(ByVal ParameterName As String, ByVal ParameterValue As Object)
            c_sParameterName = ParameterName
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

        ''' <summary>
        ''' The property is typed String although the field is Object: the getter converts whatever
        ''' the constructor stored into a string, and the setter stores a string.
        ''' </summary>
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
