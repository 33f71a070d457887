Imports ICCard_APP

Partial Public Class XsSetInfo
	Implements IDisposable

#Region "XsUse赋值，不用保存，XsSetInfo的赋值是XsSetInfo的成员"
#End Region

	''' <summary>
	''' Resolves one template field to display text. GetPv splits sField into a tag (sBz) and a
	''' member name (sName) around the "." separator. GetReplValue then looks the value up, and the
	''' result is formatted only when dIsFormat is set and sFormat is not blank. If an exception
	''' occurs, it is logged and shown in a message box, and the value assigned so far is returned.
	''' RowAttach and sSend are not read here.
	''' </summary>
	Public Function ReplFieldValue(nForNum As Integer, RowAttach As Esc_Print._RowAttach, _
								   sField As String, dIsFormat As Boolean, sFormat As String, sDefalutValue As String, ParentBz As String, ParentForNum As Integer, _
								   sSend As String) As String
		Dim re As String = sDefalutValue
		Dim sBz As String = ""
		Dim sName As String = ""

		Try
			GetPv(sField, sBz, sName, ".")
			re = GetReplValue(nForNum, sBz, sName, sDefalutValue, ParentBz, ParentForNum, sFormat)
			' An empty resolved value is returned at once, so formatting never turns "" into a
			' formatted zero or a literal.
			If re = "" Then
				Return ""
			End If
			If dIsFormat AndAlso sFormat.Trim <> "" Then
				' Fields naming USERFORMAT skip this step because ReplGlobalValue has already
				' applied sFormat to @DateUserFormat. Formatting again would treat the finished
				' date text as input.
				If Not UCase(sField).Contains("USERFORMAT") Then
					' Numeric text goes through Val first, so "12.5" with format "0.00" becomes
					' "12.50". Non-numeric text is handed to Format unchanged.
					If IsNumeric(re) Then
						re = Format(Val(re), sFormat)
					Else
						re = Format(re, sFormat)
					End If
				End If
			End If

			Return re
		Catch ex As Exception
			WriteError(ex, "")
			MsgBox("计算数据值出问题:" & ex.Message)
		End Try
		Return re
	End Function


	''' <summary>
	''' 获取末尾的:EXT的模板应该打印的信息(and.ini文件中获取)
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function print_Ext(Optional sPrintBz As String = "EXT") As String
		' Builds the extra print block for tag sPrintBz from section 扩展打印 of
		' XsUse.Para.WcfParaSetupFile. The key print_<tag> must be non-blank and must pass
		' CheckStrInList against XsUse.Sc. The lines themselves come from print_<tag>_1,
		' print_<tag>_2 and onward, up to 100 keys.
		Dim sTemp As String = ""
		Dim sData As String = ""
		Dim sEnd As String = "_END_"
		Dim n As Integer = 1
		print_Ext = RIni(XsUse.Para.WcfParaSetupFile, "扩展打印", "print_" & sPrintBz, "")
		If print_Ext.Trim = "" Then
			Return ""
		End If

		If Not CheckStrInList(print_Ext, XsUse.Sc, 4) Then
			Return ""
		End If

		sTemp = ""
		sData = ""
		'可能由多行数据组成，需要将这几行组在一起，然后替换掉数据库的数据
		'最后非空数据，行尾加一个回车换行
		For n = 1 To 100
			' _END_ is the default returned for a missing key, so the first absent numbered key
			' ends the block.
			sTemp = RIni(XsUse.Para.WcfParaSetupFile, "扩展打印", "print_" & sPrintBz & "_" & n.ToString, sEnd)
			If sTemp = sEnd Then Exit For

			' Reading key n+1 ahead decides whether a line break follows. For example, if _1=A and
			' _2=B exist and _3 is missing, the result is "A" & vbCrLf & "B", with no trailing
			' break.
			If RIni(XsUse.Para.WcfParaSetupFile, "扩展打印", "print_" & sPrintBz & "_" & (n + 1).ToString, sEnd) <> sEnd Then
				sData = sData & sTemp & vbCrLf
			Else
				sData = sData & sTemp
			End If
		Next
		If sData = "" Then
			Return ""
		Else
			' Properties and then fields of XsUse and Para fill placeholders of the form
			' {xsUse.Name} and {Para.Name}.
			repl_PropertyValue(sData, "xsUse", XsUse)
			repl_FieldValue(sData, "xsUse", XsUse)
			repl_PropertyValue(sData, "Para", XsUse.Para)
			repl_FieldValue(sData, "Para", XsUse.Para)
			' Date and time stamps are taken at the moment the block is built, not at the time of
			' sale.
			sData = ReplaceExp(sData, "{date}", Format(Date.Now, "yyyy-MM-dd"))
			sData = ReplaceExp(sData, "{time}", Format(Date.Now, "HH:mm:ss"))
			sData = ReplaceExp(sData, "{datetime}", Date.Now.ToString)
			Return sData
		End If
	End Function
	Private Function GetReplValue(nForNum As Integer, sBz As String, sName As String, sDefaultValue As String, _
								  ParentBz As String, ParentForNum As Integer, sFormat As String) As String
		' nForNum is the current loop row and must be a valid index into the collection the tag
		' reads. Every lookup that reports a missing member as "NO_DATA" ends as the default plus
		' "(Err)"; for example, a default of "0" becomes "0(Err)".
		GetReplValue = sDefaultValue

		' With no member name the field is a global expression, so the default text itself is
		' scanned for tokens such as @XsCount.
		If sName.Trim = "" Then
			GetReplValue = ReplGlobalValue(GetReplValue, sFormat)
			If GetReplValue = "NO_DATA" Then
				GetReplValue = sDefaultValue & "(Err)"
			End If

			Return GetReplValue
		End If

		Select Case UCase(sBz)
			Case "@PRINT" '打印EXT
				GetReplValue = print_Ext(sName)
			Case "@@XS"
				Select Case UCase(sName)
					Case "OLDJE"
						GetReplValue = XsItems(nForNum).Xs.getOldJe
				End Select

			Case "@XS"
				If XsItems.Count > 0 Then
					If UCase(sName) = "XSDJ" Then '是重量商品，需打印重量时，重设了xsdj的值，打印时，只替换数值，重量的标识用ost1的值
						If UCase(XsUse.Para.reSetPrintXsdj.Value) = "Y" Then '重设为重量
							GetReplValue = XsItems(nForNum).getPrintXsdj
						Else
							GetReplValue = XsItems(nForNum).Xs.xsdj.value.ToString
						End If
					Else

						GetReplValue = GetItemValue(XsItems(nForNum).Xs, sName)
					End If
				End If
			Case "@NOWXS"
				If Not NowXs Is Nothing Then
					GetReplValue = GetItemValue(NowXs.Xs, sName)
				End If
			Case "@NOWXSFK"
				If Not NowXsfk Is Nothing Then
					GetReplValue = GetItemValue(NowXsfk.Xsfk, sName)
				End If
			Case "@NOWSC0", "@NOWZSP0"
				If Not NowXs Is Nothing Then
					GetReplValue = GetItemValue(NowXs.Sc0, sName)
				End If
			' @STATE only works inside a parent loop. ParentForNum picks the sale line and nForNum
			' picks the entry in that line's M_State.
			Case "@STATE"
				If ParentBz <> "" Then
					If XsItems.Count > 0 Then
						Dim obj As M_SaleStateItem = XsItems(ParentForNum).State.M_State(nForNum)
						GetReplValue = GetPropertyValue(obj, sName)
						' A USED state entry returns the marker {NO_SHOW} in place of its value.
						If obj.Id = XsItemState.USED Then
							GetReplValue = "{NO_SHOW}"
						End If
					End If
				End If
			Case "@PARA"
				GetReplValue = GetParaItemValue(XsUse.Para, sName)
			Case "@XSUSE"
				GetReplValue = GetPropertyValue(XsUse, sName)
			Case "@XSFK"
				If XsFkItems.Count > 0 Then
					GetReplValue = GetItemValue(XsFkItems(nForNum).Xsfk, sName)
				End If
			Case "@SC0", "@ZSP0"
				If XsItems.Count > 0 Then
					GetReplValue = GetItemValue(XsItems(nForNum).Sc0, sName)
				End If
			' When both a card list entry and Xs_IC_Card exist, the IC card wins because it is
			' assigned second. Only the first entry of _SaleCardItems is ever read.
			Case "@VIP", "@CARD", "@会员"
				If _SaleCardItems.Count > 0 Then
					GetReplValue = GetVipItemValue(_SaleCardItems(0).Card, sName)
				End If
				If Xs_IC_Card IsNot Nothing Then
					GetReplValue = ReplIC_Value(sName)
				End If
			Case "@XJZK"
				If XjZkItems.Count > 0 Then
					GetReplValue = GetItemValue(XjZkItems(nForNum).XjZk, sName)
				End If
			' Unknown tags fall back to scanning the default text for global tokens.
			Case Else
				GetReplValue = ReplGlobalValue(GetReplValue, sFormat)
		End Select

		If GetReplValue = "NO_DATA" Then
			GetReplValue = sDefaultValue & "(Err)"
		End If
	End Function
	Public Function ReplIC_Value(sName As String) As String
		' Only ID and MC are mapped; any other name yields "".
		Select Case UCase(sName)
			Case "ID"
				ReplIC_Value = Xs_IC_Card.vipInfo.vipId
			Case "MC"
				ReplIC_Value = Xs_IC_Card.vipInfo.vipMc
			Case Else
				ReplIC_Value = ""
		End Select
	End Function
	Public Function ReplGlobalValue(sValue As String, sFormat As String) As String
		' Replaces sale-wide tokens in sValue with totals from Hjje and with the current time.
		' @Xjje and @Xsje both take the HjMode.XS total. @SumYhje is the sum of the ZK and XJZK
		' totals.
		ReplGlobalValue = sValue
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@XsCount", XsItems.Count.ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@XsfkCount", XsFkItems.Count.ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@Sumxsje", Hjje(XsSetInfo.HjMode.OLDXSHJ).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@Xjje", Hjje(XsSetInfo.HjMode.XS).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@Xsje", Hjje(XsSetInfo.HjMode.XS).ToString) '新增Xsje
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@NoZkxs", Hjje(XsSetInfo.HjMode.NoZkXs).ToString) '新增非商品折扣后的金额
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@SumYhje", (Me.Hjje(XsSetInfo.HjMode.ZK) + Me.Hjje(XsSetInfo.HjMode.XJZK)).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@Xjje", Hjje(XsSetInfo.HjMode.XS).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@fkje", Hjje(XsSetInfo.HjMode.SK).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@zqje", Hjje(XsSetInfo.HjMode.ZQ).ToString)
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@NowDateTime", Format(Date.Now, "yyyy-MM-dd HH:mm:ss"))
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@NowTime", Format(Date.Now, "HH:mm:ss"))
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@NowDateLong", Format(Date.Now, "yyyy年MM月dd日 HH时mm分ss秒  dddd"))
		ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@NowDate", Format(Date.Now, "yyyy-MM-dd"))

		' @DateUserFormat formats the current time with the caller's sFormat, so "yyyy/MM/dd"
		' gives a date with slashes. With a blank sFormat the token is left untouched.
		If sFormat.Trim <> "" Then
			ReplGlobalValue = ReplaceExp(ReplGlobalValue, "@DateUserFormat", Format(Date.Now, sFormat))
		End If


		Return ReplGlobalValue
	End Function

	Public Function GetForNum(RowAttach As Esc_Print._RowAttach, nForBz As String, ParentBz As String, ParentForNum As Integer) As Integer
		' Returns the loop bound for a repeat block named nForBz. For XS, XSFK and STATE this is
		' the highest index, so three sale lines give 2. A missing or blank tag gives 0, which is
		' a single pass. CARD and unknown tags keep -1.
		GetForNum = -1
		If nForBz Is Nothing Then
			Return 0
		End If
		If nForBz.Trim = "" Then
			Return 0
		End If

		Select Case UCase(nForBz)
			Case "XS"
				GetForNum = XsItems.Count - 1
			Case "XSFK"
				GetForNum = XsFkItems.Count - 1
			Case "STATE"
				If ParentBz.Trim <> "" Then
					GetForNum = GetSonForNum(nForBz, ParentBz, ParentForNum)
				End If
			Case "CARD"
			Case "XJZK"
				GetForNum = XjZkItems.Count - 1
		End Select
	End Function

	Public Function GetSonForNum(nForBz As String, ParentBz As String, ParentForNum As Integer)
		' Like GetForNum but for nested loops. For STATE the bound is the highest index in M_State
		' of the sale line at ParentForNum. It stays -1 when there are no sale lines.
		GetSonForNum = -1
		If nForBz Is Nothing Then
			Return 0
		End If
		If nForBz.Trim = "" Then
			Return 0
		End If

		Select Case UCase(nForBz)
			Case "XS"
				GetSonForNum = XsItems.Count - 1
			Case "XSFK"
				GetSonForNum = XsFkItems.Count - 1
			Case "STATE"
				If XsItems.Count > 0 Then
					GetSonForNum = XsItems(ParentForNum).State.M_State.Count - 1
				End If
			Case "CARD"

		End Select
	End Function

	Public Function make_FRX_Print_Data_Stru(printerTemplate As String) As DataSet '生成FRX对应的XML数据结构
		' The structure file sits beside the template and has the same base name, so C:\t\rcpt.frx
		' reads C:\t\rcpt.config. If that file is absent the method returns Nothing rather than an
		' empty DataSet.
		Dim printTemplatFileName As String = IO.Path.GetFileNameWithoutExtension(printerTemplate)
		Dim printStruFile As String = printTemplatFileName & ".config"
		Dim parentPath As String = My.Computer.FileSystem.GetParentPath(printerTemplate)
		Dim iniStruFile As String = parentPath & "\" & printStruFile
		Dim dset As New DataSet
		If Not My.Computer.FileSystem.FileExists(iniStruFile) Then
			Return Nothing
		End If
		Dim ineFile As New IniGale.IniGale
		Dim sBz As String = ""
		Dim sChkBz As String = ""
		ineFile.Load(iniStruFile, False)
		Dim s As IniGale.IniGale.IniSection = ineFile.GetSection("tables")
		If s IsNot Nothing Then
			' Only keys named <name>_Fields create tables. A key without "_" makes Split(1) throw.
			' Sections tables, paras and fixparas produce tables named Table_<name>, Para_<name>
			' and FixPara_<name>.
			For Each key As IniGale.IniGale.IniSection.IniKey In s.Keys
				sBz = key.Name.Split("_")(0)
				sChkBz = key.Name.Split("_")(1)
				If UCase(sChkBz) = UCase("Fields") Then
					AddTable("Table", dset, sBz, key.Value)
				End If
			Next
		End If
		s = ineFile.GetSection("paras")
		If s IsNot Nothing Then
			For Each key As IniGale.IniGale.IniSection.IniKey In s.Keys
				sBz = key.Name.Split("_")(0)
				sChkBz = key.Name.Split("_")(1)
				If UCase(sChkBz) = UCase("Fields") Then
					AddTable("Para", dset, sBz, key.Value)
				End If
			Next
		End If
		s = ineFile.GetSection("fixparas")
		If s IsNot Nothing Then
			For Each key As IniGale.IniGale.IniSection.IniKey In s.Keys
				sBz = key.Name.Split("_")(0)
				sChkBz = key.Name.Split("_")(1)
				If UCase(sChkBz) = UCase("Fields") Then
					AddTable("FixPara", dset, sBz, key.Value)
				End If
			Next
		End If

		Return dset
	End Function
	Private Sub AddTable(sBz As String, ByRef dset As DataSet, sTablename As String, sFieldList As String)
		' sFieldList is a comma list of name=caption entries, and every column is typed String. An
		' entry without "=" throws when its caption is read.
		Dim dtab As New DataTable
		Dim sFieldName As String = ""
		Dim sCaption As String = ""
		Dim sFieldType As String = ""
		Dim typ As Type = Nothing
		dtab.TableName = sBz & "_" & sTablename
		Dim dcol As DataColumn
		Dim sFields() As String = sFieldList.Split(",")
		For Each item As String In sFields
			sFieldName = item.Split("=")(0)
			sCaption = item.Split("=")(1)
			dcol = New DataColumn
			dcol.ColumnName = sFieldName
			dcol.DataType = GetType(String)
			dcol.Caption = sCaption
			dtab.Columns.Add(dcol)
		Next
		'添加的是否为Fixpara,固定参数表的数据填充
		If UCase(sBz) = UCase("fixpara") Then
			Dim dr As DataRow = dtab.NewRow
			If UCase(sTablename) = "PARA" Then
				Make_XsPara_ToFRX(dtab, sTablename)

			Else
				MakeFix_Ms(dr, sFieldList)
			End If
			dtab.Rows.Add(dr)
			dtab.AcceptChanges()
		End If


		dset.Tables.Add(dtab)
	End Sub
	Private Sub MakeFix_Ms(ByRef oNewRow As DataRow, sFieldList As String)
		' Each entry must have three parts. For example, "shop=Shop=Main" sets column shop to
		' "Main".
		Dim sFieldValue As String = ""
		Dim sField As String = ""
		Dim sFields() As String = sFieldList.Split(",")
		For Each item As String In sFields
			sField = item.Split("=")(0)
			sFieldValue = item.Split("=")(2)
			oNewRow(sField) = sFieldValue
		Next
	End Sub

	Private Function GetItemType(obj As Object, sName As String) As Type
		' Returns the runtime type of the InfoBase value held in property sName, or Nothing when
		' there is no such property.
		GetItemType = Nothing
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo

		obj_Type = obj.[GetType]()

		objOneProp = obj_Type.GetProperty(sName, Reflection.BindingFlags.Public Or _
			Reflection.BindingFlags.Instance Or _
			Reflection.BindingFlags.IgnoreCase)
		If objOneProp Is Nothing Then
			Return GetItemType
		End If
		Dim iv As seaPosTableInfo.InfoBase = objOneProp.GetValue(obj, Nothing)
		Return iv.value.GetType
	End Function
	Private Function GetItemValue(obj As Object, sName As String) As String
		' Finds a public instance property case-insensitively, reads it as a
		' seaPosTableInfo.InfoBase and returns its value as text. "NO_DATA" signals a missing
		' property, and GetReplValue turns that into an error default.
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo

		obj_Type = obj.[GetType]()

		objOneProp = obj_Type.GetProperty(sName, Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)

		If objOneProp Is Nothing Then
			Return "NO_DATA"
		End If
		Dim iv As seaPosTableInfo.InfoBase = objOneProp.GetValue(obj, Nothing)

		Return iv.value.ToString

	End Function
	Private Function GetVipItemValue(obj As Object, sName As String) As String
		' Same lookup as GetItemValue, but the property holds a VipTableInfo.InfoBase.
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo

		obj_Type = obj.[GetType]()

		objOneProp = obj_Type.GetProperty(sName, Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)

		If objOneProp Is Nothing Then
			Return "NO_DATA"
		End If
		Dim iv As VipTableInfo.InfoBase = objOneProp.GetValue(obj, Nothing)

		Return iv.value.ToString

	End Function

	Private Function GetParaItemValue(obj As Object, sName As String) As String
		' Same lookup, but the property holds a ParaInfoClass.ParaItem. The returned string is
		' built from the item's characters.
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo

		obj_Type = obj.[GetType]()

		objOneProp = obj_Type.GetProperty(sName, Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)

		If objOneProp Is Nothing Then
			Return "NO_DATA"
		End If
		Dim iv As ParaInfoClass.ParaItem = objOneProp.GetValue(obj, Nothing)

		Return New String(iv.Value.ToCharArray)

	End Function
	Private Function GetPropertyValue(obj As Object, sName As String) As String
		' Returns the property's own ToString, with no wrapper type expected.
		Dim re As String = ""
		Dim sTemp As String = ""
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo

		obj_Type = obj.[GetType]()

		objOneProp = obj_Type.GetProperty(sName, Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)

		If objOneProp Is Nothing Then
			Return "NO_DATA"
		End If
		sTemp = objOneProp.GetValue(obj, Nothing).ToString
		Return sTemp

	End Function
	Private Function GetFieldValue(obj As Object, sName As String) As String
		' Field counterpart of GetPropertyValue, returning "NO_DATA" when the field does not
		' exist.
		Dim sTemp As String = ""

		Dim obj_Type As System.Type
		Dim objOneField As System.Reflection.FieldInfo

		obj_Type = obj.[GetType]()

		' 获取有关此 sName 的信息。
		objOneField = obj_Type.GetField(sName, Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)


		'' 独立地检查是否获取了有关指定字段的信息。
		If objOneField Is Nothing Then
			Return "NO_DATA"
		End If
		sTemp = objOneField.GetValue(obj).ToString
		Return sTemp

	End Function

	''' <summary>
	''' 替换类的所有属性
	''' </summary>
	''' <param name="sString"></param>
	''' <param name="className"></param>
	''' <param name="obj">正常是变量名</param>
	''' <remarks></remarks>
	Public Sub repl_PropertyValue(ByRef sString As String, className As String, obj As Object)
		' Replaces {className.PropertyName} for every public instance property of obj; for
		' example, className "Para" and property Shop fill {Para.Shop}. Properties whose value is
		' Nothing are skipped, so their placeholders stay in the text.
		Dim sTemp As Object = ""
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo
		obj_Type = obj.[GetType]()
		For Each objOneProp In obj_Type.GetProperties(Reflection.BindingFlags.Public Or _
		Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)

			sTemp = objOneProp.GetValue(obj, Nothing)
			If sTemp Is Nothing Then
				Continue For
			Else
				sTemp = sTemp.ToString
			End If
			sString = ReplaceExp(sString, "{" & className & "." & objOneProp.Name & "}", sTemp)
		Next

	End Sub
	Public Sub repl_FieldValue(ByRef sString As String, className As String, obj As Object)
		' Field counterpart of repl_PropertyValue, with the same rule that a Nothing value leaves
		' its placeholder in place.
		Dim sTemp As Object = ""

		Dim obj_Type As System.Type
		Dim objOneField As System.Reflection.FieldInfo

		obj_Type = obj.[GetType]()
		For Each objOneField In obj_Type.GetFields(Reflection.BindingFlags.Public Or _
		   Reflection.BindingFlags.Instance Or _
		   Reflection.BindingFlags.IgnoreCase)
			' 独立地检查是否获取了有关指定字段的信息。
			sTemp = objOneField.GetValue(obj)
			If sTemp Is Nothing Then
				Continue For
			Else
				sTemp = sTemp.ToString
			End If
			sString = ReplaceExp(sString, "{" & className & "." & objOneField.Name & "}", sTemp)

		Next

	End Sub

	Public Sub repl_Para_PropertyValue(ByRef sString As String, className As String, obj As Object)
		' Only properties whose runtime type is exactly ParaItem are used, and each is replaced by
		' the item's Value text. Subclasses fail the type identity check and are skipped.
		Dim sTemp As String = ""
		Dim ot As Object = Nothing
		Dim oitem As ParaInfoClass.ParaItem
		Dim obj_Type As System.Type
		Dim objOneProp As System.Reflection.PropertyInfo
		obj_Type = obj.[GetType]()
		For Each objOneProp In obj_Type.GetProperties(Reflection.BindingFlags.Public Or _
		Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)

			ot = objOneProp.GetValue(obj, Nothing)
			If ot Is Nothing OrElse ot.GetType IsNot GetType(ParaInfoClass.ParaItem) Then
				Continue For
			End If
			oitem = ot
			If oitem Is Nothing Then
				Continue For
			End If
			sTemp = oitem.Value.ToString
			sString = ReplaceExp(sString, "{" & className & "." & objOneProp.Name & "}", sTemp)
		Next


	End Sub

	Private Function Get_All_CstTime_Enough_SpList(dCST_Row As DataRow, sSpno As String) As cst_Time_Gm
		' Collects every sale line that passes CheckMx against the promotion row, adding one entry
		' per line. When ost2 is 限制单品, only lines whose spno equals sSpno are kept.
		Dim oGm As New cst_Time_Gm
		Dim oItem As cst_Time_Xs_item = Nothing
		Dim scstDj As String = dCST_Row("ost1").ToString
		Dim scstCode As String = dCST_Row("ost2").ToString
		For Each xs_item As XsItemInfo In XsItems
			If CheckMx(dCST_Row, xs_item) = False Then
				Continue For
			End If
			If scstCode = "限制单品" And xs_item.Xs.spno.value <> sSpno Then
				Continue For
			End If
			oItem = New cst_Time_Xs_item
			oItem.xs_item = xs_item
			oGm.Items.Add(oItem)

		Next
		Return oGm
	End Function

	Private Function Get_All_CstTime_SpList(dCST_Row As DataRow, sSpno As String) As cst_Time_Gm
		' Same filters as Get_All_CstTime_Enough_SpList, plus check_State_Can_Use. Each line is
		' added get_cstTime_Count times, so a count of 3 gives three entries pointing at the same
		' xs_item, and a count below 1 gives none.
		Dim oGm As New cst_Time_Gm
		Dim oItem As cst_Time_Xs_item = Nothing
		Dim scstDj As String = dCST_Row("ost1").ToString
		Dim scstCode As String = dCST_Row("ost2").ToString
		For Each xs_item As XsItemInfo In XsItems
			If CheckMx(dCST_Row, xs_item) = False Then
				Continue For
			End If
			If scstCode = "限制单品" And xs_item.Xs.spno.value <> sSpno Then
				Continue For
			End If
			If check_State_Can_Use(xs_item) = False Then
				Continue For
			End If
			For x As Integer = 1 To get_cstTime_Count(xs_item)
				oItem = New cst_Time_Xs_item
				oItem.xs_item = xs_item
				oGm.Items.Add(oItem)
			Next

		Next
		Return oGm
	End Function

End Class
