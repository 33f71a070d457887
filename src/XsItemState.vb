''' <summary>
''' The kinds of sale and discount a line item can carry. Values are numbered implicitly from 0 in
''' declaration order, so 条码秤优惠 is 0, TmzYh is 1, Xs is 2 and Th is 3. Inserting or moving an entry
''' changes the integer of every later one, so new kinds must be added at the end to keep existing
''' values.
''' </summary>
<Serializable()> _
    Public Enum XsItemState As Integer
        ''' <summary>
        ''' 零售单打折
        ''' </summary>
        ''' <remarks></remarks>
        条码秤优惠


        TmzYh


        ''' <summary>
        ''' 销售
        ''' </summary>
        ''' <remarks></remarks>
        Xs
        ''' <summary>
        ''' 退货
        ''' </summary>
        ''' <remarks></remarks>
        Th
        ''' <summary>
        ''' 促销
        ''' </summary>
        ''' <remarks></remarks>
        Cx
        ''' <summary>
        ''' 指定商品的总金额按一定的折扣优惠
        ''' </summary>
        ''' <remarks></remarks>
        DPJEZK
        ''' <summary>
        ''' 指定商品按一定的折扣优惠  
        ''' </summary>
        ''' <remarks></remarks>
        DPBFBZK
        ''' <summary>
        ''' 指定商品IC卡折扣
        ''' </summary>
        ''' <remarks></remarks>
        IC_DPBFBZK
        ''' <summary>
        ''' 指定商品折促价元
        ''' </summary>
        ''' <remarks></remarks>
        DPZDJG
        ''' <summary>
        ''' 指定商品折促价元
        ''' </summary>
        ''' <remarks></remarks>
        DPZDJE
        ''' <summary>
        ''' 指定商品折促价元
        ''' </summary>
        ''' <remarks></remarks>
        DPZDJECHGXSSL '改变数量的指定金额
        ''' <summary>
        ''' 指定商品赠商品
        ''' </summary>
        ''' <remarks></remarks>
        DPZDPFJ
        ''' <summary>
        ''' 现金优惠百分比折扣
        ''' </summary>
        ''' <remarks></remarks>
        XJBFBZK
        ''' <summary>
        ''' 会员折扣
        ''' </summary>
        ''' <remarks></remarks>
        VIPZK
        ''' <summary>
        ''' 会员价格
        ''' </summary>
        ''' <remarks></remarks>
        VIPJG
        ''' <summary>
        ''' IC会员价格
        ''' </summary>
        ''' <remarks></remarks>
        IC_VIPJG
        ''' <summary>
        ''' 套餐
        ''' </summary>
        ''' <remarks></remarks>
        VIPLY
        ''' <summary>
        ''' 用券或者免单券
        ''' </summary>
        ''' <remarks></remarks>
        XJQL
        ''' <summary>
        ''' 现金减钱折让
        ''' </summary>
        ''' <remarks></remarks>
        XJJEZK
        ''' <summary>
        ''' 可以全场打折
        ''' </summary>
        ''' <remarks></remarks>
        GloBalSale
        ''' <summary>
        ''' cstTime_enough_sl through cstTime_JE take the values 20 to 24, in declaration order.
        ''' </summary>
        cstTime_enough_sl 'IC_Vip_HHR 满足时间数量买赠'
        cstTime_enough_Je 'IC_Vip_HHR 满足时间金额抵现金'
        cstTime_enough_N 'IC_Vip_HHR 满足时间N次打折'
        cstTime 'IC_Vip_HHR 满足时间 按时间打几折
        cstTime_JE 'IC_Vip_HHR 满足时间按时间减金额
        ''' <summary>
        ''' flash_Vou takes the value 25.
        ''' </summary>
        flash_Vou '闪超惠用券
        ''' <summary>
        ''' USED is the last kind, with the value 26, so the enum holds 27 kinds numbered 0 to 26.
        ''' </summary>
        USED
    End Enum
