''' <summary>
''' Holds one sale line copied from a DataRow, plus the promotion notes attached to it. Covert fills
''' the fields first. It then reads the ms text of every XsState row that has the same ny and a
''' parentonlyid equal to this line's onlyid, and appends each one to CxShow.
''' </summary>
Public Class XsShow


    Public bz As String = ""
    Public spno As String = ""
    Public longmc As String = ""
    Public tm As String = ""
    Public xssl As Decimal = 0
    Public xsdj As Decimal = 0
    Public zkje As Decimal = 0
    Public xsje As Decimal = 0
    Public onlyid As String = ""

    Public CxShow As New List(Of String)

    ''' <summary>
    ''' CxShow is appended to and never cleared, so calling Covert twice on one object adds the
    ''' notes a second time.
    ''' </summary>
    Public Sub Covert(ByVal sNy As String, ByVal dRow As DataRow, ByVal AccD As DbFactory.DbFactory)
        spno = dRow("spno")
        longmc = dRow("longmc")
        tm = dRow("tm")
        xssl = dRow("xssl")
        xsdj = dRow("xsdj")
        zkje = dRow("zkje")
        xsje = dRow("xsje")
        onlyid = dRow("onlyid")
        bz = dRow("bz")
        Dim MyDt As DataTable = Nothing
        Dim SqlStr As String
        SqlStr = "select ms from XsState where ny='{0}' and parentonlyid='{1}'"
        ' Single quotes are doubled so each value stays inside its SQL literal; for example, an
        ' onlyid of A'1 becomes A''1.
        SqlStr = String.Format(SqlStr, Replace(sNy, "'", "''"), Replace(onlyid, "'", "''"))
        MyDt = AccD.GetDataTable(SqlStr, "Table")


        Dim dr As DataRow
        For Each dr In MyDt.Rows
            CxShow.Add(dr("ms"))
        Next

    End Sub

End Class
