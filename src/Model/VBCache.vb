Imports System.Web

Namespace Model

''' <summary>
''' 存在 Application 里的一条缓存：值、存入的时间和有效秒数。
''' </summary>
Friend Class CacheItem
    Public Value As Object
    Public StoredTime As DateTime
    ''' <summary>
    ''' Lifetime in seconds. VBCache has already converted it from minutes when ReloadTimeType is
    ''' "m".
    ''' </summary>
    Public Seconds As Double

    Public Function IsExpired() As Boolean
        ' An item stays fresh up to and including Seconds after StoredTime. Stored at 10:00:00
        ' with 300 seconds, it counts as expired only from just after 10:05:00. Local clock time
        ' is used, so a clock change shifts expiry.
        Return DateTime.Now.Subtract(StoredTime).TotalSeconds > Seconds
    End Function

    Friend Shared ReadOnly Property App() As HttpApplicationState
        Get
            Dim Context As HttpContext = HttpContext.Current
            ' Outside a request there is no Application, so every helper below reads as empty and
            ' writes nothing.
            If Context Is Nothing Then Return Nothing
            Return Context.Application
        End Get
    End Property

    Friend Shared Function GetItem(ByVal Name As String) As CacheItem
        Dim State As HttpApplicationState = App
        If State Is Nothing Or Name Is Nothing Then Return Nothing
        ' TryCast makes a key that holds anything other than a CacheItem read as missing, such as
        ' a value put into Application by other code.
        Return TryCast(State(Name), CacheItem)
    End Function

    ''' <summary>名为 Name 的缓存值（过期的也照样取出），没有时为 Nothing。</summary>
    Friend Shared Function ValueOf(ByVal Name As String) As Object
        Dim Item As CacheItem = GetItem(Name)
        If Item Is Nothing Then Return Nothing
        Return Item.Value
    End Function

    ''' <summary>没有名为 Name 的缓存，或它已过期。</summary>
    Friend Shared Function IsEmptyItem(ByVal Name As String) As Boolean
        Dim Item As CacheItem = GetItem(Name)
        If Item Is Nothing Then Return True
        Return Item.IsExpired()
    End Function

    Friend Shared Sub SetItem(ByVal Name As String, ByVal Value As Object, ByVal Seconds As Double)
        Dim State As HttpApplicationState = App
        If State Is Nothing Or Name Is Nothing Then Exit Sub
        State.Lock()
        Try
            ' Assigning Nothing is how an entry is deleted.
            If Value Is Nothing Then
                State.Remove(Name)
            Else
                ' A new item on every set restarts the lifetime and leaves alone any item another
                ' request has already fetched.
                Dim Item As New CacheItem
                Item.Value = Value
                Item.StoredTime = DateTime.Now
                Item.Seconds = Seconds
                State(Name) = Item
            End If
        Finally
            State.UnLock()
        End Try
    End Sub

    Friend Shared Sub Remove(ByVal Name As String)
        Dim State As HttpApplicationState = App
        If State Is Nothing Or Name Is Nothing Then Exit Sub
        State.Lock()
        Try
            State.Remove(Name)
        Finally
            State.UnLock()
        End Try
    End Sub
End Class

''' <summary>
''' 论坛数据的缓存，存在 Application 里（Application.RemoveAll() 会清空）。
''' 一个对象设 Name 就换到另一条缓存。设 Value 时按当时的 Reloadtime 与 ReloadTimeType 记下有效期：
''' 先设 Reloadtime（和 ReloadTimeType），再设 Value。
''' IsEmpty：没有这条缓存，或它已存过有效期，为 True。Value：取存着的值（过期的也照样取出），
''' 没有时为 Nothing；设为 Nothing 即删除。
''' </summary>
Public Class VBCache

    Private CacheName As String

#Region "缓存名称"
    ''' <summary>
    ''' 缓存名称。设名称时 ReloadTimeType 回到按秒计算，Reloadtime 不变。
    ''' </summary>
    Public Property Name() As String
        Get
            Return CacheName
        End Get
        Set(ByVal Value As String)
            CacheName = Value
            ' Order matters. Setting Name after ReloadTimeType = "m" turns it back to seconds, so
            ' a Reloadtime of 5 then means 5 seconds, not 5 minutes.
            ReloadTimeType = "s"
        End Set
    End Property
#End Region

#Region "有效时间"
    ''' <summary>有效时间，单位见 ReloadTimeType，默认 300。</summary>
    Public Reloadtime As Integer = 300

    ''' <summary>"m" 按分钟计算，其余（默认 "s"）按秒计算。</summary>
    Public ReloadTimeType As String = "s"
#End Region

#Region "缓存内容"
    Public Property Value() As Object
        Get
            Return CacheItem.ValueOf(CacheName)
        End Get
        Set(ByVal NewValue As Object)
            Dim Seconds As Double = Reloadtime
            ' LCase lets "M" count as well. A Reloadtime of 5 with "m" stores 300 seconds.
            If LCase(ReloadTimeType) = "m" Then Seconds = Seconds * 60
            CacheItem.SetItem(CacheName, NewValue, Seconds)
        End Set
    End Property
#End Region

#Region "是否为空"
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return CacheItem.IsEmptyItem(CacheName)
        End Get
    End Property
#End Region

#Region "删除缓存"
    ''' <summary>删除名为 Name 的那一条缓存。</summary>
    Public Sub DelCache(ByVal Name As String)
        ' Uses the argument, not this object's Name, and removes only that exact key, unlike
        ' AppCache.DelCache, which also removes names starting with Prefix_.
        CacheItem.Remove(Name)
    End Sub
#End Region

End Class
End Namespace
