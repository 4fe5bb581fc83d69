' Pairs a KnowledgeNode with a Double score so a list of candidates can be sorted by Evaluation,
' ascending under the default ArrayList.Sort.
Namespace Util
Public Class SubEval
    Implements IComparable
    Private _Subject As KnowledgeNode
    Private _Evaluation As Double
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Order depends only on Evaluation; any argument that isn't a SubEval returns -1.
        If TypeOf (obj) Is SubEval Then
            Return _Evaluation.CompareTo(CType(obj, SubEval)._Evaluation)
        Else
            Return -1
        End If
    End Function

    Public Overloads Function Equals(ByVal Obj As Object) As Boolean
        ' Compares against a KnowledgeNode, not another SubEval: passing a SubEval gives False.
        If TypeOf Obj Is KnowledgeNode Then
            Return _Subject.Equals(Obj)
        Else
            Return False
        End If
    End Function
    Public Sub New(ByVal sb As KnowledgeNode)
        _Subject = sb
    End Sub
    Public Property Evaluation() As Double
        Get
            Return _Evaluation
        End Get
        Set(ByVal Value As Double)
            _Evaluation = Value
        End Set
    End Property
    Public ReadOnly Property Subject() As KnowledgeNode
        Get
            Return _Subject
        End Get
    End Property
End Class
End Namespace
