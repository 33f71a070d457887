Option Explicit On
Imports VipTableInfo.Yw_ListsInfo
''' <summary>
''' Each instance records one price change on a sale line. Id picks the kind of change, the price,
''' amount and quantity fields hold the before and after values, and Value holds the signed
''' difference. The Ms getter builds the screen text from these fields and, as it goes, rewrites
''' XpMs with the shorter receipt text. Because the class is serializable, any non-Nothing oLyClass
''' or VipItem must also be serializable for binary serialization to succeed.
''' </summary>
<System.Serializable()> _
Public Class StateItemBase
 
#Region "ExteMsgItem 注册的用于扩展MSG的类"
    ''' <summary>
    ''' Only the Ms getter writes this, and only for the cstTime case, where it stores whichever
    ''' {CstTime=...} tag it found in the stored text. It stays empty until then.
    ''' </summary>
    Public Property cstTime_Cx_Mode As String = ""
    Public Property other2 As String = ""
    Private _chgMod As String = "N"
    Private _chgMode As String = "N"
    Public Property ChgMod As String
        Get
            Return _chgMod
        End Get
        Set(value As String)
            _chgMod = value
        End Set
    End Property
    Public Property ChgMode As String
        Get
            Return _chgMode
        End Get
        Set(value As String)
            _chgMode = value
        End Set
    End Property
    ''' <summary>
    ''' ChgDate and ChgTime are filled from the local clock when the object is created, as
    ''' year-month-day and 24-hour time. Changing the line later does not update them.
    ''' </summary>
    Public Property ChgDate As String = Format(Date.Now, "yyyy-MM-dd")
    Public Property ChgTime As String = Format(Date.Now, "HH:mm:ss")
    Private _Onlyid As String = ""
    Public Property OnlyId As String
        Get
            Return _Onlyid
        End Get
        Set(value As String)
            _Onlyid = value
        End Set
    End Property
    Public Property ParentOnlyid As String = ""
    Public Property Ny As String = ""
    Public Property Skj As String = ""
    Public Property Sc As String = ""
    Public Property Sky As String = ""
    Public Property lsh As String = ""
#End Region

    ''' <summary>
    ''' Chains to the parameterless constructor so that every property initialiser runs before Id is
    ''' set.
    ''' </summary>
    Public Sub New(ByVal sId As XsItemState)
        Me.New()
        _Id = sId
    End Sub
    Public Sub New()

    End Sub
    Public Property GlobalCx As Boolean = False
    Public Property Indexid As Integer = 0
    Public Property AddMoney As Decimal = 0
    'CxState
    Private _CxState As XsCxState = Nothing
    Public Property CxState As XsCxState
        Get
            Return _CxState
        End Get
        Set(value As XsCxState)
            _CxState = value
        End Set
    End Property

    'Id
    Private _Id As XsItemState
    Public Property Id As XsItemState
        Get
            Return _Id
        End Get
        Set(value As XsItemState)
            _Id = value
        End Set
    End Property


    Private _CxJustShowText As String = ""
    Public Property CxjustShowText As String
        Get
            Return _CxJustShowText
        End Get
        Set(value As String)
            _CxJustShowText = value
        End Set
    End Property
    Public Property CxJustShow As Boolean = False
    Public Property CxMode As String = ""
    Public Property CxLx As String = ""
    ''' <summary>
    ''' XpointSl is the quantity threshold or position shown in the Nth-item and enough-quantity
    ''' promotion texts. UseSl is the bracketed quantity shown in every promotion text.
    ''' </summary>
    Public Property XpointIndex As Integer
    Public Property XpointSl As Decimal
    ''' <summary>
    ''' UseSl is printed with ToString, so a Decimal keeps its scale: 2.000 shows as "[2.000]", not
    ''' "[2]".
    ''' </summary>
    Public Property UseSl As Decimal = 0
    Public Property IfOnly As Boolean = False
    Public Property IfAllOnly As Boolean = False
    Private _Nzk As Decimal = 0
    ''' <summary>
    ''' ZKL is printed with ToString followed by 折, so 8.5 shows as "8.5折". Nothing in this class
    ''' scales or checks the value.
    ''' </summary>
    Public Property ZKL As Decimal
        Get
            Return _Nzk
        End Get
        Set(value As Decimal)
            _Nzk = value
        End Set
    End Property
    ''' <summary>
    ''' oldLsj and newLsj are the unit prices before and after the change. For VIPLY and VIPJG,
    ''' every read of Ms overwrites them from oLyClass.JgList.
    ''' </summary>
    Public Property oldLsj As Decimal = 0
    Public Property newLsj As Decimal = 0
    ''' <summary>
    ''' XpMs is the receipt text. It is rewritten only as a side effect of reading Ms, so read Ms
    ''' before XpMs. For ids with no branch in Ms, it keeps whatever it held before.
    ''' </summary>
    Public Property XpMs As String = ""
    ''' <summary>
    ''' For VIPLY and VIPJG, JgList is read as "old:new", and only the first two parts are used. For
    ''' example, "12.00:9.90" gives an old price of 12.00 and a new price of 9.90. A part that CDec
    ''' cannot convert throws.
    ''' </summary>
    Public oLyClass As LyClass = Nothing
    ''' <summary>
    ''' type.value supplies the member-type label in the VIP texts. The VIPZK branch reads it with
    ''' no Nothing check, so VipItem must be set before Ms is read for that case.
    ''' </summary>
    Public VipItem As VipTableInfo.Yw_ListsInfo = Nothing
    ''' <summary>
    ''' For every handled Id, the getter builds a fresh text from the current fields. The stored _Ms
    ''' is returned only for USED and for ids without a branch, and it also serves as the input to
    ''' the cstTime tag check. The setter only stores _Ms.
    ''' </summary>
    Public Property Ms As String
        Get
            Dim oMs As String = _Ms
            ' This sign convention holds throughout: a positive Value means the customer pays more
            ' (多收), a negative one less (少收), and the amount is always printed as positive. For
            ' example, Value -3.5 gives 少收 and 3.50, while Value 0 gives no label and 0.00.
            Dim DyJf As String = "多收"
            Dim DyJfText As String = ""
            ' The "######0.00" format always keeps at least one integer digit and two decimals, so
            ' 0.5 prints as 0.50.
            DyJfText = Format(Value, "######0.00")
            If Value < 0 Then DyJf = "少收" : DyJfText = Format(0 - Value, "######0.00")
            If Value = 0 Then DyJf = "" : DyJfText = "0.00"
            Select Case Id
                Case XsItemState.VIPLY
                    If oLyClass IsNot Nothing Then
                        oldLsj = CDec(oLyClass.JgList.Split(CChar(":"))(0))
                        newLsj = CDec(oLyClass.JgList.Split(CChar(":"))(1))
                        oMs = "(领)" + VipItem.type.value + ": 原价" + Format(oldLsj, "######0.00") + " 新价" + Format(newLsj, "######0.00") + "元 " + DyJf + DyJfText + "元"
                        _XpMs = VipItem.type.value + ":" + Format(oldLsj, "######0.00") + "->" + Format(newLsj, "######0.00") + DyJf + DyJfText
                    Else
                        oMs = "(领)Nothing"
                        _XpMs = "(领)Nothing"
                    End If

                ' The IC member-price text uses oldLsj and newLsj exactly as the caller set them;
                ' nothing is read from oLyClass here.
                Case XsItemState.IC_VIPJG
                    oMs = "(ICVIP): 原价" & Format(oldLsj, "######0.00") & " 新价" & Format(newLsj, "######0.00") & "元 " & DyJf & DyJfText & "元"
                    _XpMs = "IC会员价:" & Format(oldLsj, "######0.00") & "->" & Format(newLsj, "######0.00") & " " & DyJf & DyJfText
                Case XsItemState.VIPJG
                    If oLyClass IsNot Nothing Then
                        oldLsj = CDec(oLyClass.JgList.Split(CChar(":"))(0))
                        newLsj = CDec(oLyClass.JgList.Split(CChar(":"))(1))
                        oMs = "(VIP)" + VipItem.type.value + ": 原价" + Format(oldLsj, "######0.00") + " 新价" + Format(newLsj, "######0.00") + "元 " + DyJf + DyJfText + "元"
                        _XpMs = VipItem.type.value + ":" + Format(oldLsj, "######0.00") + "->" + Format(newLsj, "######0.00") + " " + DyJf + DyJfText

                    Else
                        oMs = "(价)Nothing"
                        _XpMs = "(价)Nothing"
                    End If

                Case XsItemState.VIPZK
                    oMs = "(Vip)" + VipItem.type.value + ":" + ZKL.ToString + "折 " + DyJf + DyJfText + "元"
                    _XpMs = "(Vip)" + VipItem.type.value + ":" + ZKL.ToString + "折 " + DyJf + DyJfText

                ' One branch covers three percentage discounts. The Ifs on Id choose the label,
                ' and only the IC case has its own receipt wording.
                Case XsItemState.DPBFBZK, XsItemState.XJBFBZK, XsItemState.IC_DPBFBZK
                    If Id = XsItemState.IC_DPBFBZK Then oMs = "IC会员折扣:" & ZKL.ToString & "折 " & DyJf & DyJfText & "元" : _XpMs = "IC折扣:" & ZKL.ToString & "折 " & DyJf & DyJfText
                    If Id = XsItemState.DPBFBZK Then oMs = "单品百分比折扣(百分比优惠):" & ZKL.ToString & "折 " & DyJf & DyJfText & "元" : _XpMs = "折扣:" & ZKL.ToString & "折 " & DyJf & DyJfText
                    If Id = XsItemState.XJBFBZK Then oMs = "小计百分比折扣(百分比优惠):" & ZKL.ToString & "折 " & DyJf & DyJfText & "元" : _XpMs = "折扣:" & ZKL.ToString & "折 " & DyJf & DyJfText

                Case XsItemState.DPJEZK
                    oMs = "单品金额优惠(金额优惠):" & DyJf & DyJfText & "元" : _XpMs = "优惠:" & DyJf & DyJfText
                ' The 少收 or 多收 label comes from comparing the two prices, but the printed amount
                ' comes from Value, negated when the price fell. For example, old 10, new 8 and
                ' Value -2 give "少收:2.00元". When the new price is higher, the receipt shows only
                ' 指定价格.
                Case XsItemState.DPZDJG
                    Dim sValue As String = "0.00"
                    If oldLsj > newLsj Then sValue = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & sValue
                    If oldLsj < newLsj Then sValue = Format(Value, "######0.00") & "元" : DyJf = "多收:" & sValue
                    If oldLsj = newLsj Then DyJf = "无差价"
                    oMs = "优惠到新价格:原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                    If oldLsj < newLsj Then
                        _XpMs = "指定价格"
                    Else
                        _XpMs = Format(oldLsj, "######0.00") & "->" & Format(newLsj, "######0.00") & " " & DyJf
                    End If

                ' Uses the same layout and receipt rules as the specified-price case, with the
                ' online flash-sale label instead.
                Case XsItemState.flash_Vou
                    Dim sValue As String = "0.00"
                    If oldLsj > newLsj Then sValue = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & sValue
                    If oldLsj < newLsj Then sValue = Format(Value, "######0.00") & "元" : DyJf = "多收:" & sValue
                    If oldLsj = newLsj Then DyJf = "无差价"
                    oMs = "【线上抢购】:原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                    If oldLsj < newLsj Then
                        _XpMs = "指定价格"
                    Else
                        _XpMs = Format(oldLsj, "######0.00") & "->" & Format(newLsj, "######0.00") & " " & DyJf
                    End If

                ' newJe is shown as the new line amount, followed by the signed difference taken
                ' from Value.
                Case XsItemState.DPZDJE
                    oMs = "单品指定金额:新金额" & Format(newJe, "######0.00") & "元" & DyJf & DyJfText & "元"
                    _XpMs = "优惠:" & Format(newJe, "######0.00") & " " & DyJf & DyJfText
                ' The amount and both quantities are shown with four decimals, so a quantity of
                ' 1.5 prints as 1.5000. The receipt text is fixed.
                Case XsItemState.DPZDJECHGXSSL
                    oMs = "单品指定金额:新金额" & Format(newJe, "######0.0000") & "数量由原来的" & Format(oldSl, "######0.0000") & "改变为" & Format(newSl, "######0.0000")
                    _XpMs = "单品指定金额"
                ' Unlike the other price cases, the difference here is computed from the two
                ' prices rather than taken from Value. For example, old 10 and new 8.5 give
                ' "少收:1.50元".
                Case XsItemState.DPZDPFJ
                    Dim sValue As String = "0.00"
                    If oldLsj > newLsj Then sValue = Format(oldLsj - newLsj, "######0.00") & "元" : DyJf = "少收:" & sValue
                    If oldLsj < newLsj Then sValue = Format(newLsj - oldLsj, "######0.00") & "元" : DyJf = "多收:" & sValue
                    If oldLsj = newLsj Then DyJf = "无差价"
                    oMs = "使用批发价销售:原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                    If oldLsj < newLsj Then
                        _XpMs = "批发价"
                    Else
                        _XpMs = "批发价:" & Format(oldLsj, "######0.00") & "->" & Format(newLsj, "######0.00") & "元 " & DyJf
                    End If

                ' The promotion helpers also set _XpMs. An unrecognised CxMode makes Ms return an
                ' empty string.
                Case XsItemState.Cx
                    oMs = GetCxShow()
                Case XsItemState.GloBalSale
                    oMs = GetGlobalSale()

                Case XsItemState.TmzYh
                    ' The discount prints as 0 - Value, so Value -4 shows "优惠4.00". oldSl is
                    ' printed as the quantity bought.
                    oMs = "条码组:买" + Format(oldSl, "######0.00") & "个 优惠" & Format(0 - Value, "######0.00") & "元"
                    _XpMs = "条码组:买" + Format(oldSl, "######0.00") & "个 优惠" & Format(0 - Value, "######0.00")

                ' The weighed-goods discount prints Value as it is, sign included.
                Case XsItemState.条码秤优惠
                    oMs = "散称优惠:" & Format(Value, "######0.00") & "元"
                    _XpMs = "散称优惠:" & Format(Value, "######0.00")
                Case XsItemState.cstTime
                    ' dstr holds the text assigned through the setter, so the tag check looks at
                    ' that stored text, not at the text built below.
                    Dim dstr As String = oMs
                    Dim dstr2 As String = ""

                    ' The checks ignore case and run in order, so when several tags appear, the
                    ' last one matched wins.
                    If UCase(dstr).Contains(UCase("{CstTime=第N个}")) Then cstTime_Cx_Mode = "{CstTime=第N个}"
                    If UCase(dstr).Contains(UCase("{CstTime=够数}")) Then cstTime_Cx_Mode = "{CstTime=够数}"
                    If UCase(dstr).Contains(UCase("{CstTime=够金额}")) Then cstTime_Cx_Mode = "{CstTime=够金额}"
                    If UCase(dstr).Contains(UCase("{CstTime=}")) Then cstTime_Cx_Mode = "{CstTime=}"

                    ' A Value of zero falls into the discount branch. A negative Value keeps its
                    ' minus sign, so -1.5 gives "时效价格 优惠 -1.50元".
                    If Value > 0 Then
                        oMs = "时效价格 多收 " & Format(Value, "######0.00") & "元"
                        _XpMs = "时效价格"
                    Else
                        oMs = "时效价格 优惠 " & Format(Value, "######0.00") & "元"
                        _XpMs = "时效价格优惠(" & Format(Value, "######0.00") & "元)"
                    End If

                ' For USED only the receipt text is set; Ms returns the stored _Ms.
                Case XsItemState.USED
                    _XpMs = "参与优惠活动"
            End Select
            Return oMs
        End Get
        Set(value As String)
            _Ms = value
        End Set
    End Property
    Public Property CxJustShowByMeetCx As Boolean = False
    ''' <summary>
    ''' Builds whole-order promotion text only when CxMode is GLOBAL, in any letter case. For any
    ''' other mode it returns "" and leaves _XpMs untouched. The screen and receipt texts are
    ''' identical.
    ''' </summary>
    Private Function GetGlobalSale() As String
        Dim rMsg As String = "", XpMs As String = ""
        Select Case UCase(CxMode)
            Case "GLOBAL"
                If CxLx = "赠送" Then
                    ' For a gift, a Value of 0 means free (免费赠送); any other Value is printed as
                    ' the surcharge, so 5 gives "加5.00元赠送".
                    rMsg = "【整体促销】" + CxLx + ":" + IIf(Value = 0, "(免费赠送)", "加" & Format(Value, "#####0.00") & "元赠送")
                    _XpMs = "【整体促销】" + CxLx + ":" + IIf(Value = 0, "(免费赠送)", "加" & Format(Value, "#####0.00") & "元赠送")
                Else
                    rMsg = "【整体促销】" & CxLx & ":[优惠:" & Format(Value, "######0.00") & "]"
                    _XpMs = "【整体促销】" & CxLx & ":[优惠:" & Format(Value, "######0.00") & "]"
                End If
            Case Else
        End Select
        Return rMsg
    End Function

    ''' <summary>
    ''' Chooses the promotion text by CxMode, and each branch sets rMsg and _XpMs together. An
    ''' unmatched mode returns "" with _XpMs left as it was. UCase leaves the Chinese mode names
    ''' unchanged, so they must match exactly.
    ''' </summary>
    Private Function GetCxShow() As String
        Dim rMsg As String = "", DyJf As String = ""
        Select Case UCase(CxMode)
            ' The price-cut modes choose the label by comparing prices and print the amount from
            ' Value, the same way Ms does.
            Case "本身降价"
                Dim DyJfText2 As String = "0.00"
                If oldLsj > newLsj Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & DyJfText2
                If oldLsj < newLsj Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldLsj = newLsj Then DyJf = "无差价"
                rMsg = "促销(本身降价):[" & UseSl.ToString & "]原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                _XpMs = "降价促销:[" & UseSl.ToString & "]原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf

            Case "其他降价"
                Dim DyJfText2 As String = "0.00"
                If oldLsj > newLsj Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & DyJfText2
                If oldLsj < newLsj Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldLsj = newLsj Then DyJf = "无差价"
                ' When CxJustShow is set, only the condition text CxjustShowText is shown, and the
                ' receipt prints that text alone without any prices.
                If CxJustShow = False Then
                    rMsg = "促销(其他降价):[" & UseSl.ToString & "]原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                    _XpMs = "促销降价:[" & UseSl.ToString & "]原价" & Format(oldLsj, "######0.00") & "新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                Else
                    rMsg = "其他降价依赖条件:[" & UseSl.ToString & "]" & CxjustShowText
                    _XpMs = CxjustShowText
                End If

            Case "赠送"
                Dim sText As String = ""
                ' A non-zero AddMoney means the gift needs an extra payment, which is printed
                ' before the item's original price.
                If AddMoney <> 0 Then
                    sText = "加[" & Format(AddMoney, "######0.00") & "]元之后赠送本商品[原价:" & Format(oldLsj, "######0.00") & "]"
                Else
                    sText = "赠送本商品[原价:" & Format(oldLsj, "######0.00") & "]"
                End If
                ' As with 其他降价, CxJustShow swaps the gift description for the condition text on
                ' both screen and receipt.
                If CxJustShow = False Then
                    rMsg = "促销(赠送商品):[" & UseSl.ToString & "]" & sText
                    _XpMs = "赠送:[" & UseSl.ToString & "]" & sText
                Else
                    rMsg = "赠送商品依赖条件:[" & UseSl.ToString & "]" & CxjustShowText
                    _XpMs = CxjustShowText
                End If

            ' Here XpointSl is the position N of the discounted item; for example, 3 prints
            ' "第[3]个".
            Case "第N个降价"
                Dim DyJfText2 As String = "0.00"
                If oldLsj > newLsj Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & DyJfText2
                If oldLsj < newLsj Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldLsj = newLsj Then DyJf = "无差价"
                rMsg = "促销(第N个降价):[" & UseSl.ToString & "]第[" & XpointSl.ToString & "]个[原价:" & Format(oldLsj, "######0.00") & "]新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                _XpMs = "促销:[" & UseSl.ToString & "]第[" & XpointSl.ToString & "]个[原价:" & Format(oldLsj, "######0.00") & "]新价" & Format(newLsj, "######0.00") & "元 " & DyJf

            ' Here XpointSl is the quantity that has been reached, which brings the lower price
            ' for all items.
            Case "够数全降价"
                Dim DyJfText2 As String = "0.00"
                If oldLsj > newLsj Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "少收:" & DyJfText2
                If oldLsj < newLsj Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldLsj = newLsj Then DyJf = "无差价"
                rMsg = "促销(够数全降价):[" & UseSl.ToString & "]已买够[" & XpointSl.ToString & "]个[原价:" & Format(oldLsj, "######0.00") & "]新价" & Format(newLsj, "######0.00") & "元 " & DyJf
                _XpMs = "促销:[" & UseSl.ToString & "]已买够[" & XpointSl.ToString & "]个[原价:" & Format(oldLsj, "######0.00") & "]新价" & Format(newLsj, "######0.00") & "元 " & DyJf

            ' This mode and 整体优惠 compare the line amounts oldJe and newJe instead of unit prices,
            ' and label a saving as 可省.
            Case "够数变金额"
                Dim DyJfText2 As String = "0.00"
                If oldJe > newJe Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "可省:" & DyJfText2
                If oldJe < newJe Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldJe = newJe Then DyJf = "无差价"
                rMsg = "促销(够数变金额):[" & UseSl.ToString & "]买够[" & XpointSl.ToString & "]个" & DyJf
                _XpMs = "促销:[" & UseSl.ToString & "]买够[" & XpointSl.ToString & "]个" & DyJf

            Case "整体优惠"
                Dim DyJfText2 As String = "0.00"
                If oldJe > newJe Then DyJfText2 = Format(-Value, "######0.00") & "元" : DyJf = "可省:" & DyJfText2
                If oldJe < newJe Then DyJfText2 = Format(Value, "######0.00") & "元" : DyJf = "多收:" & DyJfText2
                If oldJe = newJe Then DyJf = "无差价"
                rMsg = "促销(整体优惠):[" & UseSl.ToString & "]" & DyJf
                _XpMs = "促销:[" & UseSl.ToString & "]" & DyJf


            ' Uses the same wording as GetGlobalSale, but without the 【整体促销】 prefix.
            Case "GLOBAL"
                If CxLx = "赠送" Then
                    rMsg = CxLx + ":" + IIf(Value = 0, "(免费赠送)", "加" & Format(Value, "#####0.00") & "元赠送")
                    _XpMs = CxLx + ":" + IIf(Value = 0, "(免费赠送)", "加" & Format(Value, "#####0.00") & "元赠送")
                Else
                    rMsg = CxLx & ":[优惠:" & Format(Value, "######0.00") & "]"
                    _XpMs = CxLx & ":[优惠:" & Format(Value, "######0.00") & "]"
                End If

            Case Else
        End Select


        Return rMsg
    End Function


    Private _oldJe As Decimal = 0
    Public Property oldJe As Decimal
        Get
            Return _oldJe
        End Get
        Set(value As Decimal)
            _oldJe = value
        End Set
    End Property
    Private _newJe As Decimal = 0
    Public Property newJe As Decimal
        Get
            Return _newJe
        End Get
        Set(value As Decimal)
            _newJe = value
        End Set
    End Property
    Private _Value As Decimal = 0
    Public Property Value As Decimal
        Get
            Return _Value
        End Get
        Set(value As Decimal)
            _Value = value
        End Set
    End Property
    Private _NewValue As Decimal
    ''' <summary>
    ''' Each read returns oldJe plus Value, so an old amount of 20 with a Value of -3 reads as 17.
    ''' </summary>
    Public Property NewValue As Decimal
        Get
            Return _oldJe + _Value
        End Get
        Set(value As Decimal)

        End Set
    End Property
    Private _newSl As Decimal = 0
    ''' <summary>
    ''' newSl appears only in the DPZDJECHGXSSL text, as the new quantity.
    ''' </summary>
    Public Property newSl As Decimal
        Get
            Return _newSl
        End Get
        Set(value As Decimal)
            _newSl = value
        End Set
    End Property
    Private _oldSl As Decimal = 0
    ''' <summary>
    ''' oldSl is printed as the quantity bought in the barcode-group text and as the original
    ''' quantity in the DPZDJECHGXSSL text.
    ''' </summary>
    Public Property oldSl As Decimal
        Get
            Return _oldSl
        End Get
        Set(value As Decimal)
            _oldSl = value
        End Set
    End Property
    ''' <summary>
    ''' _Ms is whatever was last assigned through Ms. The getter returns it unchanged only when no
    ''' branch replaces it.
    ''' </summary>
    Private _Ms As String
    Private _ShowText As String = ""
    Public Property ShowText As String
        Get
            Return _ShowText
        End Get
        Set(value As String)
            _ShowText = value
        End Set
    End Property
End Class
