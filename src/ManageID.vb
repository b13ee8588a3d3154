''' <summary>
''' 管理生成的ID序号
''' </summary>
<Serializable()> _
Friend NotInheritable Class ManageID

    ''' <summary>
    ''' 每次生成的默认ID
    ''' </summary>
    Private _ID As Integer

    Public Sub New()
        _ID = 0
    End Sub

    ''' <summary>
    ''' 获取新ID
    ''' </summary>
    Public Function NewID() As Integer
        ' The counter is incremented before it is returned, so the first ID from a new
        ' instance is 1. Setting CurrID to n above the counter makes the next ID n + 1. Requests
        ' of every session share the instance, so the step is taken under its lock.
        SyncLock Me
            _ID += 1
            Return _ID
        End SyncLock
    End Function

    Public Property CurrID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            ' Only moves the counter forward, under the same lock as NewID: the instance is shared
            ' by every session, and the IDs below its value may be in use in another one.
            SyncLock Me
                If Value > _ID Then _ID = Value
            End SyncLock
        End Set
    End Property

End Class
