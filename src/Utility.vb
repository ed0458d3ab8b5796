' Builds HTML fragments for appraisal e-mails from stored-procedure results, fills placeholders
' such as {#PROMO_MESSAGE#}, {#APPOINTMENT#} and {#URLn#} in a caller's HTML body, checks and
' formats user input, and encrypts or decrypts strings. Each database call creates its own
' Library._Sql object and runs procedure text built by concatenation against the shared
' ReadConnStr, with single quotes in string arguments doubled first. ProcessCondRep and
' ProcessEquip use GetSpaces for their separators. sub_CheckForAppointment calls
' fnc_getAppointmentInfo to fill its placeholder. Encrypt and Decrypt only round-trip when both
' get the same passphrase, salt, hash name, iteration count, IV and key size.
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Module Utility
	''' <summary>
	''' Read once from application settings when the module is first used. Every query in this
	''' module runs against this connection string, so changing it here redirects all of them.
	''' </summary>
	Public ReadConnStr As String = My.Settings.ConnStr
	Public iTimerSeconds As Integer = 90
	Public pcADFURL As String
	Public ReadOnly StringToAppend As String = "MINUS"
    ''' <summary>
    ''' Returns table rows of condition entries grouped by area. Each new area opens a row with the
    ''' area name in bold in the second cell, and the parts and descriptions for that area follow in
    ''' the third cell. On success pcErrMsg is left untouched. On any exception pcErrMsg gets the
    ''' message and the function returns Nothing.
    ''' </summary>
    Public Function ProcessCondRep(ByVal str_Transid As String, ByRef pcErrMsg As String, Optional bol_SpanishLead As Boolean = False) As String
        Dim _SQL As New Library._Sql
        Dim pcOptionsList As String = ""
        Dim lcSQL As String
        Dim srdOptionInfo As DataSet = New DataSet
        Dim roOptionsRow As DataRow
        Dim str_Area As String = ""
        Dim str_Area_Old As String = ""

        Try
            ' Doubling quotes keeps the value inside the quoted literal, so an ID of AB'C is sent
            ' as 'AB''C'. The Spanish flag is passed as the literal 1 or 0.
            lcSQL = "stp_ldas_ProcessCondRep '" & Replace(str_Transid.Trim, "'", "''") & "', " & IIf(bol_SpanishLead = True, "1", "0")
            srdOptionInfo = _SQL.ReturnDataset(lcSQL, ReadConnStr, 120)

            ' Grouping only compares each row with the one before it, so rows must arrive sorted
            ' by Area. If one area appears in two separate runs, it gets two table rows.
            For Each roOptionsRow In srdOptionInfo.Tables(0).Rows
                'Area
                str_Area = Trim(roOptionsRow.Item("Area").ToString)
                ' A change of area closes the previous area's cell and row before the new row
                ' starts. The first area skips the close because the list is still empty.
                If str_Area <> str_Area_Old Then
                    If pcOptionsList <> "" Then
                        pcOptionsList &= "</font></TD></TR>"
                    End If
                    str_Area_Old = str_Area

                    'Use of the Description in the "Area" Column. 
                    pcOptionsList &= "<TR><TD width=5%></td><TD width=10% valign=top align=left><font face=""Arial Narrow"" size=2><b>"
                    pcOptionsList &= str_Area & "&nbsp;</b></font></TD><TD><font face=""Arial Narrow"" size=2>"
                End If

                ' For example, Part "Hood" with Description "Dent" gives Hood:<b>Dent</b>,&nbsp;
                ' and every entry, the last included, ends with the comma and space.
                pcOptionsList &= Trim(roOptionsRow.Item("Part").ToString) & ":" & "<b>" & Trim(roOptionsRow.Item("Description").ToString) & "</b>," & (GetSpaces(1))

            Next

            ' Closes the last open row. With no rows at all, the result is just this closing
            ' markup and no opening tag comes before it.
            pcOptionsList &= "</font></TD></TR>"


            Return pcOptionsList

        Catch ex As Exception
            ' Control falls out of the Try after this, so the caller receives Nothing rather than
            ' a partial list.
            pcErrMsg = "An Exception has ocurred. Method: ProcessCondrep() TransID:" & str_Transid & vbCr & "The returned message is:" & vbCr & ex.Message
        Finally
            srdOptionInfo = Nothing
            _SQL = Nothing
            roOptionsRow = Nothing
        End Try

    End Function


	''' <summary>
	''' Returns the equipment names for the transaction joined by commas and non-breaking spaces.
	''' When both pcYear and pcGroup are given and the options query returns rows, a variance note
	''' is appended in English or Spanish. Either query failing sets pcErrMsg and returns Nothing.
	''' </summary>
	Public Function ProcessEquip(ByVal str_Transid As String, ByRef pcErrMsg As String, ByVal bSpanishLead As Boolean, _
	Optional ByVal pcDealerId As String = "", Optional ByVal pcYear As String = "", Optional ByVal pcGroup As String = "") As String
		Dim _SQL As New Library._Sql
		Dim pcOptionsList As String
		Dim lcSQL As String
		Dim srdOptionInfo As DataSet
		Dim roOptionsRow As DataRow
		' Cleared up front so callers can test pcErrMsg for an empty string to tell success from
		' failure.
		pcErrMsg = ""

		srdOptionInfo = New DataSet
		lcSQL = "stp_etradein_getTradeEquipment '" & Replace(str_Transid.Trim, "'", "''") & "'"
		Try

			srdOptionInfo = _SQL.ReturnDataset(lcSQL, ReadConnStr, 120)
		Catch ex As Exception
			pcErrMsg = "An Exception has ocurred.  Method:ProcessEquip  TransID:" & str_Transid & vbCr & _
			   "The returned message is:" & vbCr & ex.ToString
			' Exit Function leaves the return value as Nothing. The equipment list is never built
			' in this case.
			Exit Function
		End Try
		pcOptionsList = ""
		For Each roOptionsRow In srdOptionInfo.Tables(0).Rows

			pcOptionsList &= Trim(roOptionsRow.Item("name").ToString) & "," & (GetSpaces(1))
		Next roOptionsRow
		If Len(pcOptionsList) > 0 Then
			' Removes the last separator, which is seven characters long. Names A and B build
			' "A,&nbsp;B,&nbsp;", and cutting seven characters leaves "A,&nbsp;B".
			pcOptionsList = Left(pcOptionsList, Len(pcOptionsList) - Len("," & GetSpaces(1)))
		End If
		Try


			' Both values must be non-empty. A year without a group skips the options query, and
			' the list is returned without a note.
			If pcYear <> "" And pcGroup <> "" Then
				lcSQL = "EXEC sp_pe_GetOptions '" & Replace(pcYear, "'", "''") & "','" & Replace(pcGroup, "'", "''") & "'"
				srdOptionInfo = _SQL.ReturnDataset(lcSQL, ReadConnStr, 120)
				' Any returned row counts as a variance from standard options. The row contents
				' are not read.
				If srdOptionInfo.Tables(0).Rows.Count > 0 Then
					If pcOptionsList = "" Then
						' Gives the note a leading word when there was no equipment, producing
						' "None &nbsp;&nbsp;&nbsp;&nbsp;&nbsp;(Variance from standard options)".
						pcOptionsList = CStr(IIf(bSpanishLead, "Ninguna ", "None "))
					End If
					pcOptionsList &= GetSpaces(5) & IIf(bSpanishLead, "(Variación de las opciones estándares)", "(Variance from standard options)")

				End If
			End If
		Catch ex As Exception
			pcErrMsg = "An Exception has ocurred.  Method:ProcessEquip  TransID:" & str_Transid & vbCr & _
			   "The returned message is:" & vbCr & ex.ToString
			Exit Function
		End Try

		Return pcOptionsList

	End Function
	''' <summary>
	''' Returns lnSpaces copies of the HTML entity &amp;nbsp;, so 3 yields 18 characters. Zero or a
	''' negative count gives an empty string because the loop never runs.
	''' </summary>
	Public Function GetSpaces(ByVal lnSpaces As Integer) As String
		Dim lcReturn As String = ""
		Dim i As Integer

		For i = 1 To lnSpaces

			lcReturn = lcReturn & "&nbsp;"
		Next
		Return lcReturn

	End Function
	''' <summary>
	''' True only when the trimmed text is numeric and passes every enabled rule. By default "1,234"
	''' fails on its comma, "1.5" on its decimal point and "-5" on its sign. Scientific notation
	''' such as "1e3" is rejected whatever the options are.
	''' </summary>
	Public Function ValidInputNumber(ByVal pcNumber As String, Optional ByVal pnFixedLen As Integer = 0, _
   Optional ByVal pbAllowDecimals As Boolean = False, Optional ByVal pbAllowThousands As Boolean = False, _
  Optional ByVal pbAllowNegatives As Boolean = False) As Boolean

		Dim lbReturnValue As Boolean
		Dim lcNumber As String = Trim(pcNumber)
		Try
			' Starts from IsNumeric, and each later check can only turn the result to False, never
			' back to True.
			lbReturnValue = CBool(IsNumeric(lcNumber))
			If IsNumeric(lcNumber) Then
				'Is it a negative number?
				If CDbl(lcNumber) < 0 And pbAllowNegatives = False Then lbReturnValue = False

				'Validation on Fixed Length
				If pnFixedLen > 0 Then
					' Length is measured on the trimmed text including any sign or separators, so
					' "-123" has length 4.
					If Len(lcNumber) <> pnFixedLen Then
						lbReturnValue = False
					End If
				End If

				'Thousands not allowed
				If InStr(lcNumber, ",") > 0 AndAlso pbAllowThousands = False Then lbReturnValue = False

				'Decimals Not Allowed
				If InStr(lcNumber, ".") > 0 AndAlso pbAllowDecimals = False Then lbReturnValue = False

				'No scientific notation
				If InStr(lcNumber, "e") > 0 Or InStr(lcNumber, "E") > 0 Then lbReturnValue = False

			End If
		Catch ex As Exception
			' A conversion failure during the checks counts as invalid input rather than reaching
			' the caller.
			lbReturnValue = False
		End Try

		ValidInputNumber = lbReturnValue

	End Function
	''' <summary>
	''' Formats a digit string as a phone number when it has more than six characters. For example,
	''' "5551234567" becomes "(555) 123-4567". Shorter text is returned trimmed and unchanged.
	''' Non-digits are not removed.
	''' </summary>
	Public Function FormatPhone(ByVal ppPhone As String) As String
		Dim lcPhone As String = Trim(ppPhone)
		If lcPhone = "" Then
			' Exit Function without an assignment returns Nothing, not an empty string, for blank
			' input.
			Exit Function

		ElseIf Len(lcPhone) > 6 Then
			' The last part takes everything from the seventh character on, so extra digits after
			' ten stay attached to the final group.
			FormatPhone = "(" & Mid(lcPhone, 1, 3) & ") " & Mid(lcPhone, 4, 3) & "-" & Mid(lcPhone, 7, Len(lcPhone) - 7 + 1)

		Else
			FormatPhone = lcPhone
		End If
	End Function
	''' <summary>
	''' Sets the lead copy status of the transaction to 3 through a stored procedure. Any failure is
	''' swallowed, so callers get no sign that the update did not happen.
	''' </summary>
	Public Sub sub_UpdateTransLeadStatus(ByVal str_Transid As String, ByVal str_DealerID As String)
		Dim _SQL As New Library._Sql
		Dim strSQL As String

		Try
			strSQL = "stp_appr_UpdateLeadCopyStatus '" & Replace(str_Transid, "'", "''") & "', 3"
			_SQL.ExecuteSql(strSQL, ReadConnStr, Nothing, CommandType.Text, 120)
		Catch ex As Exception
		Finally
			_SQL = Nothing
		End Try
	End Sub
	''' <summary>
	''' Looks up the dealer's first web link of the requested type and, when one exists, returns the
	''' dealer's HTML caption template with the link inserted. It returns "" when there is no link
	''' or when any step throws.
	''' </summary>
	Public Function fnc_GetDealerLinks(ByVal str_Transid As String, ByVal str_Dealerid As String, ByVal int_LinkType As Integer, ByVal str_VehType As String) As String
		Dim lnReturnValue As String
		Dim _SQL As New Library._Sql
		Dim strSQL As String
		Dim srdLinksInfo As DataSet = New DataSet
		Dim srdHTMLTemplate As DataSet = New DataSet
		Dim strHTMLTemplate As String

		Try
			lnReturnValue = ""

			' With vehicle type "2", a request for link type 1 is switched to type 2 for both the
			' link and the template lookups.
			If int_LinkType = 1 And str_VehType = "2" Then
				int_LinkType = 2
			End If

			strSQL = "stp_etradein_getDealerWebLinks '" & Replace(str_Dealerid, "'", "''") & "', " & int_LinkType
			srdLinksInfo = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

			If srdLinksInfo.Tables(0).Rows.Count > 0 Then
				' Only the first row is used. A DBNull linkurl makes CStr throw, which ends in the
				' empty result.
				lnReturnValue = CStr(srdLinksInfo.Tables(0).Rows(0).Item("linkurl"))
			End If

			If lnReturnValue <> "" Then
				strSQL = "stp_appr_GetDealerLinksControlHTML  '" & Replace(str_Dealerid, "'", "''") & "', " & int_LinkType
				srdHTMLTemplate = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)
				If srdHTMLTemplate.Tables(0).Rows.Count > 0 Then
					strHTMLTemplate = CStr(srdHTMLTemplate.Tables(0).Rows(0).Item("caption"))
				End If
				' The same URL fills both placeholders, so a template can use either name for the
				' one link.
				strHTMLTemplate = Replace(strHTMLTemplate, "{#URLCREDITAPPLICATION#}", lnReturnValue)
				strHTMLTemplate = Replace(strHTMLTemplate, "{#URLSEARCHINVENTORY#}", lnReturnValue)
				lnReturnValue = strHTMLTemplate
			End If


		Catch ex As Exception
			lnReturnValue = ""
		Finally
			srdLinksInfo = Nothing
		End Try

		Return lnReturnValue

	End Function
	''' <summary>
	''' Returns the dealer's appointment caption template for the lead's language with
	''' {#APPOINTMENTINFO#} replaced by str_DateTime, or "" when no template row exists. Only
	''' DataException is caught here. Other exceptions reach the caller.
	''' </summary>
	Public Function fnc_getAppointmentInfo(ByVal str_Transid As String, ByVal str_Dealerid As String, ByVal str_DateTime As String, ByVal bSpanishlead As Boolean) As String
		Dim lnReturnValue As String
		Dim _SQL As New Library._Sql
		Dim strSQL As String
		Dim srdTemplate As DataSet = New DataSet
		Dim strHTMLtemplate As String
		Dim strLangId As String

		lnReturnValue = ""

		Try

			' Language ids passed to the procedure: 1 for English, 2 for Spanish.
			If bSpanishlead = False Then
				strLangId = "1"
			Else
				strLangId = "2"
			End If

			strSQL = "stp_appr_getAppointmentControl '" & Replace(str_Dealerid, "'", "''") & "', " & strLangId
			srdTemplate = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

			If srdTemplate.Tables(0).Rows.Count > 0 Then
				strHTMLtemplate = CStr(srdTemplate.Tables(0).Rows(0).Item("caption"))
				strHTMLtemplate = Replace(strHTMLtemplate, "{#APPOINTMENTINFO#}", str_DateTime)
				lnReturnValue = strHTMLtemplate
			End If

		Catch ex As DataException
		Finally
			srdTemplate = Nothing
		End Try

		Return lnReturnValue

	End Function
	''' <summary>
	''' For dealer IDs with certain prefixes, fetches per-model URLs and replaces {#URL1#} through
	''' {#URLn#} in strHTML, where n is int_DynamicURLs. Any failure is swallowed, which can leave
	''' strHTML partly replaced and bol_PromoInserted already set.
	''' </summary>
	Public Sub sub_ChangeURLs(ByVal int_DynamicURLs As Integer, ByRef strHTML As String, _
		 ByVal str_DealerID As String, ByRef bol_PromoInserted As Boolean, Optional ByVal str_NewModel As String = "")
		Dim int_Cont As Integer
		Dim _SQL As New Library._Sql
		Dim strSQL As String
		Dim srdURLs As DataSet = New DataSet
		Dim row As DataRow
		Dim strURL As String


		Try
			' Prefixes are tested in order, and each dealer ID takes at most one branch. IDs
			' matching none leave the HTML and the flag untouched.
			If str_DealerID.StartsWith("910") Then
				strSQL = "stp_appr_getFordModelsURLs '" & Replace(str_NewModel, "'", "''") & "'"
				srdURLs = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

				For Each row In srdURLs.Tables(0).Rows
					' Each placeholder number maps to a column with the same suffix. With
					' int_DynamicURLs = 2, columns URL1 and URL2 fill {#URL1#} and {#URL2#}. A
					' missing column throws and ends the whole replacement.
					For int_Cont = 1 To int_DynamicURLs
						strURL = CStr(row.Item("URL" & int_Cont))
						' Once a placeholder is replaced it is gone, so when several rows come
						' back the first row's URLs are the ones that stay.
						strHTML = Replace(strHTML, "{#URL" & int_Cont & "#}", strURL)
						' Set as soon as any replacement is attempted, even if the placeholder was
						' not in the HTML.
						bol_PromoInserted = True
					Next int_Cont
				Next row
			ElseIf str_DealerID.StartsWith("3052") Then
				strSQL = "stp_appr_getLincolnModelsURLs '" & Replace(str_NewModel, "'", "''") & "'"
				srdURLs = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

				For Each row In srdURLs.Tables(0).Rows
					For int_Cont = 1 To int_DynamicURLs
						strURL = CStr(row.Item("URL" & int_Cont))
						strHTML = Replace(strHTML, "{#URL" & int_Cont & "#}", strURL)
						bol_PromoInserted = True
					Next int_Cont
				Next row
			ElseIf str_DealerID.StartsWith("3053") Then
				strSQL = "stp_appr_getMercuryModelsURLs '" & Replace(str_NewModel, "'", "''") & "'"
				srdURLs = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

				For Each row In srdURLs.Tables(0).Rows
					For int_Cont = 1 To int_DynamicURLs
						strURL = CStr(row.Item("URL" & int_Cont))
						strHTML = Replace(strHTML, "{#URL" & int_Cont & "#}", strURL)
						bol_PromoInserted = True
					Next int_Cont
				Next row
			End If
		Catch ex As Exception
		Finally
			srdURLs = Nothing
			_SQL = Nothing
			row = Nothing
		End Try

	End Sub
	''' <summary>
	''' Replaces {#PROMO_MESSAGE#} with the promotion HTML for the dealer's OEM code and
	''' transaction. On every path the placeholder is removed or filled, and str_PromoInserted is
	''' True only when a non-empty message was inserted.
	''' </summary>
	Public Sub sub_Check_GM_PromotionalMessages(ByRef strHTMLBody As String, ByVal str_DealerCode As String, ByVal str_TransID As String, ByRef str_PromoInserted As Boolean)
		Dim str_PromoMessage As String
		Dim srd_Messages As New DataSet
		Dim _SQL As New Library._Sql
		Dim strSQL As String
		Dim str_OEMCode As String

		Try
			' The OEM code is the first four characters of codes with seven or more characters and
			' the first three otherwise. "3045123" gives "3045" and "910123" gives "910". A code
			' shorter than three characters makes Substring throw, and the Catch handles it.
			str_OEMCode = CStr(IIf(str_DealerCode.Length >= 7, str_DealerCode.Substring(0, 4), str_DealerCode.Substring(0, 3)))
			strSQL = "stp_appr_GetGMPromoMsg '" & Replace(str_OEMCode, "'", "''") & "', '" & Replace(str_TransID, "'", "''") & "'"
			srd_Messages = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)
			If srd_Messages.Tables(0).Rows.Count > 0 Then
				' A DBNull PromoHTML is treated as an empty message, so the placeholder is removed
				' and the flag is set to False.
				str_PromoMessage = CStr(IIf(IsDBNull(srd_Messages.Tables(0).Rows(0).Item("PromoHTML")), "", srd_Messages.Tables(0).Rows(0).Item("PromoHTML")))
				strHTMLBody = strHTMLBody.Replace("{#PROMO_MESSAGE#}", str_PromoMessage)
				If str_PromoMessage = "" Then
					str_PromoInserted = False
				Else
					str_PromoInserted = True
				End If
			Else
				'haven't ask yet
				strHTMLBody = strHTMLBody.Replace("{#PROMO_MESSAGE#}", "")
				str_PromoInserted = False
			End If
		Catch ex As Exception
			' On any failure the placeholder is still removed, so it never reaches the recipient.
			strHTMLBody = strHTMLBody.Replace("{#PROMO_MESSAGE#}", "")
			str_PromoInserted = False
		Finally
			_SQL = Nothing
			srd_Messages = Nothing
		End Try
	End Sub
	''' <summary>
	''' Uses the same code rule as the GM version, and code 3045 is routed to the GM procedure.
	''' Unlike the GM version, when no row comes back the placeholder stays in the HTML and
	''' bol_PromoInserted keeps its previous value.
	''' </summary>
	Public Sub sub_CheckOEMPromotionalMessages(ByRef strHTMLBody As String, ByVal str_DealerCode As String, ByVal str_TransID As String, ByRef bol_PromoInserted As Boolean)
		Dim str_PromoMessage As String
		Dim srd_Messages As New DataSet
		Dim _SQL As New Library._Sql
		Dim strSQL As String
		Dim str_OEMCode As String

		Try
			str_OEMCode = CStr(IIf(str_DealerCode.Length >= 7, str_DealerCode.Substring(0, 4), str_DealerCode.Substring(0, 3)))
			If str_OEMCode = "3045" Then
				strSQL = "stp_appr_GetGMPromoMsg '" & Replace(str_OEMCode, "'", "''") & "', '" & Replace(str_TransID, "'", "''") & "'"
			Else
				strSQL = "stp_appr_GetOEMPromoMsg '" & Replace(str_OEMCode, "'", "''") & "', '" & Replace(str_TransID, "'", "''") & "'"
			End If
			srd_Messages = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)
			If srd_Messages.Tables(0).Rows.Count > 0 Then
				str_PromoMessage = CStr(IIf(IsDBNull(srd_Messages.Tables(0).Rows(0).Item("PromoHTML")), "", srd_Messages.Tables(0).Rows(0).Item("PromoHTML")))
				strHTMLBody = strHTMLBody.Replace("{#PROMO_MESSAGE#}", str_PromoMessage)
				If str_PromoMessage = "" Then
					bol_PromoInserted = False
				Else
					bol_PromoInserted = True
				End If
			End If
		Catch ex As Exception
			' An exception removes the placeholder, unlike the no-row case described above.
			strHTMLBody = strHTMLBody.Replace("{#PROMO_MESSAGE#}", "")
			bol_PromoInserted = False
		Finally
			_SQL = Nothing
			srd_Messages = Nothing
		End Try

	End Sub
	''' <summary>
	''' Returns the SalesPersonCode of the first row found for the transaction, or "" when there are
	''' no rows or the query fails. The function has no declared return type, so the result is typed
	''' Object.
	''' </summary>
	Public Function fnc_GetShowRoomID(ByVal strTransid As String, ByVal strDealerid As String)
		Dim strReturnValue As Object = ""
		Dim strSQL As String
		Dim srdShowRoom As DataSet = New DataSet
		Dim _SQL As Library._Sql

		_SQL = New Library._Sql
		Try
			strSQL = "stp_ldas_GetShowRoomID '" & Replace(strTransid, "'", "''") & "'"
			srdShowRoom = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)
			If srdShowRoom.Tables(0).Rows.Count > 0 Then
				strReturnValue = srdShowRoom.Tables(0).Rows(0).Item("SalesPersonCode").ToString
			End If
		Catch ex As Exception
			strReturnValue = ""
		Finally
			srdShowRoom = Nothing
			_SQL = Nothing
		End Try

		Return strReturnValue

	End Function
	''' <summary>
	''' When an appointment exists for the transaction, rewrites fixed wording in the body to
	''' mention the appointment date and time, fills {#APPOINTMENT#} from fnc_getAppointmentInfo,
	''' and sets bolAppointment. Without one, it only removes the placeholder and leaves
	''' bolAppointment as it was.
	''' </summary>
	Public Sub sub_CheckForAppointment(ByRef lcHTMLBody As String, ByVal pcTransid As String, _
	  ByVal pcDealerCode As String, ByVal bSpanishlead As Boolean, ByRef bolAppointment As Boolean)
		Dim strSQL As String
		Dim srdTemplate As DataSet = New DataSet
		Dim _SQL As Library._Sql
		Dim dteDate As DateTime
		Dim lcAppt As String
		Dim lcNewText As String
		Dim lcOldText As String

		strSQL = "stp_etradein_getAppointmentInfo '" & Replace(pcTransid, "'", "''") & "'"
		_SQL = New Library._Sql
		' There is no Try here, so database errors, or a selecteddate that CDate cannot convert,
		' go to the caller.
		srdTemplate = _SQL.ReturnDataset(strSQL, ReadConnStr, 120)

		If srdTemplate.Tables(0).Rows.Count > 0 Then
			bolAppointment = True

			dteDate = CDate(srdTemplate.Tables(0).Rows(0).Item("selecteddate"))
			' ToLongDateString and the long time format follow the current culture. The Spanish
			' replacements below only change the text when that culture produces English day and
			' month names.
			lcAppt = dteDate.ToLongDateString & "  a las " & FormatDateTime(dteDate, DateFormat.LongTime)
			' Translates English day and month names one by one. No English name contains another,
			' so the order of these replacements does not change the result.
			If bSpanishlead Then
				lcAppt = Replace(lcAppt, "Monday", "Lunes")
				lcAppt = Replace(lcAppt, "Tuesday", "Martes")
				lcAppt = Replace(lcAppt, "Wednesday", "Miercoles")
				lcAppt = Replace(lcAppt, "Thursday", "Jueves")
				lcAppt = Replace(lcAppt, "Friday", "Viernes")
				lcAppt = Replace(lcAppt, "Saturday", "Sabado")
				lcAppt = Replace(lcAppt, "Sunday", "Domingo")
				lcAppt = Replace(lcAppt, "January", "Enero")
				lcAppt = Replace(lcAppt, "February", "Febrero")
				lcAppt = Replace(lcAppt, "March", "Marzo")
				lcAppt = Replace(lcAppt, "April", "Abril")
				lcAppt = Replace(lcAppt, "May", "Mayo")
				lcAppt = Replace(lcAppt, "June", "Junio")
				lcAppt = Replace(lcAppt, "July", "Julio")
				lcAppt = Replace(lcAppt, "August", "Agosto")
				lcAppt = Replace(lcAppt, "September", "Septiembre")
				lcAppt = Replace(lcAppt, "October", "Octubre")
				lcAppt = Replace(lcAppt, "November", "Noviembre")
				lcAppt = Replace(lcAppt, "December", "Diciembre")

				' These replacements only take effect when the body contains exactly these
				' phrases, including spacing and accents. Any other wording passes through
				' unchanged.
				lcOldText = " ** Lleve este estimado a la agencia para recibir una oferta firme por su vehículo ** "
				lcNewText = " El concesionario lo contactará para confirmar su cita"
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)

				lcOldText = "Una persona de ventas le contactará"
				lcNewText = ""
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)

				lcOldText = "para hacer una cita de inspección de su vehículo"
				lcNewText = "para el " & lcAppt
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)

				' The translated date text becomes the appointment info inside the dealer's
				' Spanish template.
				lcHTMLBody = Replace(lcHTMLBody, "{#APPOINTMENT#}", fnc_getAppointmentInfo(pcTransid, pcDealerCode, lcAppt, bSpanishlead))

			Else
				'English
				lcAppt = dteDate.ToLongDateString & "  at " & FormatDateTime(dteDate, DateFormat.LongTime)

				lcOldText = "** Take this appraisal to the"
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, "")

				lcOldText = "dealership to receive a firm offer for your trade. **"
				lcNewText = "The dealership will contact you to confirm your appointment"
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)

				lcOldText = "A sales person will"
				lcNewText = " "
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)

				lcOldText = "contact you to make an appointment"
				lcNewText = " for " & lcAppt
				lcHTMLBody = Replace(lcHTMLBody, lcOldText, lcNewText)


				lcHTMLBody = Replace(lcHTMLBody, "{#APPOINTMENT#}", fnc_getAppointmentInfo(pcTransid, pcDealerCode, lcAppt, bSpanishlead))
			End If

		Else
			' No appointment row: the placeholder is removed so it does not show in the message.
			lcHTMLBody = Replace(lcHTMLBody, "{#APPOINTMENT#}", "")
		End If

	End Sub

	''' <summary>
	''' Encrypts UTF-8 text with Rijndael in CBC mode and returns Base64. The key comes from
	''' passPhrase, saltValue, hashAlgorithm and passwordIterations. keySize is given in bits, and
	''' initVector is taken as ASCII bytes.
	''' </summary>
	Public Function Encrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String

		Dim initVectorBytes As Byte()
		' Used directly as the IV. With the default 128-bit block size, the string must give
		' exactly 16 ASCII bytes or CreateEncryptor throws.
		initVectorBytes = Encoding.ASCII.GetBytes(initVector)

		Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

		'convert our plaintext into a byte array
		'let us assume that plaintext contains UTF8-encoded characters
		Dim plainTextBytes As Byte()
		plainTextBytes = Encoding.UTF8.GetBytes(plainText)

		'first, we must create a password, from which the key will be derived. 
		Dim password As PasswordDeriveBytes
		' Same passphrase, salt bytes, hash name and iteration count always derive the same key
		' bytes, which Decrypt depends on.
		password = New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

		'use the password to generate pseudo-random bytes for the encryption key. 
		Dim keyBytes As Byte()
		' Converts bits to bytes. A keySize of 256 asks for 32 key bytes. Rijndael accepts 128,
		' 192 or 256 bits.
		keyBytes = password.GetBytes(CInt(keySize / 8))

		'create uninitialized Rijndael encryption object. 
		Dim symmetricKey As RijndaelManaged
		symmetricKey = New RijndaelManaged()

		'it is reasonable to set encryption mode to cipher block chaining (CBC). 
		symmetricKey.Mode = CipherMode.CBC
		Dim encryptor As ICryptoTransform
		' The default padding is PKCS7, so ciphertext length rounds up to the next multiple of 16.
		' A 5-byte plaintext gives 16 bytes, and a 16-byte plaintext gives 32.
		encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
		Dim memStream As MemoryStream
		memStream = New MemoryStream()
		Dim cryptStream As CryptoStream
		cryptStream = New CryptoStream(memStream, _
			  encryptor, _
			  CryptoStreamMode.Write)

		'start encrypting. 
		cryptStream.Write(plainTextBytes, 0, plainTextBytes.Length)

        'finish encrypting.
        cryptStream.FlushFinalBlock()

		'convert our encrypted data from a memory stream into a byte array. 
		Dim cipherTextBytes As Byte()
		' Read after FlushFinalBlock so the padded final block is included in the output.
		cipherTextBytes = memStream.ToArray()

		memStream.Close()
		cryptStream.Close()

		Dim cipherText As String
		' Base64 grows the size by four characters for every three bytes. The 16-byte example
		' becomes 24 characters.
		cipherText = Convert.ToBase64String(cipherTextBytes)
		Return cipherText

	End Function
	''' <summary>
	''' Reverses Encrypt. Given the same parameters, it returns the original text. A wrong key or IV
	''' usually ends in a CryptographicException from the padding check.
	''' </summary>
	Public Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String

		Dim initVectorBytes As Byte()
		initVectorBytes = Encoding.ASCII.GetBytes(initVector)

		Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

		'convert our ciphertext into a byte array.
		Dim cipherTextBytes As Byte()
		' Throws FormatException when the input is not valid Base64.
		cipherTextBytes = Convert.FromBase64String(cipherText)

		'first, we must create a password, from which the key will be 
		'derived. This password will be generated from the specified 
		'passphrase and salt value. The password will be created using
		'the specified hash algorithm. Password creation can be done in
		'several iterations.
		Dim password As PasswordDeriveBytes
		password = New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

		'Use the password to generate pseudo-random bytes for the encryption key. 
		Dim keyBytes As Byte()
		' Must match Encrypt's key size and derivation inputs exactly, or the derived key differs.
		keyBytes = password.GetBytes(CInt(keySize / 8))

		'create uninitialized Rijndael encryption object. 
		Dim symmetricKey As RijndaelManaged
		symmetricKey = New RijndaelManaged()

		'it is reasonable to set encryption mode to cipher block chaining (CBC). 
		symmetricKey.Mode = CipherMode.CBC

		'generate decryptor from the existing key bytes and initialization vector. 
		Dim decryptor As ICryptoTransform
		decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

		'define memory stream which will be used to hold encrypted data. 
		Dim memStream As MemoryStream
		memStream = New MemoryStream(cipherTextBytes)

		'define cryptographic stream used to read the decrypted data. 
		Dim cryptStream As CryptoStream
		cryptStream = New CryptoStream(memStream, _
										decryptor, _
										CryptoStreamMode.Read)

		'since at this point we don't know what the size of decrypted data 
		'will be, allocate the buffer long enough to hold ciphertext;
		'Plaintext is never longer than ciphertext. 
		Dim plainTextBytes(cipherTextBytes.Length) As Byte

		'Start decrypting. 
		Dim plainTextByteCount As Integer
		' Plaintext is never longer than the ciphertext, so the buffer has room. The count
		' returned here, not the buffer length, marks where the text ends.
		plainTextByteCount = cryptStream.Read(plainTextBytes, _
									 0, _
									 plainTextBytes.Length)

		'Close both streams. 
		memStream.Close()
		cryptStream.Close()

		'convert decrypted data into a string 
		'Let us assume that the original plaintext string was UTF8-encoded. 
		Dim plainText As String
		' Decodes only the bytes actually read, so the spare bytes at the end of the buffer are
		' left out.
		plainText = Encoding.UTF8.GetString(plainTextBytes, _
											0, _
											plainTextByteCount)
		Return plainText
	End Function
End Module
