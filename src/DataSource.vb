Imports Microsoft.VisualBasic
Imports System
Imports System.Math

''' <summary>
''' Serializable abstract base for a data provider that carries a name and connection string, and
''' leaves to derived classes the opening and closing of connections, refreshing a pivot table, and
''' fetching child members and filter trees.
''' </summary>
<serializable()> _
Public MustInherit Class DataSource

#Region " Properties "
	Public Property Name() As String

	Public Property ConnectionString() As String
#End Region

#Region " Methods "
	Friend MustOverride Sub Refresh(ByRef ept As PivotTable)

	''' <summary>
	''' Returns a provider-specific connection object; callers hand the same object back to
	''' Close.
	''' </summary>
	Friend MustOverride Function Open() As Object

	''' <summary>
	''' Takes the object Open returned; being ByRef, an override may reassign the caller's variable.
	''' </summary>
	Friend MustOverride Sub Close(ByRef Connection As Object)

	Friend MustOverride Function GetChildren(ByRef mem As Member, ByVal BaseID As Integer, ByRef ept As PivotTable) As MemberCollection

	Friend MustOverride Function GetFilterTree(ByRef objDimension As Dimension, ByRef FilterMembers As MemberCollection, ByRef ept As PivotTable) As MemberCollection
#End Region

End Class
