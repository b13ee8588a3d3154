Imports System.IO

''' <summary>
''' Files of the repository, found from the test assembly's folder.
''' </summary>
Friend Module TestFiles

    ''' <summary>The first folder above the test assembly that holds example/run.</summary>
    Public ReadOnly Root As String = FindRoot()

    Public ReadOnly CubeFile As String = Path.Combine(Root, "stubs", "Sales.cube.xml")

    Private Function FindRoot() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until d Is Nothing OrElse File.Exists(Path.Combine(d.FullName, "example", "run"))
            d = d.Parent
        Loop
        If d Is Nothing Then Throw New InvalidOperationException("No example/run above the test assembly.")
        Return d.FullName
    End Function

End Module
