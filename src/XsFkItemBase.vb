''' <summary>
''' Base of XjZkItemInfo and XsfkItemInfo, giving each an integer Index that starts at zero.
''' </summary>
<Serializable()> Public Class XsFkItemBase
    Private _Index As Integer = 0

    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property
End Class
