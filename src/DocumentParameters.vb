' Keeps DocumentParameter objects in insertion order and hands them out by zero-based position or
' through For Each. Both add overloads append the object and return it; the name/value overload
' builds it with DocumentParameter's two-argument constructor. Nothing stops two entries from
' having the same name.
Partial Public Class DataStructures
    <ComClass(DocumentParameters.ClassId, DocumentParameters.InterfaceId, DocumentParameters.EventsId)> _
    Public Class DocumentParameters
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Fixed COM identities for this collection's class, interface and events.
        ''' </summary>
        Public Const ClassId As String = "6e777747-32f0-416b-8bdd-d3cd1bc83b21"
        Public Const InterfaceId As String = "92405b7e-fff3-4f33-afc4-79d6db01fec6"
        Public Const EventsId As String = "aded1aba-d46c-4612-b614-3e12c3f057a9"

        Private m_Parameters As New ArrayList


        ''' <summary>
        ''' Walks the collection's own list, not a copy. Reset returns the position to -1 so the
        ''' next MoveNext starts at the first item, and MoveNext keeps returning False once the
        ''' position reaches Count.
        ''' </summary>
        Private Class DocEnumerator
            Implements IEnumerator

            Private m_Parameters As ArrayList
            Private m_Position As Integer = -1

            Public Sub New(ByVal Docs As ArrayList)
                m_Parameters = Docs
            End Sub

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

        Public Function add(ByVal oParameter As DocumentParameter) As DocumentParameter
            m_Parameters.Add(oParameter)
            Return oParameter
        End Function

        Public Function add(ByVal sParameterName As String, _
                            ByVal sParameterValue As Object) As DocumentParameter
            Dim oParameter As New DocumentParameter(sParameterName, sParameterValue)
            m_Parameters.Add(oParameter)
            Return oParameter
        End Function


        ''' <summary>
        ''' IndexKey is used as an ArrayList position, so a parameter cannot be found by its name,
        ''' and a position out of range throws.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As DocumentParameter
            Get
                Return DirectCast(m_Parameters.Item(IndexKey), DocumentParameter)
            End Get
        End Property

        ''' <summary>
        ''' Each call returns a fresh enumerator at position -1, so nested or repeated For Each
        ''' loops do not share a position.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DocEnumerator(m_Parameters)
        End Function


    End Class
End Class
