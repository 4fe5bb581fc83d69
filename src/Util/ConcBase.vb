' Wraps a KnowledgeNode subject with a density, a coefficient and a naive flag, and matches and
' ranks instances by that subject alone. Equals and CompareTo both delegate to the subject, so two
' entries with different coefficients still count as the same entry in collections and sort by
' subject order.
Namespace Util
    Public Class ConcBase
        Implements IComparable

        Private _Subject As KnowledgeNode
        ''' <summary>
        ''' Stored as Single but read and written through the Integer Density property, so only
        ''' whole values pass in or out; starts at 1.
        ''' </summary>
        Private _Density As Single = 1
        Private _Coefficient As Single = 0
        ''' <summary>
        ''' Starts True and is only changed through the Naive property setter.
        ''' </summary>
        Private _Naive As Boolean = True

        Public Sub New(ByVal sn As KnowledgeNode)
            _Subject = sn
        End Sub

        Public ReadOnly Property Subject() As KnowledgeNode
            Get
                Return _Subject
            End Get
        End Property

        Public Property Density() As Integer
            Get
                Return CInt(_Density)
            End Get
            Set(ByVal Value As Integer)
                _Density = Value
            End Set
        End Property

        Public Property Naive() As Boolean
            Get
                Return _Naive
            End Get
            Set(ByVal Value As Boolean)
                _Naive = Value
            End Set
        End Property
        ''' <summary>
        ''' The total degree of relation to the base concept.
        ''' </summary>
        Public Property Coefficient() As Single
            Get
                Return _Coefficient
            End Get
            Set(ByVal Value As Single)
                _Coefficient = Value
            End Set
        End Property

        ''' <summary>
        ''' Overrides Object.Equals, so collections compare by Subject too; a Nothing Subject throws
        ''' here.
        ''' </summary>
        Public Overrides Function Equals(ByVal Obj As Object) As Boolean
            If TypeOf (Obj) Is ConcBase Then
                Return Me._Subject.Equals(DirectCast(Obj, ConcBase)._Subject)
            Else
                Return False
            End If
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf (obj) Is ConcBase Then
                Return Me._Subject.CompareTo(DirectCast(obj, ConcBase)._Subject)
            Else
                ' An argument that is not a ConcBase, including Nothing, returns -1, so this
                ' instance sorts before it.
                Return -1
            End If
        End Function
    End Class
End Namespace
