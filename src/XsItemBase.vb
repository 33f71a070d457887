''' <summary>
''' Holds only an integer Index property, zero by default, for types that inherit it.
''' </summary>
<Serializable()> Public Class XsItemBase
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
