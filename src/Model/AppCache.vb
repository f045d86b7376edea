Imports System.Web

Namespace Model

''' <summary>
''' 模板的缓存（Template.vb 用），和 VBCache 一样存在 Application 里，名称为 Template_页面_模板ID。
''' ObjIsEmpty：没有这条缓存，或存入已超过 Reloadtime 秒，为 True。
''' </summary>
Public Class AppCache

#Region "缓存名称"
    Public Name As String
#End Region

#Region "有效秒数"
    ''' <summary>
    ''' Read only when Value is set, so change it before assigning Value if the new lifetime is to
    ''' apply to that entry.
    ''' </summary>
    Public Reloadtime As Integer = 200
#End Region

#Region "缓存内容"
    Public Property Value() As Object
        Get
            ' Gives the stored value even after it has expired, so check ObjIsEmpty to know
            ' whether it is still fresh; with Name unset the result is Nothing.
            Return CacheItem.ValueOf(Name)
        End Get
        Set(ByVal NewValue As Object)
            CacheItem.SetItem(Name, NewValue, Reloadtime)
        End Set
    End Property
#End Region

#Region "是否为空"
    Public ReadOnly Property ObjIsEmpty() As Boolean
        Get
            Return CacheItem.IsEmptyItem(Name)
        End Get
    End Property
#End Region

#Region "删除缓存"
    ''' <summary>
    ''' 删除名称为 Prefix 或以 Prefix &amp; "_" 开头的全部缓存；DelCache("Template") 删掉所有模板缓存。
    ''' </summary>
    Public Sub DelCache(ByVal Prefix As String)
        Dim State As HttpApplicationState = CacheItem.App
        If State Is Nothing Or Prefix Is Nothing Then Exit Sub
        State.Lock()
        Try
            Dim Keys() As String = State.AllKeys
            Dim Key As String
            For Each Key In Keys
                If Not Key Is Nothing Then
                    ' Matching ignores case and covers every Application key, not only template
                    ' entries: DelCache("Template") removes "Template" and "template_index_3" but
                    ' keeps "TemplateX".
                    If String.Compare(Key, Prefix, True) = 0 Or Key.StartsWith(Prefix & "_", StringComparison.OrdinalIgnoreCase) Then
                        State.Remove(Key)
                    End If
                End If
            Next
        Finally
            State.UnLock()
        End Try
    End Sub
#End Region

End Class
End Namespace
