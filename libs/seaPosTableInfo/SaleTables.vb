Namespace seaPosTableInfo

    ''' <summary>
    ''' One item of the item table sc0 (zsp0 has the same columns).
    ''' </summary>
    <Serializable()> Public Class sc0Info
        Inherits TableInfoBase
        ''' <summary>
        ''' The base constructor uses reflection to give every InfoBase property below a new column
        ''' object named like the property. A new sc0Info therefore has no column that is Nothing,
        ''' and code may write row.lsj.value at once.
        ''' </summary>
        Public Sub New()
            ' "sc0" is the table InsertString writes to when it gets no table name. The second
            ' string lists the columns that start at 0D, and that Convert resets to 0D when it
            ' reads a DBNull; every other column gets "". The check wraps the list and the name in
            ' commas and ignores case, so "lsj" matches ",lsj," and starts at 0D, while "mc" is
            ' not listed and starts as "". A misspelled name here, or a numeric column left out,
            ' quietly starts as text.
            MyBase.New("sc0", "jhj,dxj,pfj,lsj,hyj,hcj,psj,js,bzq,jjldq,mlldq,jjlpj,mllpj,jjltb,mlltb,maxkc,minkc,maxdssl,mindssl,maxkcsl,minkcsl,sl,kcsl,dssl,jxsl,kcjx,bf,sl1,dj1,sl2,dj2,sl3,dj3,jxxs,jxth,thzs,pjjhj,tbcb,maxjhj,minjhj,maxlsj,minlsj,maxhyj,minhyj,spzbj,kdl,zkc,je1,je2,zkccb,fdl,fdje,tcl")
        End Sub
        ''' <summary>
        ''' Only properties whose type is exactly seaPosTableInfo.InfoBase count as columns. A
        ''' property of VipTableInfo.InfoBase or any other type is not filled by the constructor and
        ''' not read by Convert or InsertString. To add a column, add a property like these, and if
        ''' it holds numbers, add its name to the constructor's list.
        ''' </summary>
        Public Property no1 As InfoBase
        Public Property spno As InfoBase
        Public Property dm As InfoBase
        Public Property flno As InfoBase
        Public Property flno2 As InfoBase
        Public Property mc As InfoBase
        Public Property longmc As InfoBase
        Public Property spgg As InfoBase
        Public Property dw As InfoBase
        Public Property jhj As InfoBase
        Public Property dxj As InfoBase
        Public Property pfj As InfoBase
        Public Property lsj As InfoBase
        Public Property hyj As InfoBase
        Public Property hcj As InfoBase
        Public Property psj As InfoBase
        Public Property js As InfoBase
        Public Property bzdw As InfoBase
        Public Property bzq As InfoBase
        Public Property mrcs As InfoBase
        Public Property jjldq As InfoBase
        Public Property mlldq As InfoBase
        Public Property jjlpj As InfoBase
        Public Property mllpj As InfoBase
        Public Property jjltb As InfoBase
        Public Property mlltb As InfoBase
        Public Property bz As InfoBase
        Public Property maxkc As InfoBase
        Public Property minkc As InfoBase
        Public Property maxdssl As InfoBase
        Public Property mindssl As InfoBase
        Public Property maxkcsl As InfoBase
        Public Property minkcsl As InfoBase
        Public Property sl As InfoBase
        Public Property kcsl As InfoBase
        Public Property dssl As InfoBase
        Public Property jxsl As InfoBase
        Public Property kcjx As InfoBase
        Public Property bf As InfoBase
        Public Property sl1 As InfoBase
        Public Property dj1 As InfoBase
        Public Property sl2 As InfoBase
        Public Property dj2 As InfoBase
        Public Property sl3 As InfoBase
        Public Property dj3 As InfoBase
        Public Property jxxs As InfoBase
        Public Property jxth As InfoBase
        Public Property thzs As InfoBase
        Public Property lcid As InfoBase
        Public Property bmid As InfoBase
        Public Property gz As InfoBase
        Public Property pjjhj As InfoBase
        Public Property tbcb As InfoBase
        Public Property maxjhj As InfoBase
        Public Property minjhj As InfoBase
        Public Property maxlsj As InfoBase
        Public Property minlsj As InfoBase
        Public Property maxhyj As InfoBase
        Public Property minhyj As InfoBase
        Public Property firstxs As InfoBase
        Public Property prevxs As InfoBase
        Public Property lastxs As InfoBase
        Public Property firstjh As InfoBase
        Public Property prevjh As InfoBase
        Public Property lastjh As InfoBase
        Public Property spzbj As InfoBase
        Public Property spsx As InfoBase
        Public Property ifly As InfoBase
        Public Property iftj As InfoBase
        Public Property ifth As InfoBase
        Public Property ifcx As InfoBase
        Public Property ifhzxs As InfoBase
        Public Property ifkd As InfoBase
        Public Property kdl As InfoBase
        Public Property ifdcdz As InfoBase
        Public Property ifjczk As InfoBase
        Public Property zkc As InfoBase
        Public Property ifxs As InfoBase
        Public Property ifzy As InfoBase
        Public Property ifsx As InfoBase
        Public Property ifzz As InfoBase
        Public Property ifyc As InfoBase
        Public Property ifxjkxs As InfoBase
        Public Property ifjf As InfoBase
        Public Property ifcxjf As InfoBase
        Public Property ifdb As InfoBase
        Public Property bz1 As InfoBase
        Public Property je1 As InfoBase
        Public Property bz2 As InfoBase
        Public Property je2 As InfoBase
        Public Property ifdbcx As InfoBase
        Public Property ifjjcx As InfoBase
        Public Property bzbz1 As InfoBase
        Public Property bzbz2 As InfoBase
        Public Property ifdjw As InfoBase
        Public Property onlyid As InfoBase
        Public Property ifdel As InfoBase
        Public Property ifdz As InfoBase
        Public Property zkccb As InfoBase
        Public Property ifzs As InfoBase
        Public Property ifglkc As InfoBase
        Public Property ifdsljj As InfoBase
        Public Property ifjexs As InfoBase
        Public Property ifzdje As InfoBase
        Public Property ifzdjg As InfoBase
        Public Property cd As InfoBase
        Public Property pp As InfoBase
        Public Property fdl As InfoBase
        Public Property fdje As InfoBase
        Public Property tcl As InfoBase
        Public Property ifycl As InfoBase
        Public Property iftt As InfoBase
        Public Property chgmode As InfoBase
        Public Property chgtime As InfoBase
        ''' <summary>
        ''' chgmode, chgtime and chgdate are not in the numeric list, so they start as "". Unlike
        ''' xsInfo and xsfkInfo, this class has no method that stamps them.
        ''' </summary>
        Public Property chgdate As InfoBase
    End Class

    ''' <summary>
    ''' One line of the sales table xs: a sold item, a cash discount or an IC card top-up.
    ''' </summary>
    <Serializable()> Public Class xsInfo
        Inherits TableInfoBase
        ''' <summary>
        ''' As in sc0Info, the base constructor fills every column below, so SetDateTime and
        ''' getOldJe can use chgdate, chgtime, xsje and zkje on a new row.
        ''' </summary>
        Public Sub New()
            ' The list repeats the price and quantity columns shared with sc0Info (jhj, lsj,
            ' pjjhj, fdl and the rest) and adds the line's own amounts xssl, xsdj, xsje, zkje and
            ' dcje1. Columns such as xh or lsh are absent, so they start as "".
            MyBase.New("xs", "xssl,xsdj,xsje,zkje,jhj,dxj,pfj,lsj,hyj,hcj,sl,kcsl,dssl,pjjhj,tbcb,kdl,fdl,fdje,tcl,bf,spzbj,dcje1")
        End Sub
        ''' <summary>Stamps chgdate and chgtime with the local date and time.</summary>
        Public Sub SetDateTime()
            ' Both values are stored as text in fixed patterns: year-month-day joined by hyphens,
            ' and a 24-hour clock with seconds. They replace whatever the columns held.
            chgdate.value = Format(Date.Now, "yyyy-MM-dd")
            chgtime.value = Format(Date.Now, "HH:mm:ss")
        End Sub
        ''' <summary>The line amount before its discount (xsje less zkje), as text.</summary>
        Public Function getOldJe() As String
            ' CDec converts whatever each column holds: 0D on a new row, a number Convert copied
            ' from a DataRow, or text parsed in the current culture. Text that is not a number
            ' makes it throw. With xsje 18.5 and zkje 1.5 the result is "17.0", because Decimal
            ' keeps the scale. ToString uses the current culture, so the separator may differ from
            ' the invariant form InsertString writes.
            Return (CDec(xsje.value) - CDec(zkje.value)).ToString()
        End Function
        Public Property ny As InfoBase
        Public Property ym As InfoBase
        Public Property yy As InfoBase
        Public Property sc As InfoBase
        Public Property jqh As InfoBase
        Public Property sky As InfoBase
        Public Property lsh As InfoBase
        Public Property xh As InfoBase
        Public Property ctime As InfoBase
        ''' <summary>
        ''' These are the two columns SetDateTime writes. A row that is never stamped keeps "" in
        ''' both, and InsertString writes them as empty quoted strings.
        ''' </summary>
        Public Property chgdate As InfoBase
        Public Property chgtime As InfoBase
        ''' <summary>
        ''' If a caller passes onlyid as sKey to InsertString, an empty onlyid gets a new GUID,
        ''' which is also kept in this object. That GUID is in the hyphenated form, unlike the 32
        ''' plain digits of GetS.GetUniqueId.
        ''' </summary>
        Public Property onlyid As InfoBase
        Public Property saleid As InfoBase
        Public Property bz As InfoBase
        Public Property spno As InfoBase
        Public Property tm As InfoBase
        Public Property flno As InfoBase
        Public Property mc As InfoBase
        Public Property longmc As InfoBase
        Public Property spgg As InfoBase
        Public Property dw As InfoBase
        Public Property mrcs As InfoBase
        Public Property lcid As InfoBase
        Public Property bmid As InfoBase
        Public Property gz As InfoBase
        Public Property spsx As InfoBase
        Public Property ifkd As InfoBase
        Public Property ifzy As InfoBase
        Public Property ifsx As InfoBase
        Public Property ifzz As InfoBase
        Public Property ifyc As InfoBase
        Public Property bzbz1 As InfoBase
        Public Property bzbz2 As InfoBase
        Public Property ifdel As InfoBase
        Public Property cd As InfoBase
        Public Property pp As InfoBase
        Public Property fph As InfoBase
        Public Property vip As InfoBase
        Public Property vipsx As InfoBase
        Public Property wl As InfoBase
        Public Property dcsm1 As InfoBase
        Public Property dcsm2 As InfoBase
        Public Property zksm As InfoBase
        ''' <summary>
        ''' From here down the columns are numeric and start at 0D. InsertString still writes each
        ''' one as a quoted literal in invariant form, so 17.5 becomes '17.5' whatever the till's
        ''' culture.
        ''' </summary>
        Public Property xssl As InfoBase
        Public Property xsdj As InfoBase
        Public Property xsje As InfoBase
        Public Property zkje As InfoBase
        Public Property jhj As InfoBase
        Public Property dxj As InfoBase
        Public Property pfj As InfoBase
        Public Property lsj As InfoBase
        Public Property hyj As InfoBase
        Public Property hcj As InfoBase
        Public Property sl As InfoBase
        Public Property kcsl As InfoBase
        Public Property dssl As InfoBase
        Public Property pjjhj As InfoBase
        Public Property tbcb As InfoBase
        Public Property kdl As InfoBase
        Public Property fdl As InfoBase
        Public Property fdje As InfoBase
        Public Property tcl As InfoBase
        Public Property bf As InfoBase
        Public Property spzbj As InfoBase
        Public Property dcje1 As InfoBase
    End Class

    ''' <summary>
    ''' One payment of a sale, table xsfk.
    ''' </summary>
    <Serializable()> Public Class xsfkInfo
        Inherits TableInfoBase
        ''' <summary>
        ''' Every column is filled here before SetDateTime can be called on a new payment.
        ''' </summary>
        Public Sub New()
            ' Only fkje, zqje and otherj3 start at 0D. Every other payment column, including the
            ' ids and trade numbers, starts as "", and Convert resets it to "" on DBNull.
            MyBase.New("xsfk", "fkje,zqje,otherj3")
        End Sub
        ''' <summary>Stamps chgdate and chgtime with the local date and time.</summary>
        Public Sub SetDateTime()
            ' The stamping matches xsInfo.SetDateTime but writes this payment row's own chgdate
            ' and chgtime.
            chgdate.value = Format(Date.Now, "yyyy-MM-dd")
            chgtime.value = Format(Date.Now, "HH:mm:ss")
        End Sub
        Public Property ny As InfoBase
        Public Property ym As InfoBase
        Public Property yy As InfoBase
        Public Property sc As InfoBase
        Public Property jqh As InfoBase
        Public Property sky As InfoBase
        Public Property lsh As InfoBase
        Public Property ctime As InfoBase
        Public Property chgdate As InfoBase
        Public Property chgtime As InfoBase
        Public Property onlyid As InfoBase
        Public Property saleid As InfoBase
        Public Property fkid As InfoBase
        Public Property fkfs As InfoBase
        Public Property fkxx As InfoBase
        Public Property out_trade_no As InfoBase
        Public Property trade_no As InfoBase
        Public Property payer As InfoBase
        Public Property backjeonlyid As InfoBase
        Public Property paymode As InfoBase
        Public Property vip As InfoBase
        Public Property vipsx As InfoBase
        Public Property fkje As InfoBase
        Public Property zqje As InfoBase
        Public Property otherj3 As InfoBase
    End Class

    ''' <summary>
    ''' One promotion or discount state of a sale line, table XsState; SaveToMdbAll fills it by name from M_SaleStateItem.
    ''' </summary>
    <Serializable()> Public Class xsstateInfo
        Inherits TableInfoBase
        Public Sub New()
            ' The table name is kept in mixed case, and InsertString writes it exactly as given
            ' when the caller passes no table name. The numeric list covers value and each old/new
            ' pair of amount, quantity and price, so a new state row holds 0D in all of them.
            MyBase.New("XsState", "indexid,value,oldje,newje,oldsl,newsl,oldlsj,newlsj,zkl,usesl,xpointsl,xpointindex,addmoney")
        End Sub
        Public Property onlyid As InfoBase
        Public Property parentonlyid As InfoBase
        Public Property ny As InfoBase
        Public Property skj As InfoBase
        Public Property sc As InfoBase
        Public Property sky As InfoBase
        Public Property lsh As InfoBase
        Public Property indexid As InfoBase
        Public Property id As InfoBase
        Public Property cxmode As InfoBase
        Public Property cxlx As InfoBase
        Public Property ms As InfoBase
        Public Property xpms As InfoBase
        ''' <summary>
        ''' This column is itself named value, so its column object is row.value and its content is
        ''' row.value.value. Being in the numeric list, it starts at 0D.
        ''' </summary>
        Public Property value As InfoBase
        Public Property oldje As InfoBase
        Public Property newje As InfoBase
        Public Property oldsl As InfoBase
        Public Property newsl As InfoBase
        Public Property oldlsj As InfoBase
        Public Property newlsj As InfoBase
        Public Property zkl As InfoBase
        Public Property usesl As InfoBase
        Public Property xpointsl As InfoBase
        Public Property xpointindex As InfoBase
        Public Property addmoney As InfoBase
        Public Property other2 As InfoBase
        Public Property chgmode As InfoBase
        Public Property chgdate As InfoBase
        Public Property chgtime As InfoBase
        ''' <summary>
        ''' csttime_id is not in the numeric list, so it starts as "", and a DBNull read by Convert
        ''' leaves it as "".
        ''' </summary>
        Public Property csttime_id As InfoBase
    End Class

End Namespace
