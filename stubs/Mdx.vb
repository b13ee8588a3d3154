' STAND-IN for the Analysis Services server: it runs the MDX statements that src/ sends
' (AnalysisServiceDataSource_Data) over the cube file, and nothing more. Supported:
'   Create SubCube [C] as Select <set> on rows, <set> on columns From [C] ; Drop SubCube [C]
'   [With Member <name> as 'Sum(<set>)' ...]
'   Select [Non Empty] <set> on columns|rows|pages, ... From [C] [Where (<member>, ...)]
'   CELL PROPERTIES VALUE, FORMATTED_VALUE, FORE_COLOR, BACK_COLOR
' Sets: {a, b, ...}, * (crossjoin), + (union, duplicates dropped, binds looser than *),
' <level>.allmembers, Hierarchize(s [, POST]), Distinct(s), Exists(s1, s2),
' Descendants(<member>, <level>).

''' <summary>One token: Kind "[" a bracketed name, "&amp;" a key &amp;[..], "w" a word, "'" a quoted string, "s" a symbol.</summary>
Friend Class MdxToken
    Public ReadOnly Kind As String
    Public ReadOnly Text As String
    Public Sub New(ByVal kind As String, ByVal text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub
End Class

''' <summary>A set: the hierarchies of its tuples, and the tuples in order.</summary>
Friend Class MdxSet
    Public ReadOnly Hierarchies As New List(Of Hierarchy)
    Public ReadOnly Tuples As New List(Of Member())

    Public Sub New(ByVal hierarchies As IEnumerable(Of Hierarchy))
        Me.Hierarchies.AddRange(hierarchies)
    End Sub

    Public Shared Function Key(ByVal t As Member()) As String
        Return String.Join(ChrW(0), t.Select(Function(m) m.UniqueName))
    End Function
End Class

''' <summary>A calculated member from a With clause: its value is the sum of its set's cells.</summary>
Friend Class CalcMember
    Public ReadOnly Hierarchy As Hierarchy
    Public ReadOnly Members As MdxSet
    Public Sub New(ByVal h As Hierarchy, ByVal members As MdxSet)
        Hierarchy = h
        Me.Members = members
    End Sub
End Class

''' <summary>
''' A subcube made by Create SubCube: one set per axis of its Select. A member is visible when,
''' for each set that names its hierarchy, it is an ancestor-or-self or a descendant of a member of
''' that set; a fact counts when each set has a tuple whose members are all ancestors-or-self of
''' the fact's leaves.
''' </summary>
Friend Class SubCube
    Public ReadOnly Sets As New List(Of MdxSet)

    Public Function Shows(ByVal m As Member) As Boolean
        For Each s As MdxSet In Sets
            Dim j As Integer = s.Hierarchies.IndexOf(m.ParentHierarchy)
            If j < 0 Then Continue For
            If Not s.Tuples.Any(Function(t) t(j).IsAncestorOrSelf(m) OrElse m.IsAncestorOrSelf(t(j))) Then Return False
        Next
        Return True
    End Function

    Public Function Takes(ByVal f As FactRow, ByVal dimIndex As Dictionary(Of Hierarchy, Integer)) As Boolean
        For Each s As MdxSet In Sets
            If Not s.Tuples.Any(Function(t) t.All(Function(m) Not dimIndex.ContainsKey(m.ParentHierarchy) OrElse m.IsAncestorOrSelf(f.Leaves(dimIndex(m.ParentHierarchy))))) Then Return False
        Next
        Return True
    End Function
End Class

''' <summary>
''' Parses one statement and computes its result from the cube, as it goes: sets are evaluated
''' while they are read; cells once the whole Select is read.
''' </summary>
Friend NotInheritable Class MdxEngine

    Private ReadOnly _Connection As AdomdConnection
    Private ReadOnly _Tokens As List(Of MdxToken)
    Private _Pos As Integer
    Private _Cube As CubeDef
    Private _SubCube As SubCube
    Private ReadOnly _Names As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _DimIndex As New Dictionary(Of Hierarchy, Integer)
    Private _MeasuresHierarchy As New Hierarchy("Measures")
    Private ReadOnly _Measures As New List(Of Member)

    Private Sub New(ByVal connection As AdomdConnection, ByVal text As String)
        If connection Is Nothing OrElse connection.State <> Data.ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
        _Connection = connection
        _Tokens = Tokenize(text)
    End Sub

#Region "Statements"

    Public Shared Sub ExecuteNonQuery(ByVal connection As AdomdConnection, ByVal text As String)
        Dim e As New MdxEngine(connection, text)
        If e.AcceptWord("create") Then
            e.ExpectWord("subcube")
            Dim name As String = e.ReadCubeName()
            e.ExpectWord("as")
            ' A new subcube is made from the whole cube, replacing the one before.
            e.UseCube(name)
            e._SubCube = Nothing
            Dim sc As New SubCube
            For Each a As AxisSpec In e.ParseSelect()
                sc.Sets.Add(a.Set)
            Next
            e.ExpectEnd()
            connection.SubCubes(name) = sc
        ElseIf e.AcceptWord("drop") Then
            e.ExpectWord("subcube")
            Dim name As String = e.ReadCubeName()
            e.ExpectEnd()
            If Not connection.SubCubes.Remove(name) Then Throw New InvalidOperationException("No subcube on cube " & name)
        Else
            Throw e.Fail("Create SubCube or Drop SubCube expected")
        End If
    End Sub

    Public Shared Function ExecuteCellSet(ByVal connection As AdomdConnection, ByVal text As String) As CellSet
        Dim e As New MdxEngine(connection, text)
        ' The With clause needs the cube, named only in From: find it first.
        Dim fromAt As Integer = e._Tokens.FindLastIndex(Function(t) t.Kind = "w" AndAlso String.Equals(t.Text, "from", StringComparison.OrdinalIgnoreCase))
        If fromAt < 0 OrElse fromAt + 1 >= e._Tokens.Count Then Throw e.Fail("From expected")
        ' The cube name is taken from the token right after the last From.
        e.UseCube(e._Tokens(fromAt + 1).Text)
        Dim calcs As New List(Of KeyValuePair(Of String, String))
        If e.AcceptWord("with") Then
            Do While e.AcceptWord("member")
                Dim parts As List(Of String) = e.ReadNameParts()
                e.ExpectWord("as")
                calcs.Add(New KeyValuePair(Of String, String)(String.Join(".", parts), e.Take("'", "quoted expression")))
            Loop
        End If
        For Each c As KeyValuePair(Of String, String) In calcs
            e.DefineMember(c.Key, c.Value)
        Next
        Dim axes As List(Of AxisSpec) = e.ParseSelect()
        Dim slicer As New List(Of Object)
        If e.AcceptWord("where") Then slicer = e.ParseWhere()
        Dim props As New List(Of String)
        ' The CELL PROPERTIES clause is required here. In MDX it is optional, and a Select without
        ' it fails with a FormatException.
        e.ExpectWord("cell")
        e.ExpectWord("properties")
        Do
            props.Add(e.Take("w", "cell property").ToUpperInvariant())
        Loop While e.AcceptSym(",")
        e.ExpectEnd()
        Return e.Compute(axes, slicer, props)
    End Function

    Private Class AxisSpec
        Public Index As Integer
        Public NonEmpty As Boolean
        Public [Set] As MdxSet
    End Class

    ''' <summary>
    ''' Select &lt;axis&gt;, ... From [cube], on the cube that UseCube loaded: the axes by number
    ''' (0 columns, 1 rows, 2 pages).
    ''' </summary>
    Private Function ParseSelect() As List(Of AxisSpec)
        ExpectWord("select")
        Dim axes As New List(Of AxisSpec)
        Do
            Dim a As New AxisSpec
            If AcceptWord("non") Then
                ExpectWord("empty")
                a.NonEmpty = True
            End If
            a.Set = ToSet(ParseSetExpr())
            ExpectWord("on")
            a.Index = AxisNumber()
            If axes.Any(Function(x) x.Index = a.Index) Then Throw Fail("axis used twice")
            axes.Add(a)
        Loop While AcceptSym(",")
        ' From takes only a bracketed cube name here. A subselect in From, which Analysis Services
        ' accepts, fails with a FormatException.
        ExpectWord("from")
        If Not String.Equals(ReadCubeName(), _Cube.Name, StringComparison.OrdinalIgnoreCase) Then Throw Fail("From names another cube")
        axes.Sort(Function(x, y) x.Index.CompareTo(y.Index))
        For i As Integer = 0 To axes.Count - 1
            If axes(i).Index <> i Then Throw Fail("axes must be numbered from 0 without gaps")
        Next
        Return axes
    End Function

    Private Function AxisNumber() As Integer
        Dim w As String = Take("w", "axis name").ToLowerInvariant()
        ' Only the names columns, rows and pages are read. MDX in Analysis Services also accepts
        ' chapters, sections and numbered AXIS(n) axes, which fail here.
        Select Case w
            Case "columns" : Return 0
            Case "rows" : Return 1
            Case "pages" : Return 2
            Case Else
                Throw Fail("unknown axis " & w)
        End Select
    End Function

    ''' <summary>Where (m1, m2, ...) or Where m: members, measures or calculated members.</summary>
    Private Function ParseWhere() As List(Of Object)
        Dim items As New List(Of Object)
        Dim paren As Boolean = AcceptSym("(")
        Do
            Dim v As Object = ParseSetExpr()
            If TypeOf v Is MdxSet Then
                Dim s As MdxSet = v
                ' The Where clause must give exactly one tuple here. Analysis Services also
                ' accepts a set of several tuples as a slicer.
                If s.Tuples.Count <> 1 Then Throw Fail("the Where clause takes one tuple")
                items.AddRange(s.Tuples(0))
            ElseIf TypeOf v Is Member OrElse TypeOf v Is CalcMember Then
                items.Add(v)
            Else
                Throw Fail("member expected in Where")
            End If
        Loop While paren AndAlso AcceptSym(",")
        If paren Then ExpectSym(")")
        Return items
    End Function

    ''' <summary>Member [D].[H].[X] as 'Sum({...})'.</summary>
    Private Sub DefineMember(ByVal name As String, ByVal expression As String)
        Dim at As Integer = name.LastIndexOf(".[", StringComparison.Ordinal)
        Dim h As Hierarchy = If(at > 0 AndAlso _Names.ContainsKey(name.Substring(0, at)), TryCast(_Names(name.Substring(0, at)), Hierarchy), Nothing)
        If h Is Nothing Then Throw New FormatException("MDX: a calculated member must be named [dimension].[hierarchy].[name]: " & name)
        Dim expr As New MdxEngine(_Connection, expression)
        expr._Cube = _Cube
        expr._SubCube = _SubCube
        For Each kv As KeyValuePair(Of String, Object) In _Names
            expr._Names(kv.Key) = kv.Value
        Next
        expr._MeasuresHierarchy = _MeasuresHierarchy
        expr._Measures.AddRange(_Measures)
        ' A calculated member's expression must be a single Sum over a set. Analysis Services
        ' takes any MDX expression there, so anything else fails with a FormatException.
        expr.ExpectWord("sum")
        expr.ExpectSym("(")
        Dim v As MdxSet = expr.ToSet(expr.ParseSetExpr())
        expr.ExpectSym(")")
        expr.ExpectEnd()
        _Names(name) = New CalcMember(h, v)
    End Sub

    Private Function ReadCubeName() As String
        Return Take("[", "cube name")
    End Function

    ''' <summary>Loads the names of the cube's hierarchies, levels and members, measures included.</summary>
    Private Sub UseCube(ByVal name As String)
        _Cube = _Connection.Cubes(name)
        If _Connection.SubCubes.ContainsKey(_Cube.Name) Then _SubCube = _Connection.SubCubes(_Cube.Name)
        For i As Integer = 0 To _Cube.Dimensions.Count - 1
            Dim h As Hierarchy = _Cube.Dimensions(i).Hierarchies(0)
            _DimIndex(h) = i
            _Names(h.UniqueName) = h
            For Each l As Level In h.Levels
                _Names(l.UniqueName) = l
                For Each m As Member In l.Members
                    _Names(m.UniqueName) = m
                Next
            Next
        Next
        For Each md As MeasureDef In _Cube.Measures
            Dim m As New Member(_MeasuresHierarchy, md.Name, "[Measures].[" & md.Name & "]")
            _Measures.Add(m)
            _Names(m.UniqueName) = m
        Next
    End Sub

#End Region

#Region "Sets"

    ' setExpr := term ('+' term)* ; term := factor ('*' factor)*
    Private Function ParseSetExpr() As Object
        Dim v As Object = ParseTerm()
        Do While AcceptSym("+")
            v = Union(ToSet(v), ToSet(ParseTerm()))
        Loop
        Return v
    End Function

    Private Function ParseTerm() As Object
        Dim v As Object = ParseFactor()
        Do While AcceptSym("*")
            v = CrossJoin(ToSet(v), ToSet(ParseFactor()))
        Loop
        Return v
    End Function

    Private Function ParseFactor() As Object
        If AcceptSym("{") Then
            Dim s As New MdxSet(New Hierarchy() {})
            If AcceptSym("}") Then Return s
            Do
                s = Append(s, ToSet(ParseSetExpr()), False)
            Loop While AcceptSym(",")
            ExpectSym("}")
            Return s
        End If
        ' A bare word is always read as a function name and must be followed by "(". An
        ' unbracketed name such as Measures therefore fails, while MDX in Analysis Services
        ' accepts names without brackets.
        If Peek.Kind = "w" Then Return ParseFunction()
        If Peek.Kind = "[" OrElse Peek.Kind = "&" Then Return ParseReference()
        Throw Fail("set expected")
    End Function

    Private Function ParseFunction() As Object
        Dim f As String = Peek.Text.ToLowerInvariant()
        _Pos += 1
        ExpectSym("(")
        Dim s As MdxSet = ToSet(ParseSetExpr())
        Dim result As MdxSet
        Select Case f
            Case "hierarchize"
                Dim post As Boolean = False
                If AcceptSym(",") Then
                    ExpectWord("post")
                    post = True
                End If
                result = Hierarchize(s, post)
            Case "distinct"
                result = Append(New MdxSet(s.Hierarchies), s, True)
            Case "exists"
                ExpectSym(",")
                result = Exists(s, ToSet(ParseSetExpr()))
            Case "descendants"
                ExpectSym(",")
                Dim l As Level = TryCast(ParseSetExpr(), Level)
                If l Is Nothing Then Throw Fail("Descendants takes a level")
                result = New MdxSet({l.ParentHierarchy})
                For Each t As Member() In s.Tuples
                    If t.Length <> 1 OrElse t(0).ParentHierarchy IsNot l.ParentHierarchy Then Throw Fail("Descendants takes members of the level's hierarchy")
                    For Each m As Member In l.Members
                        If t(0).IsAncestorOrSelf(m) AndAlso Visible(m) Then result.Tuples.Add({m})
                    Next
                Next
            ' Only Hierarchize, Distinct, Exists and Descendants are known here, and Descendants
            ' takes only a level as its second argument. Analysis Services offers many more
            ' functions, and Descendants also takes a distance and a flag.
            Case Else
                Throw Fail("unknown function " & f)
        End Select
        ExpectSym(")")
        Return result
    End Function

    ''' <summary>[a].[b].&amp;[c] and the like, then an optional .allmembers on a level.</summary>
    Private Function ParseReference() As Object
        Dim name As String = String.Join(".", ReadNameParts())
        Dim v As Object = Nothing
        If Not _Names.TryGetValue(name, v) Then Throw Fail("unknown name " & name)
        If IsSym(".") AndAlso Peek(1).Kind = "w" Then
            Dim l As Level = TryCast(v, Level)
            ' After a name, .allmembers on a level is the only suffix read. Member and level
            ' functions such as .Members or .Children, which MDX in Analysis Services supports,
            ' fail here.
            If l Is Nothing OrElse Not String.Equals(Peek(1).Text, "allmembers", StringComparison.OrdinalIgnoreCase) Then Throw Fail("unknown function ." & Peek(1).Text)
            _Pos += 2
            Dim s As New MdxSet({l.ParentHierarchy})
            For Each m As Member In l.Members
                If Visible(m) Then s.Tuples.Add({m})
            Next
            Return s
        End If
        Return v
    End Function

    Private Function ReadNameParts() As List(Of String)
        Dim parts As New List(Of String)
        Do
            If Peek.Kind = "[" Then
                parts.Add("[" & Peek.Text & "]")
            ElseIf Peek.Kind = "&" Then
                parts.Add("&[" & Peek.Text & "]")
            Else
                Throw Fail("name expected")
            End If
            _Pos += 1
            If IsSym(".") AndAlso (Peek(1).Kind = "[" OrElse Peek(1).Kind = "&") Then
                _Pos += 1
            Else
                Exit Do
            End If
        Loop
        Return parts
    End Function

    ''' <summary>A member becomes a one-tuple set (empty when the subcube hides it).</summary>
    Private Function ToSet(ByVal v As Object) As MdxSet
        If TypeOf v Is MdxSet Then Return v
        If TypeOf v Is Member Then
            Dim s As New MdxSet({DirectCast(v, Member).ParentHierarchy})
            If Visible(v) Then s.Tuples.Add({DirectCast(v, Member)})
            Return s
        End If
        Throw Fail("a set or a member is expected here")
    End Function

    Private Function Visible(ByVal m As Member) As Boolean
        Return _SubCube Is Nothing OrElse m.ParentHierarchy Is _MeasuresHierarchy OrElse _SubCube.Shows(m)
    End Function

    ''' <summary>a's tuples then b's; with distinct, a tuple met before is left out.</summary>
    Private Shared Function Append(ByVal a As MdxSet, ByVal b As MdxSet, ByVal distinct As Boolean) As MdxSet
        Dim s As New MdxSet(If(a.Hierarchies.Count > 0, a.Hierarchies, b.Hierarchies))
        Dim seen As New HashSet(Of String)
        For Each t As Member() In a.Tuples.Concat(b.Tuples)
            If t.Length <> s.Hierarchies.Count Then Throw New FormatException("MDX: the sets of a union have different hierarchies")
            If seen.Add(MdxSet.Key(t)) OrElse Not distinct Then s.Tuples.Add(t)
        Next
        Return s
    End Function

    Private Shared Function Union(ByVal a As MdxSet, ByVal b As MdxSet) As MdxSet
        Return Append(a, b, True)
    End Function

    Private Shared Function CrossJoin(ByVal a As MdxSet, ByVal b As MdxSet) As MdxSet
        Dim s As New MdxSet(a.Hierarchies.Concat(b.Hierarchies))
        For Each ta As Member() In a.Tuples
            For Each tb As Member() In b.Tuples
                s.Tuples.Add(ta.Concat(tb).ToArray())
            Next
        Next
        Return s
    End Function

    ''' <summary>
    ''' The tuples of a that some tuple of b matches: on every hierarchy both name, one member is
    ''' an ancestor-or-self of the other.
    ''' </summary>
    Private Shared Function Exists(ByVal a As MdxSet, ByVal b As MdxSet) As MdxSet
        Dim pairs As New List(Of Integer())
        For i As Integer = 0 To a.Hierarchies.Count - 1
            Dim j As Integer = b.Hierarchies.IndexOf(a.Hierarchies(i))
            If j >= 0 Then pairs.Add({i, j})
        Next
        Dim s As New MdxSet(a.Hierarchies)
        For Each ta As Member() In a.Tuples
            If b.Tuples.Any(Function(tb) pairs.All(Function(p) ta(p(0)).IsAncestorOrSelf(tb(p(1))) OrElse tb(p(1)).IsAncestorOrSelf(ta(p(0))))) Then s.Tuples.Add(ta)
        Next
        Return s
    End Function

    ''' <summary>Tuples in hierarchy order, first hierarchy first; with post, children before parents.</summary>
    Private Shared Function Hierarchize(ByVal a As MdxSet, ByVal post As Boolean) As MdxSet
        Dim s As New MdxSet(a.Hierarchies)
        s.Tuples.AddRange(a.Tuples.OrderBy(Function(t) t, New TupleOrder(post)))
        Return s
    End Function

    Private Class TupleOrder
        Implements IComparer(Of Member())
        Private ReadOnly _Post As Boolean
        Public Sub New(ByVal post As Boolean)
            _Post = post
        End Sub

        Public Function Compare(ByVal x As Member(), ByVal y As Member()) As Integer Implements IComparer(Of Member()).Compare
            For h As Integer = 0 To Math.Min(x.Length, y.Length) - 1
                Dim c As Integer = CompareMembers(Path(x(h)), Path(y(h)))
                If c <> 0 Then Return c
            Next
            Return 0
        End Function

        Private Function CompareMembers(ByVal a As List(Of Integer), ByVal b As List(Of Integer)) As Integer
            For i As Integer = 0 To Math.Min(a.Count, b.Count) - 1
                If a(i) <> b(i) Then Return a(i).CompareTo(b(i))
            Next
            ' One is an ancestor of the other (or they are the same).
            Dim c As Integer = a.Count.CompareTo(b.Count)
            Return If(_Post, -c, c)
        End Function

        ''' <summary>The places of the member and its ancestors among their siblings, from the top.</summary>
        Private Shared Function Path(ByVal m As Member) As List(Of Integer)
            Dim p As New List(Of Integer)
            Do While m.Parent IsNot Nothing
                p.Insert(0, m.Parent.Children.IndexOf(m))
                m = m.Parent
            Loop
            Return p
        End Function
    End Class

#End Region

#Region "Cells"

    ''' <summary>
    ''' Drops the empty positions of Non Empty axes, then computes every cell. A position is empty
    ''' when all its cells over the other axes (and the Where tuple) are empty.
    ''' </summary>
    Private Function Compute(ByVal specs As List(Of AxisSpec), ByVal slicer As List(Of Object), ByVal props As List(Of String)) As CellSet
        Dim facts As List(Of FactRow) = _Cube.Facts.Where(Function(f) _SubCube Is Nothing OrElse _SubCube.Takes(f, _DimIndex)).ToList()
        ' Three axes at most here, where Analysis Services allows many more.
        If specs.Count > 3 Then Throw Fail("at most three axes")
        ' Tuples per axis 0..2; a missing axis has one empty tuple.
        Dim full(2) As List(Of Member())
        For i As Integer = 0 To 2
            full(i) = If(i < specs.Count, specs(i).Set.Tuples, New List(Of Member()) From {New Member() {}})
        Next
        Dim kept(2) As List(Of Member())
        For i As Integer = 0 To 2
            kept(i) = full(i)
            If i < specs.Count AndAlso specs(i).NonEmpty Then
                Dim axis As Integer = i
                kept(i) = full(i).Where(Function(t) Not AllEmpty(axis, t, full, slicer, facts)).ToList()
            End If
        Next
        Dim cells(kept(0).Count - 1, kept(1).Count - 1, kept(2).Count - 1) As Cell
        For p As Integer = 0 To kept(2).Count - 1
            For r As Integer = 0 To kept(1).Count - 1
                For c As Integer = 0 To kept(0).Count - 1
                    Dim ctx As Dictionary(Of Hierarchy, Object) = Context(slicer, kept(2)(p), kept(1)(r), kept(0)(c))
                    Dim v As Object = CellValue(ctx, facts)
                    Dim md As MeasureDef = _Cube.Measures(MeasureIndex(ctx))
                    Dim fv As String = If(v Is Nothing, "", If(md.FormatString = "", CStr(v), Format(v, md.FormatString)))
                    Dim cell As New Cell(v, fv)
                    For Each pn As String In props
                        Select Case pn
                            Case "VALUE" : cell.CellProperties(pn) = New CellProperty(v)
                            Case "FORMATTED_VALUE" : cell.CellProperties(pn) = New CellProperty(fv)
                            Case "FORE_COLOR" : cell.CellProperties(pn) = New CellProperty(md.ForeColor)
                            Case "BACK_COLOR" : cell.CellProperties(pn) = New CellProperty(md.BackColor)
                            Case Else : Throw Fail("unknown cell property " & pn)
                        End Select
                    Next
                    cells(c, r, p) = cell
                Next
            Next
        Next
        Dim axes As New List(Of Axis)
        For i As Integer = 0 To specs.Count - 1
            Dim a As New Axis(specs(i).Set.Hierarchies)
            For p As Integer = 0 To kept(i).Count - 1
                Dim pos As New Position
                For h As Integer = 0 To kept(i)(p).Length - 1
                    Dim m As Member = kept(i)(p)(h)
                    pos.Members.Add(New AxisMember(m, p > 0 AndAlso m.Parent Is kept(i)(p - 1)(h).Parent))
                Next
                a.Positions.Add(pos)
            Next
            axes.Add(a)
        Next
        Return New CellSet(axes, cells)
    End Function

    Private Function AllEmpty(ByVal axis As Integer, ByVal t As Member(), ByVal full() As List(Of Member()), ByVal slicer As List(Of Object), ByVal facts As List(Of FactRow)) As Boolean
        Dim sets(2) As List(Of Member())
        For i As Integer = 0 To 2
            sets(i) = If(i = axis, New List(Of Member()) From {t}, full(i))
        Next
        For Each tp As Member() In sets(2)
            For Each tr As Member() In sets(1)
                For Each tc As Member() In sets(0)
                    If CellValue(Context(slicer, tp, tr, tc), facts) IsNot Nothing Then Return False
                Next
            Next
        Next
        Return True
    End Function

    ''' <summary>The member of each hierarchy that a cell stands on: Where, then pages, rows, columns.</summary>
    Private Shared Function Context(ByVal slicer As List(Of Object), ByVal ParamArray tuples As Member()()) As Dictionary(Of Hierarchy, Object)
        Dim ctx As New Dictionary(Of Hierarchy, Object)
        For Each o As Object In slicer
            ctx(If(TypeOf o Is CalcMember, DirectCast(o, CalcMember).Hierarchy, DirectCast(o, Member).ParentHierarchy)) = o
        Next
        For Each t As Member() In tuples
            For Each m As Member In t
                ctx(m.ParentHierarchy) = m
            Next
        Next
        Return ctx
    End Function

    Private Function MeasureIndex(ByVal ctx As Dictionary(Of Hierarchy, Object)) As Integer
        Dim o As Object = Nothing
        If ctx.TryGetValue(_MeasuresHierarchy, o) AndAlso TypeOf o Is Member Then Return _Measures.IndexOf(o)
        Return 0
    End Function

    ''' <summary>
    ''' The measure summed over the facts under every member of the context (Nothing when none); a
    ''' calculated member is the sum of the cells of its set's tuples.
    ''' </summary>
    Private Function CellValue(ByVal ctx As Dictionary(Of Hierarchy, Object), ByVal facts As List(Of FactRow)) As Object
        For Each kv As KeyValuePair(Of Hierarchy, Object) In ctx
            If TypeOf kv.Value Is CalcMember Then
                Dim total As Object = Nothing
                For Each t As Member() In DirectCast(kv.Value, CalcMember).Members.Tuples
                    Dim ctx2 As New Dictionary(Of Hierarchy, Object)(ctx)
                    ctx2.Remove(kv.Key)
                    For Each m As Member In t
                        ctx2(m.ParentHierarchy) = m
                    Next
                    Dim v As Object = CellValue(ctx2, facts)
                    If v IsNot Nothing Then total = If(total Is Nothing, 0D, CDec(total)) + CDec(v)
                Next
                Return total
            End If
        Next
        Dim measure As Integer = MeasureIndex(ctx)
        Dim sum As Decimal = 0D
        Dim found As Boolean = False
        For Each f As FactRow In facts
            Dim inside As Boolean = True
            For Each kv As KeyValuePair(Of Hierarchy, Object) In ctx
                If _DimIndex.ContainsKey(kv.Key) AndAlso Not DirectCast(kv.Value, Member).IsAncestorOrSelf(f.Leaves(_DimIndex(kv.Key))) Then
                    inside = False
                    Exit For
                End If
            Next
            If inside Then
                sum += f.Values(measure)
                found = True
            End If
        Next
        Return If(found, CObj(sum), Nothing)
    End Function

#End Region

#Region "Tokens"

    Private Shared Function Tokenize(ByVal text As String) As List(Of MdxToken)
        Dim tokens As New List(Of MdxToken)
        Dim i As Integer = 0
        Do While i < text.Length
            Dim ch As Char = text(i)
            If Char.IsWhiteSpace(ch) Then
                i += 1
            ElseIf ch = "["c OrElse (ch = "&"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "["c) Then
                Dim kind As String = If(ch = "&"c, "&", "[")
                i += If(ch = "&"c, 2, 1)
                tokens.Add(New MdxToken(kind, ReadQuoted(text, i, "]"c)))
            ElseIf ch = "'"c Then
                i += 1
                tokens.Add(New MdxToken("'", ReadQuoted(text, i, "'"c)))
            ElseIf Char.IsLetterOrDigit(ch) OrElse ch = "_"c Then
                Dim start As Integer = i
                Do While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c)
                    i += 1
                Loop
                tokens.Add(New MdxToken("w", text.Substring(start, i - start)))
            ElseIf "{}(),*+.".IndexOf(ch) >= 0 Then
                tokens.Add(New MdxToken("s", ch))
                i += 1
            Else
                ' Characters outside brackets, quotes, words and the symbols listed above throw
                ' here. So the range operator ":", the "-" operator, comments and a closing
                ' semicolon all fail, though MDX in Analysis Services accepts them.
                Throw New FormatException("MDX: unexpected character " & ch)
            End If
        Loop
        Return tokens
    End Function

    ''' <summary>The text up to the closing character, where a doubled one stands for itself; i moves past it.</summary>
    Private Shared Function ReadQuoted(ByVal text As String, ByRef i As Integer, ByVal closing As Char) As String
        Dim sb As New Text.StringBuilder
        Do
            If i >= text.Length Then Throw New FormatException("MDX: unclosed " & closing)
            If text(i) = closing Then
                If i + 1 >= text.Length OrElse text(i + 1) <> closing Then
                    i += 1
                    Return sb.ToString()
                End If
                i += 1
            End If
            sb.Append(text(i))
            i += 1
        Loop
    End Function

    Private Function Peek(Optional ByVal ahead As Integer = 0) As MdxToken
        Return If(_Pos + ahead < _Tokens.Count, _Tokens(_Pos + ahead), New MdxToken("$", ""))
    End Function

    ''' <summary>The text of the next token, which must be of that kind; moves past it.</summary>
    Private Function Take(ByVal kind As String, ByVal what As String) As String
        If Peek.Kind <> kind Then Throw Fail(what & " expected")
        _Pos += 1
        Return _Tokens(_Pos - 1).Text
    End Function

    Private Function IsSym(ByVal s As String) As Boolean
        Return Peek.Kind = "s" AndAlso Peek.Text = s
    End Function

    Private Function AcceptSym(ByVal s As String) As Boolean
        If Not IsSym(s) Then Return False
        _Pos += 1
        Return True
    End Function

    Private Sub ExpectSym(ByVal s As String)
        If Not AcceptSym(s) Then Throw Fail("'" & s & "' expected")
    End Sub

    Private Function AcceptWord(ByVal w As String) As Boolean
        If Peek.Kind <> "w" OrElse Not String.Equals(Peek.Text, w, StringComparison.OrdinalIgnoreCase) Then Return False
        _Pos += 1
        Return True
    End Function

    Private Sub ExpectWord(ByVal w As String)
        If Not AcceptWord(w) Then Throw Fail(w & " expected")
    End Sub

    Private Sub ExpectEnd()
        If _Pos < _Tokens.Count Then Throw Fail("end of statement expected")
    End Sub

    Private Function Fail(ByVal message As String) As Exception
        Return New FormatException("MDX: " & message & " at token " & _Pos & " (" & Peek.Text & ")")
    End Function

#End Region

End Class
