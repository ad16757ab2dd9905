''' <summary>
''' Moves pending inter-company invoices between two PBS databases as DX text. createInterCompanyTI
''' reads FileStatus 'Z' transactions through xIP at xLocation and writes them to dbLocation through
''' DraleRex.UpdateTransactionDX. createInterCompanyIE goes the other way: it reprices local IE
''' invoices for xCustCode from the server, posts them to xIP and flags the local rows. Both build a
''' payload by joining the header block from createPbstransDX and the line block from
''' createStktransDX with "~~". Each block is a "~_"-separated row of field names followed by
''' "~|"-prefixed value rows. Errors arrive as strings starting with "!" and are thrown, which ends
''' the loop; invoices posted before the failure stay posted and flagged.
''' </summary>
Public Module InterCompanyInvoice

	Public Function createInterCompanyTI(ByVal xID As String, ByVal dbLocation As String, ByVal xIP As String, ByVal xLocation As String, ByVal xCustCode As String) As String
		Dim strReturn As String
		Dim strSQL As String = ""
		Dim intCounter As Integer = 0
		Dim ID As String = ""
		Dim dsPbsTrans As New DataSet
		Dim ds As New DataSet
		Dim dsStkTrans As New DataSet
		Dim strDX As String = ""
		Dim strtransdx As String = ""
		Dim strstkdx As String = ""
		Dim tblPbsTrans As New DataTable
		Dim tblStkTrans As New DataTable
		Dim strMsg As String = ""

		Try
			' Only source rows still at FileStatus 'Z' are picked up, so a row already flagged 'I'
			' by a previous run is not sent again.
			strSQL = "Select id, custcode from pbstrans where ID ='" & Replace(xID, "'", "''") & "' and Filestatus='Z'"
			dsPbsTrans = GetPBSDataDS(strSQL, xLocation, "pbs.mdb",
									  0, True, xIP, "", False)


			For intCounter = 0 To dsPbsTrans.Tables(0).Rows.Count - 1
				ID = dsPbsTrans.Tables(0).Rows(intCounter).Item("ID")
				' The full header row is re-read by ID because the first query only returns id and
				' custcode.
				strSQL = "Select * from pbstrans where ID = '" & Replace(ID, "'", "''") & "'"
				ds = GetPBSDataDS(strSQL, xLocation, "pbs.mdb",
								  0, True, xIP, "", False)
				strSQL = "Select Lne, Part, Desc, TaxCode, Ord, Supp, BkOrd, RefPrice, Disc, Price, Nett, Cost, SerialNo, AltPart from stktrans where ID = '" & Replace(ID, "'", "''") & "' order by lne"
				dsStkTrans = GetPBSDataDS(strSQL, xLocation, "pbs.mdb",
										  0, True, xIP, "", False)
				tblPbsTrans = ds.Tables(0)
				tblStkTrans = dsStkTrans.Tables(0)
				' A non-blank Reference overwrites Area in the in-memory row, so createPbstransDX
				' puts it into CsgnIE and CsgnList for TI.
				If tblPbsTrans.Rows(0).Item("Reference") & "" > "" Then
					tblPbsTrans.Rows(0).Item("Area") = tblPbsTrans.Rows(0).Item("Reference")
				End If
				strtransdx = createPbstransDX(tblPbsTrans, "TI", xCustCode)
				strstkdx = createStktransDX(tblStkTrans, "TI", xCustCode)

				strDX = strtransdx & "~~" & strstkdx
				' After this chain, both "^" and "&" come out as "^", and "<" becomes a backtick.
				strDX = strDX.Replace("^", "&").Replace("&", "^").Replace("<", "`")
				Dim dsPost As New DataSet

				Dim oDB As New DraleRex
				' A reply starting with "!" is an error; anything else counts as success.
				strMsg = oDB.UpdateTransactionDX(strDX, "IE", dbLocation)


				If Mid(strMsg, 1, 1) = "!" Then
					If Mid(strMsg, 1, 1) = "!" Then
						Throw New Exception(strMsg)
					End If
				Else
					' The update is itself a DX string: a header "UID~_FileStatus", then "~|" and
					' the source UID with the new status "I", e.g. "UID~_FileStatus~|57~_I".
					Dim strUpdate = "UID~_FileStatus"
					strUpdate = strUpdate & "~|" & ds.Tables(0).Rows(0).Item("UID") & "~_" & "I"
					strMsg = UpdateRemotePbsDataDX(strUpdate, "pbstrans", xLocation, "pbs.mdb", xIP, False)
					If Mid(strMsg, 1, 1) = "!" Then
						Throw New Exception(strMsg)
					End If
				End If


			Next
			' "Success" is only reached when every selected row was posted and flagged, including
			' when no rows matched.
			strReturn = "Success"
		Catch ex As Exception
			' The loop stops at the first failure, so later rows keep status 'Z' and are retried
			' on the next call.
			strReturn = "Error TI:" & ex.Message
		End Try
		Return strReturn
	End Function

	Public Function createInterCompanyIE(ByVal xID As String, ByVal dbLocation As String, ByVal xIP As String, ByVal xLocation As String, ByVal xCustCode As String) As String
		Dim strReturn As String
		Dim strSQL As String = ""
		Dim intCounter As Integer = 0
		Dim ID As String = ""
		Dim dsPbsTrans As New DataSet
		Dim ds As New DataSet
		Dim dsStkTrans As New DataSet
		Dim tblPbsTrans As New DataTable
		Dim tblStkTrans As New DataTable
		Dim strDX As String = ""
		Dim strtransdx As String = ""
		Dim strstkdx As String = ""
		Dim strMsg As String = ""
		Dim vTaxRate As Double
		Try
			strSQL = "Select TaxRateG from PbsInfo"
			' The tax rate comes from the first PbsInfo row of the local database and is used for
			' every invoice in this run. A blank value gives 0 through Val.
			Dim tblinfo As DataTable = GetPBSDataDS(strSQL, dbLocation, "pbs.mdb",
								  0, True, "", "", False).Tables(0)
			vTaxRate = Val(tblinfo.Rows(0)("TaxRateG") & "")
			' The * wildcard follows Access syntax for pbs.mdb. Rows are taken in UID order and
			' limited by a fixed due-date cutoff.
			strSQL = "Select id, custcode from pbstrans where ID Like 'IE*' and dueDate > #30/Jan/2016# and Filestatus='Z' order by UID"
			dsPbsTrans = GetPBSDataDS(strSQL, dbLocation, "pbs.mdb",
									  0, True, "", "", False)


			For intCounter = 0 To dsPbsTrans.Tables(0).Rows.Count - 1
				ID = dsPbsTrans.Tables(0).Rows(intCounter).Item("ID")
				strSQL = "Select * from pbstrans where ID = '" & Replace(ID, "'", "''") & "'"
				ds = GetPBSDataDS(strSQL, dbLocation, "pbs.mdb",
								  0, True, "", "", False)
				strSQL = "Select Lne, Part, Desc, TaxCode, Ord, Supp, BkOrd, RefPrice, Disc, Price, Nett, Cost,Profit, SerialNo, AltPart from stktrans where ID = '" & Replace(ID, "'", "''") & "' order by lne"
				dsStkTrans = GetPBSDataDS(strSQL, dbLocation, "pbs.mdb",
										  0, True, "", "", False)
				tblPbsTrans = ds.Tables(0)
				' Line prices are replaced with the target customer's prices. If pricing fails,
				' the table comes back unpriced and carries the error in TableName.
				tblStkTrans = RePriceInvoice(dsStkTrans.Tables(0), xCustCode, xIP, xLocation)
				Dim xSubTotal As Double = 0
				Dim xCost As Double = 0
				For x = 0 To tblStkTrans.Rows.Count - 1
					xSubTotal = xSubTotal + Val(tblStkTrans.Rows(x).Item("Nett") & "")
				Next
				' Header totals are rebuilt from the repriced lines. Example: Nett sum 100,
				' Freight 10, tax 15 gives SalesTax 16.5, Total 126.5 and UnPaid 126.5.
				tblPbsTrans.Rows(0).Item("SubTotal") = xSubTotal
				tblPbsTrans.Rows(0).Item("SalesTax") = Rounding(((xSubTotal + Val(tblPbsTrans.Rows(0).Item("Freight") & "")) * vTaxRate) / 100, 0.01F)
				tblPbsTrans.Rows(0).Item("Total") = xSubTotal + Val(tblPbsTrans.Rows(0).Item("Freight") & "") + Val(tblPbsTrans.Rows(0).Item("SalesTax") & "")
				tblPbsTrans.Rows(0).Item("UnPaid") = Val(tblPbsTrans.Rows(0).Item("Total") & "")

				' This check runs after the totals, so totals built from unpriced lines are thrown
				' away together with the invoice.
				If Mid(tblStkTrans.TableName, 1, 1) = "!" Then
					Throw New Exception(tblStkTrans.TableName)
				End If
				strtransdx = createPbstransDX(tblPbsTrans, "IE", xCustCode)
				strstkdx = createStktransDX(tblStkTrans, "IE", xCustCode)

				strDX = strtransdx & "~~" & strstkdx
				strDX = strDX.Replace("^", "&").Replace("&", "^").Replace("<", "`")
				Dim dsPost As New DataSet

				Dim strPostData As String
				' The DX goes into the request unencoded, which is why "&" was turned into "^"
				' just before.
				strPostData = "f=updatetransactiondx&ds=" & strDX &
				"&trntype=IE" &
				"&lcn=" & xLocation
				dsPost = getServerData(xIP, strPostData)


				' The server reports failure through a DataSetName that starts with "!".
				If Mid(dsPost.DataSetName, 1, 1) = "!" Then
					Throw New Exception(dsPost.DataSetName)
				End If
				Dim strUpdate = "UID~_FileStatus"
				strUpdate = strUpdate & "~|" & ds.Tables(0).Rows(0).Item("UID") & "~_" & "I"
				' The local source is flagged 'I' only after the server accepted the post. A
				' failure here leaves the invoice posted remotely but still 'Z' locally.
				strMsg = UpdatePBSDataDX(strUpdate, "pbstrans", dbLocation, "pbs.mdb", "", False)
				If Mid(strMsg, 1, 1) = "!" Then
					Throw New Exception(strMsg)
				End If


			Next
			strReturn = "Success"
		Catch ex As Exception
			strReturn = "Error IE:" & ex.Message
		End Try
		Return strReturn
	End Function

	''' <summary>
	''' Values beyond ±9999999 are returned unchanged. Otherwise the sign is stripped, the matching
	''' step formula is applied to the absolute value, and the sign is restored inside that formula.
	''' </summary>
	Private Function Rounding(ByVal temp As Double, ByVal RoundTo As Single) As Double

		If temp > 9999999 Or temp < -9999999 Then
			Return temp
		End If

		Dim Orig As Double = temp
		Dim Flag As Integer = 1
		If temp < 0 Then Flag = -1

		temp = Math.Abs(temp)

		If Int(RoundTo * 100) / 100 = 0.01F Then
			' This adds half a cent and floors, e.g. 12.346 → Int(1235.1)/100 = 12.35.
			temp = Int((temp + 0.005) * 100) / 100 * Flag
		End If
		If Int(RoundTo * 100) / 100 = 0.05F Then
			' Rounds to the nearest 0.05, e.g. 3.12 → Int(3.145*20)=62 → 3.10.
			temp = Int((temp + 0.025) * 20) / 20 * Flag
		End If
		If Int(RoundTo * 1000) / 1000 = 0.055F Then
			' Always rounds up to the next 0.05 unless already on one, e.g. 3.11 →
			' Int(62.2+0.99)=63 → 3.15.
			temp = Int(temp * 20 + 0.99) / 20 * Flag
		End If
		If Int(RoundTo * 100) / 100 = 0.1F Then
			' Rounds to the nearest 0.1, e.g. 7.34 → Int(73.9)=73 → 7.3.
			temp = Int((temp + 0.05) * 10) / 10 * Flag
		End If
		Rounding = temp

	End Function

	Private Function RePriceInvoice(ByVal dt As DataTable, ByVal CustCode As String, _
									ByVal ServerIP As String, ByVal DBLocation As String) As DataTable

		' A one-column table of part codes, one per invoice line in line order, is sent for
		' pricing.
		Dim Product As DataTable = New DataTable
		Dim drow As DataRow

		Dim i As Integer = 0
		Product.Columns.Add("Part", System.Type.GetType("System.String"))
		For i = 0 To dt.Rows.Count - 1
			drow = Product.NewRow
			drow("Part") = dt.Rows(i)("Part")
			Product.Rows.Add(drow)
		Next
		Dim strProduct As String
		strProduct = CreateDXFromDataTable(Product, 0)
		strProduct = strProduct.Replace("<", "`").Replace("&", "^")
		Dim strPostData As String
		strPostData = "f=getcustomerpricingdx&dxproduct=" & _
			strProduct & "&lcn=" & DBLocation & "&custcode=" & CustCode & "&rebate=false" & _
			"&promoyn=false"
		Dim dsProduct As DataSet
		dsProduct = getServerData(ServerIP, strPostData)
		If Mid(dsProduct.DataSetName, 1, 1) = "!" Then
			' The pricing error is passed back through the table's name rather than an exception.
			' createInterCompanyIE checks for it.
			dt.TableName = dsProduct.DataSetName
			Return dt
		End If
		Product = dsProduct.Tables(0)

		For i = 0 To dt.Rows.Count - 1
			' Response row i is taken as the price for invoice line i, so the server must return
			' one row per part in the same order.
			dt.Rows(i)("Price") = Val(Product.Rows(i)("CustomerPrice") & "")
			' Nett is price times supplied quantity, e.g. 4.50 × 3 = 13.50. Disc is not applied.
			dt.Rows(i)("Nett") = Val(dt.Rows(i)("Price")) * Val(dt.Rows(i)("Supp"))
		Next
		Return dt
	End Function
	''' <summary>
	''' Builds a two-row DX for one transaction header, always from row 0 of dt: field names first,
	''' then values. TrnType picks between keeping the source customer (TI) and rebranding the
	''' invoice to CustCode (IE).
	''' </summary>
	Private Function createPbstransDX(ByVal dt As DataTable, TrnType As String, ByVal CustCode As String) As String
		Dim strFields(69) As String
		Dim strDX As String

		strFields(0) = "UID"
		strFields(1) = "TransactionType"
		strFields(2) = "ID"
		strFields(3) = "CustCode"
		strFields(4) = "Billto"
		strFields(5) = "Name"
		strFields(6) = "Address1"
		strFields(7) = "Address2"
		strFields(8) = "Address3"
		strFields(9) = "DelNme"
		strFields(10) = "DelAd1"
		strFields(11) = "DelAd2"
		strFields(12) = "DelAd3"
		strFields(13) = "Orderno"
		strFields(14) = "PackSlip"
		strFields(15) = "TaxNumber"
		strFields(16) = "Salesman"
		strFields(17) = "DueDate"
		strFields(18) = "Courier"
		strFields(19) = "ConNote"
		strFields(20) = "Cartons"
		strFields(21) = "PackedBy"
		strFields(22) = "Weight"
		strFields(23) = "Labels"
		strFields(24) = "SubTotal"
		strFields(25) = "Freight"
		strFields(26) = "Labour"
		strFields(27) = "SalesTax"
		strFields(28) = "Total"
		strFields(29) = "Note"
		strFields(30) = "EntryDate"
		strFields(31) = "COReference"
		strFields(32) = "CsgnIE"
		strFields(33) = "CsgnList"
		strFields(34) = "CsgnFrom"
		strFields(35) = "Recall"
		strFields(36) = "Account"
		strFields(37) = "Backorders"
		strFields(38) = "Scan"
		strFields(39) = "UserID"
		strFields(40) = "CashDiscRate"
		strFields(41) = "CashDiscAmount"
		strFields(42) = "CommRate"
		strFields(43) = "CommAmount"
		strFields(44) = "PayDays"
		strFields(45) = "PayDate"
		strFields(46) = "PayMethod"
		strFields(47) = "AllowCashDisc"
		strFields(48) = "KitUpdating"
		strFields(49) = "Tendered"
		strFields(50) = "Change"
		strFields(51) = "InvType"
		strFields(52) = "CurrentDept"
		strFields(53) = "AdjustStock"
		strFields(54) = "GLCode"
		strFields(55) = "Drawer"
		strFields(56) = "Bank"
		strFields(57) = "Branch"
		strFields(58) = "BankReference"
		strFields(59) = "InvoicedBy"
		strFields(60) = "CheckedBy"
		strFields(61) = "AuthCode"
		strFields(62) = "COUserID"
		strFields(63) = "InvPaid"
		strFields(64) = "ApplyInvoiceNo"
		strFields(65) = "BatchID"
		strFields(66) = "PbsDate"
		strFields(67) = "InterCompanyStatus"
		strFields(68) = "RepriceInvoice"
		strFields(69) = "Reference"
		' The names are joined before the same array is reused for the values, so positions in
		' both rows line up.
		strDX = Join(strFields, "~_")
		strFields(0) = 0
		' UID goes out as 0 and ID as blank.
		strFields(1) = TrnType
		strFields(2) = ""
		If TrnType = "TI" Then
			strFields(3) = dt.Rows(0).Item("CustCode") & ""
			strFields(4) = dt.Rows(0).Item("Billto") & ""
			strFields(5) = dt.Rows(0).Item("Name") & ""
			strFields(6) = dt.Rows(0).Item("Address1") & ""
			strFields(7) = dt.Rows(0).Item("Address2") & ""
			strFields(8) = dt.Rows(0).Item("Address3") & ""
		Else
			' For IE the target customer is both customer and bill-to. The source customer code
			' and invoice number are kept in the address lines.
			strFields(3) = CustCode
			strFields(4) = CustCode
			strFields(5) = "HARBORLINE"
			strFields(6) = ""
			strFields(7) = "CustCode: " & dt.Rows(0).Item("CustCode") & ""
			strFields(8) = "Cust Invoice: " & dt.Rows(0).Item("InvNo") & ""
		End If
		strFields(9) = dt.Rows(0).Item("DelNme") & ""
		strFields(10) = dt.Rows(0).Item("DelAd1") & ""
		strFields(11) = dt.Rows(0).Item("DelAd2") & ""
		strFields(12) = dt.Rows(0).Item("DelAd3") & ""
		If TrnType = "TI" Then
			strFields(13) = dt.Rows(0).Item("InvNo") & ""
		Else
			strFields(13) = dt.Rows(0).Item("InvNo") & ""
		End If
		strFields(14) = dt.Rows(0).Item("CustCode") & ""
		strFields(15) = dt.Rows(0).Item("TaxNumber") & ""
		strFields(16) = dt.Rows(0).Item("Salesman") & ""
		strFields(17) = dt.Rows(0).Item("DueDate") & ""
		strFields(18) = dt.Rows(0).Item("Courier") & ""
		strFields(19) = dt.Rows(0).Item("ConNote") & ""
		strFields(20) = dt.Rows(0).Item("Cartons") & ""
		strFields(21) = dt.Rows(0).Item("PackedBy") & ""
		strFields(22) = dt.Rows(0).Item("Weight") & ""
		strFields(23) = ""
		strFields(24) = dt.Rows(0).Item("SubTotal") & ""
		strFields(25) = dt.Rows(0).Item("Freight") & ""
		strFields(26) = dt.Rows(0).Item("Labour") & ""
		strFields(27) = dt.Rows(0).Item("SalesTax") & ""
		strFields(28) = dt.Rows(0).Item("Total") & ""
		strFields(29) = dt.Rows(0).Item("Message") & ""
		strFields(30) = dt.Rows(0).Item("EntryDate") & ""
		strFields(31) = dt.Rows(0).Item("COReference") & ""
		strFields(32) = dt.Rows(0).Item("Area") & ""
		strFields(33) = dt.Rows(0).Item("Area") & ""
		strFields(34) = dt.Rows(0).Item("TOArea") & ""
		If TrnType = "IE" Then
			' For IE, Reference replaces the Area values set above, so TOArea is the only
			' Area-derived field left.
			strFields(32) = dt.Rows(0).Item("Reference") & ""
			strFields(33) = dt.Rows(0).Item("Reference") & ""
		End If
		strFields(35) = ""
		strFields(36) = 1
		strFields(37) = 1
		strFields(38) = 0
		strFields(39) = dt.Rows(0).Item("UserID") & ""
		strFields(40) = dt.Rows(0).Item("CashDiscRate") & ""
		strFields(41) = dt.Rows(0).Item("CashDiscAmount") & ""
		strFields(42) = dt.Rows(0).Item("CommRate") & ""
		strFields(43) = dt.Rows(0).Item("CommAmount") & ""
		strFields(44) = dt.Rows(0).Item("PayDays") & ""
		strFields(45) = dt.Rows(0).Item("PayDate") & ""
		If TrnType = "IE" Then
			' IE invoices get payment method "9" and zero Tendered/Change. TI copies the source
			' PmtMethod and cash values.
			strFields(46) = "9"
		Else
			strFields(46) = dt.Rows(0).Item("PmtMethod")
		End If
		strFields(47) = ""
		strFields(48) = 0
		strFields(49) = dt.Rows(0).Item("Tendered") & ""
		strFields(50) = dt.Rows(0).Item("Change") & ""
		If TrnType = "IE" Then
			strFields(49) = "0"
			strFields(50) = "0"
		End If
		If TrnType = "TI" Then
			strFields(51) = "T"
		Else
			strFields(51) = "I"
		End If

		strFields(52) = dt.Rows(0).Item("DeptCode")
		strFields(53) = 1    'stkupdating
		strFields(54) = dt.Rows(0).Item("GLCode") & ""
		strFields(55) = dt.Rows(0).Item("Drawer") & ""
		strFields(56) = dt.Rows(0).Item("Bank") & ""
		strFields(57) = dt.Rows(0).Item("Branch") & ""
		strFields(58) = ""
		strFields(59) = dt.Rows(0).Item("InvoicedBy") & ""
		strFields(60) = dt.Rows(0).Item("CheckedBy") & ""
		strFields(61) = ""
		strFields(62) = ""
		If TrnType = "TI" Then
			' A TI invoice is marked fully paid at its total, while an IE invoice goes out with
			' nothing paid.
			strFields(63) = dt.Rows(0).Item("Total") & ""
		Else
			strFields(63) = 0
		End If
		strFields(64) = ""
		strFields(65) = ""
		strFields(66) = ""
		' Every record built here is flagged as inter-company.
		strFields(67) = "Y"
		strFields(68) = 0    'RepriceInvoice
		strFields(69) = dt.Rows(0).Item("Reference") & ""

		strDX = strDX & "~|" & Join(strFields, "~_")


		Return strDX
	End Function

	''' <summary>
	''' Builds the line-item DX in the same header-then-rows layout. BkOrd, Cost and AltPart are
	''' renamed to BOrd, UnitCost and CustomerPart. An empty table yields only the header row.
	''' </summary>
	Private Function createStktransDX(ByVal dt As DataTable, ByVal TrnType As String, ByVal CustCode As String) As String
		Dim strFields(16) As String
		Dim strDX As String
		Dim intCounter As Integer = 0

		strFields(0) = "UID"
		strFields(1) = "ApplyUID"
		strFields(2) = "Lne"
		strFields(3) = "Part"
		strFields(4) = "Desc"
		strFields(5) = "TaxCode"
		strFields(6) = "Ord"
		strFields(7) = "Supp"
		strFields(8) = "BOrd"
		strFields(9) = "RefPrice"
		strFields(10) = "Disc"
		strFields(11) = "Price"
		strFields(12) = "Nett"
		strFields(13) = "UnitCost"
		strFields(14) = "SerialNo"
		strFields(15) = "CustomerPart"

		strDX = Join(strFields, "~_")

		For intCounter = 0 To dt.Rows.Count - 1
			' Each line goes out with UID 0 and a blank ApplyUID.
			strFields(0) = 0
			strFields(1) = ""
			strFields(2) = dt.Rows(intCounter).Item("Lne") & ""
			strFields(3) = dt.Rows(intCounter).Item("Part") & ""
			strFields(4) = dt.Rows(intCounter).Item("Desc") & ""
			strFields(5) = dt.Rows(intCounter).Item("TaxCode") & ""
			strFields(6) = dt.Rows(intCounter).Item("Ord") & ""
			strFields(7) = dt.Rows(intCounter).Item("Supp") & ""
			strFields(8) = dt.Rows(intCounter).Item("BkOrd") & ""
			strFields(9) = dt.Rows(intCounter).Item("RefPrice") & ""
			strFields(10) = dt.Rows(intCounter).Item("Disc") & ""
			strFields(11) = dt.Rows(intCounter).Item("Price") & ""
			strFields(12) = dt.Rows(intCounter).Item("Nett") & ""
			strFields(13) = dt.Rows(intCounter).Item("Cost") & ""
			strFields(14) = dt.Rows(intCounter).Item("SerialNo") & ""
			strFields(15) = dt.Rows(intCounter).Item("AltPart") & ""

			strDX = strDX & "~|" & Join(strFields, "~_")
		Next



		Return strDX
	End Function

End Module
