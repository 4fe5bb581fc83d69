Imports Connet
Namespace Util
Public Module MainModel
    Public MainServer As Server
    Public MainDomain As Domain
    Public Subject As KnowledgeTree
    Public Tree As ArrayList
    ''' <summary>
    ''' Buckets of AssocSubjects lists, indexed by GetSubjectLocation of a concept's name. A slot
    ''' that is Nothing has no subjects, and GetSubject returns Nothing for it.
    ''' </summary>
    Public SubjectSet(3756) As ArrayList
    Public EvalSet As New ArrayList
    '获得载入主题的位置
    Public Function GetSubjectLocation(ByVal Str As String) As Integer
        Dim i0, i1 As Integer
        ' Asc gives the first character's code, which is split into a high byte and a low byte.
        ' For example, &HB0A1 gives (&HB0 - &HB0) * 94 + &HA1 - &HA0 = 1. An empty Str makes Asc
        ' throw.
        Dim k As Integer = Asc(Str)
        i0 = k And &HFF00
        i0 >>= 8
        i1 = k And &HFF
        k = (i0 - &HB0) * 94 + i1 - &HA0
        ' Every out-of-range value shares bucket 0, so lookups there rely on the Equals scan.
        If k < 0 Or k > 3755 Then
            k = 0
        End If
        Return k
    End Function
    '获取与之相关联的主题
    Public Function GetSubject(ByVal cn As Concept) As AssocSubjects
        ' The first entry whose Concept Equals cn is returned.
        Dim subList As ArrayList = SubjectSet(GetSubjectLocation(cn.ConcName))
        If subList Is Nothing Then
            Return Nothing
        End If
        ' Linear scan within the bucket of the concept's name.
        For Each assoc As AssocSubjects In subList
            If assoc.Concept.Equals(cn) Then
                Return assoc
            End If
        Next
        Return Nothing
    End Function
End Module
End Namespace
