Namespace Util

    ''' <summary>
    ''' Equality and sort order depend only on Concept; AssocList never takes part.
    ''' </summary>
    Public Class AssocSubjects
        Implements IComparable

        Private _Concept As Connet.Concept
        ''' <summary>
        ''' Created with the instance, so AssocList is never Nothing and callers fill it through the
        ''' property.
        ''' </summary>
        Private _AssocList As ArrayList = New ArrayList()
        Public Sub New(ByVal Conc As Connet.Concept)
            _Concept = Conc
        End Sub

        ''' <summary>
        ''' The concept whose associated subjects this entry lists.
        ''' </summary>
        Public ReadOnly Property Concept() As Connet.Concept
            Get
                Return _Concept
            End Get
        End Property

        ''' <summary>
        ''' The subjects associated with the concept.
        ''' </summary>
        Public ReadOnly Property AssocList() As ArrayList
            Get
                Return _AssocList
            End Get
        End Property

        ''' <summary>
        ''' Overrides Object.Equals, so ArrayList.Contains, IndexOf and Remove compare by Concept.
        ''' </summary>
        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            If TypeOf (Obj) Is AssocSubjects Then
                Return _Concept.Equals(DirectCast(Obj, AssocSubjects)._Concept)
            Else
                Return False
            End If
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf (obj) Is AssocSubjects Then
                Return _Concept.CompareTo(DirectCast(obj, AssocSubjects)._Concept)
            Else
                ' Any other object, including Nothing, reports this entry as the smaller one.
                Return -1
            End If
        End Function

    End Class
End Namespace
