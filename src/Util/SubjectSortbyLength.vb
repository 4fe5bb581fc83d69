Imports System.Collections
Namespace Util
Public Class SubjectSortbyLength
    Implements System.Collections.IComparer
    '按路径从长到短排序
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim a As KnowledgeNode = x
        Dim b As KnowledgeNode = y
        ' The operands are reversed, so a larger SemLen sorts first: SemLen 5 comes before 3. An
        ' object that is not a KnowledgeNode fails at the cast.
        Return b.SemLen.CompareTo(a.SemLen)
    End Function
End Class
End Namespace
