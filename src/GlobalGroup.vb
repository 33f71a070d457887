Public Class GlobalGroup
    Public Property Items As List(Of GlobalSaleItem)
    Public Property Type As String = "金额"

    Public Sub New()
        ' A new group starts with an empty list rather than Nothing.
        Items = New List(Of GlobalSaleItem)
    End Sub
End Class
