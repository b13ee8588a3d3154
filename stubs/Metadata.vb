' STAND-IN for ADOMD.NET's metadata objects (cube, dimension, hierarchy, level, member), read
' from the cube file. Only the members that src/ calls are here.
Imports System.Xml

''' <summary>
''' A cube: its dimensions (one hierarchy each), its measures and its fact rows, as the cube file
''' holds them.
''' </summary>
Public Class CubeDef

    Public ReadOnly Property Name As String
    Public ReadOnly Property Dimensions As New DimensionCollection
    Friend ReadOnly Measures As New List(Of MeasureDef)
    ''' <summary>Each fact: the leaf member of every hierarchy, in Dimensions' order, and one value per measure.</summary>
    Friend ReadOnly Facts As New List(Of FactRow)

    Private Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    Friend Shared Function Load(ByVal path As String) As CubeDef
        Dim doc As New XmlDocument
        doc.Load(path)
        Dim root As XmlElement = doc.DocumentElement
        Dim cube As New CubeDef(root.GetAttribute("Name"))
        For Each xd As XmlElement In root.SelectNodes("Dimension")
            cube.Dimensions.Add(New Dimension(xd))
        Next
        For Each xm As XmlElement In root.SelectNodes("Measure")
            cube.Measures.Add(New MeasureDef(xm))
        Next
        For Each xf As XmlElement In root.SelectNodes("Fact")
            Dim leaves As New List(Of Member)
            For Each d As Dimension In cube.Dimensions
                Dim h As Hierarchy = d.Hierarchies(0)
                Dim leaf As Member = h.Levels(h.Levels.Count - 1).GetMembers().Find(xf.GetAttribute(d.Name))
                If leaf Is Nothing Then Throw New FormatException("Fact names no leaf member of " & d.Name & ": " & xf.OuterXml)
                leaves.Add(leaf)
            Next
            Dim values As New List(Of Decimal)
            For Each v As String In xf.GetAttribute("Values").Split(";"c)
                values.Add(Decimal.Parse(v, Globalization.CultureInfo.InvariantCulture))
            Next
            cube.Facts.Add(New FactRow(leaves, values))
        Next
        Return cube
    End Function

End Class

Friend Class MeasureDef
    Public ReadOnly Name As String
    Public ReadOnly FormatString As String
    ''' <summary>Colours as integers (0x00BBGGRR), Nothing when the file gives none.</summary>
    Public ReadOnly ForeColor As Object
    Public ReadOnly BackColor As Object

    Public Sub New(ByVal x As XmlElement)
        Name = x.GetAttribute("Name")
        FormatString = x.GetAttribute("Format")
        If x.HasAttribute("ForeColor") Then ForeColor = CInt(x.GetAttribute("ForeColor"))
        If x.HasAttribute("BackColor") Then BackColor = CInt(x.GetAttribute("BackColor"))
    End Sub
End Class

Friend Class FactRow
    Public ReadOnly Leaves As List(Of Member)
    Public ReadOnly Values As List(Of Decimal)
    Public Sub New(ByVal leaves As List(Of Member), ByVal values As List(Of Decimal))
        Me.Leaves = leaves
        Me.Values = values
    End Sub
End Class

Public Class Dimension
    Public ReadOnly Property Name As String
    Public ReadOnly Property Hierarchies As New HierarchyCollection

    Friend Sub New(ByVal x As XmlElement)
        Name = x.GetAttribute("Name")
        Hierarchies.Add(New Hierarchy(Me, x))
    End Sub
End Class

''' <summary>
''' As in ADOMD, Levels(0) is the "(All)" level holding the one All member; the file's named levels
''' follow.
''' </summary>
Public Class Hierarchy
    Public ReadOnly Property Name As String
    Public ReadOnly Property UniqueName As String
    Public ReadOnly Property Levels As New LevelCollection
    Friend ReadOnly Property ParentDimension As Dimension

    Friend Sub New(ByVal parent As Dimension, ByVal x As XmlElement)
        ParentDimension = parent
        Name = If(x.HasAttribute("Hierarchy"), x.GetAttribute("Hierarchy"), parent.Name)
        UniqueName = "[" & parent.Name & "].[" & Name & "]"
        Dim allLevel As New Level(Me, "(All)", 0)
        Levels.Add(allLevel)
        For Each xl As XmlElement In x.SelectNodes("Level")
            Levels.Add(New Level(Me, xl.GetAttribute("Name"), Levels.Count))
        Next
        Dim all As New Member(Me, allLevel, Nothing, "All", If(x.HasAttribute("AllCaption"), x.GetAttribute("AllCaption"), "All"), UniqueName & ".[All]")
        AddMembers(all, x, 1)
    End Sub

    ''' <summary>The Measures hierarchy: no levels; the MDX engine makes its members.</summary>
    Friend Sub New(ByVal name As String)
        Me.Name = name
        UniqueName = "[" & name & "]"
    End Sub

    Private Sub AddMembers(ByVal parent As Member, ByVal x As XmlElement, ByVal depth As Integer)
        For Each xm As XmlElement In x.SelectNodes("Member")
            Dim n As String = xm.GetAttribute("Name")
            Dim m As New Member(Me, Levels(depth), parent, n, If(xm.HasAttribute("Caption"), xm.GetAttribute("Caption"), n), UniqueName & ".&[" & n & "]")
            AddMembers(m, xm, depth + 1)
        Next
    End Sub

    ''' <summary>The All member.</summary>
    Friend ReadOnly Property AllMember As Member
        Get
            Return Levels(0).Members(0)
        End Get
    End Property
End Class

Public Class Level
    Public ReadOnly Property Name As String
    Public ReadOnly Property UniqueName As String
    Public ReadOnly Property LevelNumber As Integer
    Friend ReadOnly Property ParentHierarchy As Hierarchy
    Friend ReadOnly Members As New List(Of Member)

    Friend Sub New(ByVal h As Hierarchy, ByVal name As String, ByVal number As Integer)
        ParentHierarchy = h
        Me.Name = name
        UniqueName = h.UniqueName & ".[" & name & "]"
        LevelNumber = number
    End Sub

    Public Function GetMembers() As MemberCollection
        Return New MemberCollection(Members)
    End Function
End Class

Public Class Member
    Public ReadOnly Property Name As String
    Public ReadOnly Property Caption As String
    Public ReadOnly Property UniqueName As String
    Public ReadOnly Property ParentLevel As Level
    Public ReadOnly Property Parent As Member
    Friend ReadOnly Property ParentHierarchy As Hierarchy
    Friend ReadOnly Children As New List(Of Member)

    Friend Sub New(ByVal h As Hierarchy, ByVal lvl As Level, ByVal parent As Member, ByVal name As String, ByVal caption As String, ByVal uniqueName As String)
        ParentHierarchy = h
        ParentLevel = lvl
        Me.Parent = parent
        Me.Name = name
        Me.Caption = caption
        Me.UniqueName = uniqueName
        lvl.Members.Add(Me)
        If parent IsNot Nothing Then parent.Children.Add(Me)
    End Sub

    ''' <summary>A measure: a member of the Measures hierarchy, on no level.</summary>
    Friend Sub New(ByVal h As Hierarchy, ByVal name As String, ByVal uniqueName As String)
        ParentHierarchy = h
        Me.Name = name
        Caption = name
        Me.UniqueName = uniqueName
    End Sub

    ''' <summary>A copy of a member for a cell set's axis; it shares the source's children.</summary>
    Friend Sub New(ByVal source As Member)
        ParentHierarchy = source.ParentHierarchy
        ParentLevel = source.ParentLevel
        Parent = source.Parent
        Name = source.Name
        Caption = source.Caption
        UniqueName = source.UniqueName
        Children = source.Children
    End Sub

    ''' <summary>0 for the All member (and a measure), 1 for the first named level, and so on.</summary>
    Public ReadOnly Property LevelDepth As Integer
        Get
            Return If(ParentLevel Is Nothing, 0, ParentLevel.LevelNumber)
        End Get
    End Property

    Public ReadOnly Property ChildCount As Long
        Get
            Return Children.Count
        End Get
    End Property

    Public Function GetChildren() As MemberCollection
        Return New MemberCollection(Children)
    End Function

    ''' <summary>
    ''' On an axis: True when this member's parent is the parent of the member at the same place in
    ''' the previous position. Metadata members are on no axis and answer False.
    ''' </summary>
    Public Overridable ReadOnly Property ParentSameAsPrevious As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>True when this member is m or one of its ancestors.</summary>
    Friend Function IsAncestorOrSelf(ByVal m As Member) As Boolean
        Do While m IsNot Nothing
            If m Is Me Then Return True
            m = m.Parent
        Loop
        Return False
    End Function
End Class

Public Class MemberCollection
    Implements IEnumerable

    Private ReadOnly _Items As List(Of Member)

    Friend Sub New(ByVal items As List(Of Member))
        _Items = items
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Member
        Get
            Return _Items(index)
        End Get
    End Property

    ''' <summary>The member with this Name, or Nothing.</summary>
    Public Function Find(ByVal name As String) As Member
        Return _Items.Find(Function(m) m.Name = name)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Items.GetEnumerator()
    End Function
End Class
