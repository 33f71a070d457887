Imports System.Globalization

Namespace seaPosTableInfo

    ''' <summary>
    ''' One column of a table row: its name and its value. The row classes of both seaPosTableInfo
    ''' and VipTableInfo hold objects of exactly this type, so IxdeTroTools (which keeps only this
    ''' type) and the print lookups through VipTableInfo.InfoBase read the same objects.
    ''' </summary>
    <Serializable()> Public Class InfoBase
        Inherits VipTableInfo.InfoBase
    End Class

    ''' <summary>
    ''' Base of the table-row classes: every public InfoBase property is a column named like the
    ''' property. A new row holds 0D in the columns listed as numeric and "" in the others.
    ''' </summary>
    <Serializable()> Public MustInherit Class TableInfoBase
        Private ReadOnly _sTable As String
        Private ReadOnly _sNum As String

        Protected Sub New(ByVal sTable As String, ByVal sNumColumns As String)
            _sTable = sTable
            _sNum = "," & sNumColumns & ","
            For Each p As Reflection.PropertyInfo In Me.GetType().GetProperties()
                If p.PropertyType Is GetType(InfoBase) Then
                    p.SetValue(Me, New InfoBase With {.name = p.Name, .value = EmptyValue(p.Name)}, Nothing)
                End If
            Next
        End Sub

        Private Function EmptyValue(ByVal sName As String) As Object
            If InStr(_sNum, "," & sName & ",", CompareMethod.Text) > 0 Then Return 0D
            Return ""
        End Function

        Protected Function Items() As List(Of InfoBase)
            Return (From p In Me.GetType().GetProperties() Where p.PropertyType Is GetType(InfoBase)
                    Select CType(p.GetValue(Me, Nothing), InfoBase)).ToList()
        End Function

        ''' <summary>
        ''' Fills the columns the row has (names match without regard to case); the others keep
        ''' their values. A DBNull gives the empty value of the column.
        ''' </summary>
        Public Sub Convert(ByVal dRow As DataRow)
            For Each o As InfoBase In Items()
                If dRow.Table.Columns.Contains(o.name) Then
                    o.value = If(IsDBNull(dRow(o.name)), EmptyValue(o.name), dRow(o.name))
                End If
            Next
        End Sub

        ''' <summary>Copies oInfo into the columns that dRow has.</summary>
        Public Sub Convert(ByVal oInfo As TableInfoBase, ByVal dRow As DataRow)
            For Each o As InfoBase In oInfo.Items()
                If dRow.Table.Columns.Contains(o.name) Then dRow(o.name) = o.value
            Next
        End Sub

        ''' <summary>
        ''' SQL text that inserts this row into sTable ("" = the class's table). Every value is
        ''' written as a quoted literal with its single quotes doubled, numbers in invariant form.
        ''' sKey names the key column, which gets a new GUID when it is empty; bNoKey leaves it out
        ''' for a table that makes its own key; bReplace writes "replace into".
        ''' </summary>
        Public Function InsertString(ByVal sKey As String, Optional ByVal sTable As String = "",
                                     Optional ByVal bNoKey As Boolean = False, Optional ByVal bReplace As Boolean = False) As String
            Dim sCols As String = ""
            Dim sValues As String = ""
            For Each o As InfoBase In Items()
                If String.Equals(o.name, sKey, StringComparison.OrdinalIgnoreCase) Then
                    If bNoKey Then Continue For
                    If System.Convert.ToString(o.value) = "" Then o.value = Guid.NewGuid.ToString
                End If
                sCols &= "," & o.name
                sValues &= ",'" & Replace(System.Convert.ToString(o.value, CultureInfo.InvariantCulture), "'", "''") & "'"
            Next
            If sTable = "" Then sTable = _sTable
            Return If(bReplace, "replace", "insert") & " into " & sTable & "(" & Mid(sCols, 2) & ") values (" & Mid(sValues, 2) & ")"
        End Function
    End Class

    ''' <summary>A whole-order promotion header (csta0).</summary>
    <Serializable()> Public Class csta0Info
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("csta0", "je,dj,selectrow")
        End Sub
        Public Property id As InfoBase
        Public Property cxmode As InfoBase
        Public Property spz As InfoBase
        Public Property tjtype As InfoBase
        Public Property je As InfoBase
        Public Property dj As InfoBase
        Public Property repeat As InfoBase
        Public Property tabletype As InfoBase
        Public Property selectrow As InfoBase
    End Class

    ''' <summary>One reward row of a whole-order promotion (csta1).</summary>
    <Serializable()> Public Class csta1Info
        Inherits TableInfoBase
        Public Sub New()
            MyBase.New("csta1", "je,selectnum")
        End Sub
        Public Property typename As InfoBase
        Public Property spz As InfoBase
        Public Property je As InfoBase
        Public Property isonce As InfoBase
        Public Property ifmustselect As InfoBase
        Public Property other1 As InfoBase
        Public Property selectnum As InfoBase
    End Class

    ''' <summary>One reward a whole-order promotion offers the customer to choose.</summary>
    <Serializable()> Public Class CanSelectInfo
        Public GlobalType As String = ""
        Public GlobalId As String = ""
        Public nCxsl As Decimal
        Public nMoney As Decimal
        Public Tjje As Decimal
        Public useTjje As String = ""
        Public sSpno As String = ""
    End Class

    ''' <summary>An item a promotion condition selected, with the quantity taken from it.</summary>
    <Serializable()> Public Class Cx0Selected
        Public sSpno As String = ""
        Public nSl As Decimal
        Public nUsesl As Decimal
        Public nCxsl As Decimal
    End Class

    ''' <summary>An item a promotion reward selected, with its price and position.</summary>
    <Serializable()> Public Class Cx1Selected
        Public sSpno As String = ""
        Public nSl As Decimal
        Public nUsesl As Decimal
        Public nCanuseSl As Decimal
        Public nCxsl As Decimal
        Public nMoney As Decimal
        Public nOtherJe As Decimal
        Public nXpoint As Decimal
    End Class

End Namespace
