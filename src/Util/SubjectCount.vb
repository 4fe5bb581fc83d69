' Wraps a KnowledgeNode with three Single tallies and a Naive flag that starts True; comparison
' and equality go to the wrapped node, so sorting or searching a list of these follows node order,
' not the counts.
Namespace Util
Public Class SubjectCount
    Implements IComparable
    Private _Subject As KnowledgeNode '主题名称
    Private _Relative As Single = 0      '词频－权值 -
    Private _Base As Single = 0      '出现的直接次数
    Private _Contributed As Single = 0  '将义素编码和自身的次数叠加
    Private _Naive As Boolean = True
    Public Sub New(ByVal sn As KnowledgeNode)
        _Subject = sn
    End Sub
    ''' <summary>
    ''' Leaves Subject Nothing; it must be set before CompareTo or Equals, which call into it.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Property Subject() As KnowledgeNode
        Get
            Return _Subject
        End Get
        Set(ByVal Value As KnowledgeNode)
            _Subject = Value
        End Set
    End Property
    Public Property Relative() As Single
        Get
            Return _Relative
        End Get
        Set(ByVal Value As Single)
            _Relative = Value
        End Set
    End Property
    Public Property Contributed() As Single
        Get
            Return _Contributed
        End Get
        Set(ByVal Value As Single)
            _Contributed = Value
        End Set
    End Property
    Public Property Base() As Single
        Get
            Return _Base
        End Get
        Set(ByVal Value As Single)
            _Base = Value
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
    Public Overloads Function Equals(ByVal Obj As Object) As Boolean
        ' True only for another SubjectCount whose node equals this one; the counts are ignored.
        If TypeOf Obj Is SubjectCount Then
            Return _Subject.Equals(CType(Obj, SubjectCount)._Subject)
        End If
        Return False
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' An argument of any other type returns -1.
        If TypeOf obj Is SubjectCount Then
            Return _Subject.CompareTo(CType(obj, SubjectCount)._Subject)
        End If
        Return -1
    End Function
End Class
End Namespace
