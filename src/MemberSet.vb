' Keeps one MemberCollection per dimension of a tree, plus a MemberStack whose top member marks
' the current position. FindMember scans the collections in list order and returns the first hit.
' Read MaxDepth and MaxExtent only after Refresh, which refreshes every collection and then
' recomputes both. It takes them from the collection matching the current member's root dimension
' when the stack has one, and otherwise uses the maximum over all collections.
Imports System.Math
<Serializable()> _
Public NotInheritable Class MemberSet
    Inherits CollectionBase
    Public Sub New()
        ' Created here so RootMember is never Nothing; it starts empty, which leaves CurrentMember
        ' Nothing.
        _MemberStack = New MemberStack()
    End Sub
    Public Default Property Item(ByVal Index As Integer) As MemberCollection
        Get
            Return CType(List(Index), MemberCollection)
        End Get
        Set(ByVal Value As MemberCollection)
            List(Index) = Value
        End Set
    End Property
    Overloads Sub Add(ByRef value As MemberCollection)
        List.Add(value)
    End Sub
    Overloads Sub Insert(ByVal Index As Integer, ByRef Value As MemberCollection)
        List.Insert(Index, Value)
    End Sub
    Overloads Sub Remove(ByRef Value As MemberCollection)
        List.Remove(Value)
    End Sub
    Overloads Function Contains(ByRef Value As MemberCollection) As Boolean
        Return List.Contains(Value)
    End Function
    Overloads Function IndexOf(ByRef Value As MemberCollection) As Integer
        Return List.IndexOf(Value)
    End Function

    Private _MemberStack As MemberStack
    Friend ReadOnly Property RootMember() As MemberStack
        Get
            Return _MemberStack
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the set is empty or no collection holds the ID, since the loop exits
    ''' early only on a match and otherwise ends holding the last miss.
    ''' </summary>
    Friend Function FindMember(ByVal MemberID As Integer) As Member
        Dim objMember As Member
        Dim members As MemberCollection
        For Each members In List
            objMember = members.FindByID(MemberID)
            If Not objMember Is Nothing Then
                Exit For
            End If
        Next
        Return objMember
    End Function

    Private _MaxDepth As Integer
    Friend ReadOnly Property MaxDepth() As Integer
        Get
            Return _MaxDepth
        End Get
    End Property

    Private _MaxExtent As Integer
    Friend ReadOnly Property MaxExtent() As Integer
        Get
            Return _MaxExtent
        End Get
    End Property

    Friend Sub Refresh()
        Dim HasSet As Boolean = False
        _MaxDepth = 0
        _MaxExtent = 0
        Dim membercoll As MemberCollection
        Dim dim1 As Dimension
        ' dim1 stays Nothing on an empty stack, so only the plain maximum below applies.
        If Not RootMember.CurrentMember Is Nothing Then dim1 = RootMember.CurrentMember.GetRootMembers().Dimension
        For Each membercoll In List
            membercoll.Refresh()
            ' A match overrides whatever earlier collections set, and HasSet then blocks later
            ' ones: for depths 4, 2, 6 with the current dimension second the result is 2, but 6
            ' with an empty stack.
            If Not dim1 Is Nothing AndAlso membercoll.Dimension.ID = dim1.ID Then
                _MaxDepth = membercoll.MaxDepth
                _MaxExtent = membercoll.MaxExtent
                HasSet = True
            End If
            If membercoll.MaxDepth > _MaxDepth And Not HasSet Then
                _MaxDepth = membercoll.MaxDepth
            End If
            If membercoll.MaxExtent > _MaxExtent And Not HasSet Then
                _MaxExtent = membercoll.MaxExtent
            End If
        Next
    End Sub
End Class

''' <summary>
''' LIFO stack over a MemberCollection: the last element is the top, so Push appends and Pop removes
''' from the end.
''' </summary>
<Serializable()> _
Friend NotInheritable Class MemberStack
    Public Sub New()
        _Members = New MemberCollection()
    End Sub
    Private _Members As MemberCollection

    Public Sub Clear()
        _Members.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _Members.Count
        End Get
    End Property
    Public Sub Push(ByRef objMember As Member)
        _Members.Add(objMember)
    End Sub

    Public Function Pop() As Member
        ' An empty stack yields Nothing instead of an error.
        If _Members.Count > 0 Then
            Dim objMember As Member = _Members(_Members.Count - 1)
            _Members.RemoveAt(_Members.Count - 1)
            Return objMember
        End If
        Return Nothing
    End Function

    Public Function CurrentMember() As Member
        If _Members.Count = 0 Then
            Return Nothing
        Else
            Return _Members(_Members.Count - 1)
        End If
    End Function

    ''' <summary>
    ''' Returns the index of the first collection holding the current member, or ms.Count when none
    ''' does; the stack must not be empty while ms has entries, because CurrentMember().ID is read
    ''' on each pass.
    ''' </summary>
    Public Function GetMembersIndex(ByRef ms As MemberSet) As Integer
        Dim i As Integer
        For i = 0 To ms.Count - 1
            If ms(i).FindByID(CurrentMember().ID) IsNot Nothing Then
                Exit For
            End If
        Next
        Return i
    End Function
End Class
