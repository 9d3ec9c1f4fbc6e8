' Keeps SearchParameter objects in insertion order in a private ArrayList and exposes them to For
' Each through a private enumerator that walks that same list by position. Both add overloads
' append the parameter and return it, so the caller can set more properties on it. Parameters with
' the same name are both kept. Item reads an entry by its zero-based position.
Partial Public Class DataStructures
    <ComClass(SearchParameters.ClassId, SearchParameters.InterfaceId, SearchParameters.EventsId)> _
    Public Class SearchParameters
        Implements System.Collections.IEnumerable

        Public Const ClassId As String = "5ccd2f18-15a5-46c3-8343-22d486f2f5af"
        Public Const InterfaceId As String = "a610a7b2-e38b-4897-98ad-71aea6c3766a"
        Public Const EventsId As String = "e628abf9-860b-46b9-879d-7f733dd8a715"

        Private m_Parameters As New ArrayList


        ''' <summary>
        ''' The enumerator holds the collection's own list, not a copy. Items added during a loop
        ''' are visited too, because MoveNext checks Count again on every call.
        ''' </summary>
        Private Class SrchEnumerator
            Implements IEnumerator

            Private m_Parameters As ArrayList
            Private m_Position As Integer = -1

            Public Sub New(ByVal Docs As ArrayList)
                m_Parameters = Docs
            End Sub

            ''' <summary>
            ''' Reading Current before the first MoveNext, or after MoveNext has returned False,
            ''' indexes -1 or Count, and the ArrayList throws.
            ''' </summary>
            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return m_Parameters(m_Position)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                m_Position += 1
                If m_Position < m_Parameters.Count Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_Position = -1
            End Sub

        End Class

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Parameters.Count
            End Get
        End Property

        Public Function add(ByVal oParameter As SearchParameter) As SearchParameter
            m_Parameters.Add(oParameter)
            Return oParameter
        End Function

        Public Function add(ByVal sParameterName As String, _
                            ByVal sParameterValue As Object) As SearchParameter
            Dim oParameter As New SearchParameter(sParameterName, sParameterValue)
            m_Parameters.Add(oParameter)
            Return oParameter
        End Function


        ''' <summary>
        ''' The key is converted to an integer position for the ArrayList, so a parameter cannot be
        ''' looked up by name, and any index outside 0 to Count-1 throws.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As SearchParameter
            Get
                Return DirectCast(m_Parameters.Item(IndexKey), SearchParameter)
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SrchEnumerator(m_Parameters)
        End Function


    End Class
End Class
