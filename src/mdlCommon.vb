' Holds small stateless helpers used across the pivot code, plus one module-level ID manager,
' gManageID, that the whole application shares.
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Friend Module mdlCommon

    Public gManageID As New ManageID

    ''' <summary>
    ''' Returns ValidValue only when value equals InvalidValue: (0, 0, 1) gives 1, while (5, 0, 1)
    ''' gives 5.
    ''' </summary>
    Public Function GetValidValue(ByVal value As Integer, ByVal InvalidValue As Integer, ByVal ValidValue As Integer) As Integer
        If value = InvalidValue Then
            Return ValidValue
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Binary-formats the object and returns the bytes as Base64 text. The object's type must be
    ''' serializable, or Serialize throws.
    ''' </summary>
    Public Function Serialize(ByRef obj As Object) As String
        Dim ms As New MemoryStream
        Dim bf As New BinaryFormatter
        bf.Serialize(ms, obj)
        ms.Position = 0
        Dim buffer() As Byte = ms.ToArray
        ms.Close()
        Return Convert.ToBase64String(buffer)
    End Function


    Public Function SpaceControl(Optional ByVal Count As Integer = 1) As Literal
        Dim mLiteral As New Literal
        ' Count 3 gives three &nbsp; entities; Count 0 gives an empty string.
        mLiteral.Text = Replace(Space(Count), " ", "&nbsp;")
        Return mLiteral
    End Function

    Public Function IntegerToColor(ByVal Color As String) As System.Drawing.Color
        If Color = "" Then
            Return System.Drawing.Color.Empty
        Else
            ' Reads the text as an ARGB integer, then swaps red and blue and makes the colour
            ' opaque. For example, "255" gives blue 255 from FromArgb, which is returned as red
            ' 255. Text that is not an integer makes CInt throw.
            Dim mColor As System.Drawing.Color = System.Drawing.Color.FromArgb(CInt(Color))
            Return System.Drawing.Color.FromArgb(mColor.B, mColor.G, mColor.R)
        End If
    End Function

    Public Function StyleToCssString(ByRef st As Style) As String
        Dim mCss As CssStyleCollection = st.GetStyleAttributes(Nothing)
        Dim mcs As String = mCss.Value

        ' Wraps the declarations in a class selector only when both they and the class name are
        ' present. Otherwise the bare declarations, or an empty string, are returned.
        If Not mcs = "" And Not st.CssClass = "" Then
            mcs = "." & st.CssClass & "{" & mcs & "}"
        End If

        Return mcs
    End Function

    Public Function GetAdomdMemberChildCount(ByRef mem As Microsoft.AnalysisServices.AdomdClient.Member) As Integer
        Dim mChildCount As Integer = CInt(mem.ChildCount)
        ' A reported count of exactly 1000 is replaced by the number of children actually fetched.
        If mChildCount = 1000 Then
            mChildCount = mem.GetChildren.Count
        End If
        Return mChildCount
    End Function
End Module
