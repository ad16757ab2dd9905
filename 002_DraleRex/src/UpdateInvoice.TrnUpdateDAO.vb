' Builds one invoice-line transaction record in the DAO recordset tbl from row Row of stkO and the
' header values in row 1 of pbsO. It first derives tax, profit, pre-tax and tax-inclusive prices,
' using one of two formulas depending on whether prices include GST. Credit notes get negative
' amounts. It then either adds a new record or edits the current one, fills its fields, and, when
' serial tracking is on, writes one SerialNumbers row per listed serial. When PartYN is set,
' product details come from the current Prodset record, so the caller must position Prodset first.
' Any failed add, edit or update raises an exception that the Catch turns into errorMessage and a
' False result.
Partial Public Class UpdateInvoice

  Public Function TrnUpdateDAO(ByRef tbl As DAO.Recordset, ByVal Row As Integer, ByVal TransType As String, ByVal PartYN As Boolean) As Boolean
    Try
      Dim Areaa, TarAreaa As String
      Areaa = ""
      TarAreaa = ""
      Dim Lne, Sign As Integer
      Lne = Row
      Sign = 1

      ' Credit invoices ("C") use Sign -1, so quantities, Nett, tax and profit are stored
      ' negative, while prices and cost stay positive.
      If InvType = "C" Then Sign = -1
      Dim TaxRate, TaxAmt, ProfitAmt, Nett, Qty, Supp, Cost, RPrice, InvPrice, PreTaxPrice As Double

      Qty = Val(getO(stkO, Lne, "Supp"))
      Cost = Val(getO(stkO, Lne, "UnitCost"))
      RPrice = Val(getO(stkO, Lne, "Price"))
      Nett = Val(getO(stkO, Lne, "Nett"))

      TaxRate = TaxpcDAO(getO(stkO, Lne, "TaxCode"))
      ' GSTInvPrice = 0 means Price excludes tax. For example, Nett 100 at 15% gives TaxAmt 15,
      ' and RPrice 10 gives InvPrice 11.5.
      If GSTInvPrice = 0 Then
        TaxAmt = Nett * TaxRate / 100
        ' A customer whose TaxNumber is EXEMPT is charged no tax, and the tax-inclusive price
        ' stays equal to the plain price.
        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then TaxAmt = 0
        ProfitAmt = Qty * (RPrice - Cost)
        Supp = Nett
        PreTaxPrice = RPrice
        InvPrice = RPrice * (100 + TaxRate) / 100
        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then InvPrice = RPrice
      Else
        ' Here the prices already include tax, so the tax is extracted rather than added. For
        ' example, Nett 115 at 15% gives 115/1.15 = 100, so TaxAmt is 15, Supp is 100, and RPrice
        ' 11.5 gives PreTaxPrice 10. Profit is reduced by TaxAmt because RPrice is tax-inclusive.
        TaxAmt = Nett / ((100 + TaxRate) / 100) * TaxRate / 100
        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then TaxAmt = 0
        ProfitAmt = Qty * (RPrice - Cost) - TaxAmt
        Supp = Nett - TaxAmt
        PreTaxPrice = RPrice / ((100 + TaxRate) / 100)
        If Trim(getO(pbsO, 1, "TaxNumber")) = "EXEMPT" Then PreTaxPrice = RPrice
        InvPrice = RPrice
      End If
      ' CG and CT transactions always record zero profit.
      If TransType = "CG" Or TransType = "CT" Then ProfitAmt = 0
      ' Without Activated999 a new record is always added. With it, an IE line that has a UID goes
      ' through EditRec instead, when the BOSystem flag is set or the line has no back order, so
      ' tbl must already sit on that line's record.
      If Activated999 = False Then
        If AddNewRec(tbl) = False Then GoTo bad
      Else
        If TransType = "IE" And Val(getO(stkO, Lne, "UID")) > 0 And (Infoset.Fields("BOSystem").Value = True Or (Infoset.Fields("BOSystem").Value = False And Val(getO(stkO, Lne, "BOrd")) = 0)) Then
          If EditRec(tbl) = False Then GoTo bad
        Else
          If AddNewRec(tbl) = False Then GoTo bad
        End If
      End If
      Qtrn(tbl, "PartsLabour", "P")
      Qtrn(tbl, "ID", TransType & Trim(InvoiceNo))
      Qtrn(tbl, "Reference", getO(pbsO, 1, "CustCode"))
      Qtrn(tbl, "OrderNo", getO(pbsO, 1, "OrderNo"))
      ' When AdjustStock is zero, OrderNo is replaced by a marker text in place of the real order
      ' number.
      If Val(getO(pbsO, 1, "AdjustStock")) = 0 Then Qtrn(tbl, "OrderNo", "No Stk Adj") 'Donot Adjust Stock
      Qtrn(tbl, "PackSlip", getO(pbsO, 1, "PackSlip"))
      Qtrn(tbl, "InvNo", InvoiceNo)
      Qtrn(tbl, "DueDate", DueDateDT.ToString("dd/MMM/yyyy"))
      Qtrn(tbl, "LastModified", PBSDateDT.ToString("dd/MMM/yyyy"))
      Qtrn(tbl, "TrnType", TransType)
      Qtrn(tbl, "UserID", PBSUser)
      Qtrn(tbl, "SalesMan", getO(pbsO, 1, "SalesMan"))
      ' Areaa is the source area used for Location and WHQty. TarAreaa is the destination, which
      ' only CT transactions read.
      Areaa = CsgnList
      TarAreaa = CsgnList
      If Infoset.Fields("CsgnYN").Value = True Then
        Qtrn(tbl, "FromArea", Trim(CsgnList))
        Areaa = CsgnList
        TarAreaa = CsgnList
        ' For a transfer ("X"), stock moves from CsgnFrom to CsgnList. If isTransitAreaDAO returns
        ' -1 and the destination's area record has UseTransitArea set, ToArea becomes TRNST
        ' instead.
        If InvType = "X" Then
          Qtrn(tbl, "FromArea", CsgnFrom)
          Areaa = CsgnFrom
          Qtrn(tbl, "ToArea", Trim(CsgnList))
          If isTransitAreaDAO(CsgnFrom, CsgnList) = -1 Then
            'Transit Area
            CsgnAreaSet.Seek("=", CsgnList)
            TarAreaa = CsgnList
            If Not CsgnAreaSet.NoMatch Then
              If CsgnAreaSet.Fields("UseTransitArea").Value = True Then
                Qtrn(tbl, "ToArea", Trim("TRNST"))
                TarAreaa = "TRNST"
              End If
            End If
          End If
        End If
      End If

      Qtrn(tbl, "Part", getO(stkO, Lne, "Part"))
      Qtrn(tbl, "Desc", getO(stkO, Lne, "Desc"))
      Qtrn(tbl, "SerialNo", getO(stkO, Lne, "SerialNo"))
      Dim SNos, Ch, SNo As String
      Dim p, ff, flen As Integer
      SNos = Trim(getO(stkO, Lne, "SerialNo")) 'multiple sno's from pc
      ' SerialNo holds only the first serial, with "+" appended when there are several (for
      ' example "A1,B2" is stored as "A1+"). SerialNumbers keeps the whole list, truncated to the
      ' field size.
      If SNos > "" Then
        p = InStr(SNos, ",")
        flen = SNos.Length
        If p > 0 Then
          Qtrn(tbl, "SerialNo", Left(Mid(SNos, 1, p - 1) & "+", tbl.Fields("SerialNo").Size))
        Else
          Qtrn(tbl, "SerialNo", Left(SNos, tbl.Fields("SerialNo").Size))
        End If
        Qtrn(tbl, "SerialNumbers", Left(SNos, tbl.Fields("SerialNumbers").Size))
        If Businfoset.Fields("TrackSerialNumbers").Value = True Then
          Dim SNoSet As DAO.Recordset
          SNoSet = Pbsdb.OpenRecordset("SerialNumbers")
          SNo = "" : p = 0
          ' The scan closes a serial number at each comma and at the last character, then writes
          ' it as a new row. For example, "A1,B2" writes "A1" at position 3 and "B2" at position
          ' 5. Spaces after a comma stay part of the next serial.
          For ff = 1 To flen
            Ch = Mid(SNos, ff, 1)
            If Ch = "," Or ff = flen Then
              If ff = flen Then SNo = SNo & Ch
              p = p + 1
              AddNewRec(SNoSet)
              SNoSet.Fields("SerialNumber").Value = SNo
              SNoSet.Fields("Part").Value = Trim(getO(stkO, Lne, "Part"))
              SNoSet.Fields("CustCode").Value = getO(pbsO, 1, "CustCode")
              SNoSet.Fields("SaleDate").Value = DueDateDT.ToString("dd/MMM/yyyy")
              SNoSet.Fields("Reference").Value = getO(pbsO, 1, "OrderNo")
              SNoSet.Fields("SaleInvoice").Value = Trim(InvoiceNo)
              UpdateRec(SNoSet)
              SNo = ""
            Else
              SNo = SNo & Ch
            End If
          Next
          SNoSet.Close()
        End If
      End If
      If Trim(getO(stkO, Lne, "TaxCode")) > "" Then Qtrn(tbl, "TaxCode", getO(stkO, Lne, "TaxCode"))
      ' Quantity and amount fields carry the credit sign, but Price, RefPrice and Cost further
      ' down do not.
      Qtrn(tbl, "RetailTax", Val(getO(stkO, Lne, "RetailTax")) * Sign)
      Qtrn(tbl, "Ord", Val(getO(stkO, Lne, "Ord")) * Sign)
      Qtrn(tbl, "Supp", Val(getO(stkO, Lne, "Supp")) * Sign)
      Qtrn(tbl, "BkOrd", Val(getO(stkO, Lne, "BOrd")) * Sign)
      ' A back-order line keeps its quantity only in BkOrd and clears Ord and Supp.
      If TransType = "BO" Then
        Qtrn(tbl, "BkOrd", Val(getO(stkO, Lne, "BOrd")) * Sign)
        Qtrn(tbl, "Ord", 0)
        Qtrn(tbl, "Supp", 0)
      End If

      Qtrn(tbl, "RefPrice", Val(getO(stkO, Lne, "RefPrice")))
      ' RefPrice falls back to Retail when no reference price was given.
      If Val(getO(stkO, Lne, "RefPrice")) = 0 And Val(getO(stkO, Lne, "Retail")) > 0 Then Qtrn(tbl, "RefPrice", Val(getO(stkO, Lne, "Retail")))
      Qtrn(tbl, "Disc", Trim(getO(stkO, Lne, "Disc")))
      Qtrn(tbl, "Price", Val(getO(stkO, Lne, "Price")))
      Qtrn(tbl, "InvPrice", Val(getO(stkO, Lne, "Price")))
      ' FOB defaults to the line price when the line has no FOB value.
      If Val(getO(stkO, Lne, "FOB")) <> 0 Then Qtrn(tbl, "FOB", Val(getO(stkO, Lne, "FOB")))
      If Val(getO(stkO, Lne, "FOB")) = 0 Then Qtrn(tbl, "FOB", Val(getO(stkO, Lne, "Price")))

      Qtrn(tbl, "Nett", Val(getO(stkO, Lne, "Nett")) * Sign) ' qty * price
      Qtrn(tbl, "TaxStatus", Left(getO(pbsO, 1, "TaxNumber"), 1))
      Qtrn(tbl, "SalesTax", TaxAmt * Sign)
      Qtrn(tbl, "Cost", Val(getO(stkO, Lne, "UnitCost")))
      Qtrn(tbl, "Profit", ProfitAmt * Sign)
      Qtrn(tbl, "EnteredFrom", "IE")
      Qtrn(tbl, "RefNote", Trim(getO(stkO, Lne, "CustomerPart")))
      Qtrn(tbl, "TaxPerc", TaxpcDAO(Trim(getO(stkO, Lne, "TaxCode"))))
      Qtrn(tbl, "PreTaxPrice", PreTaxPrice)
      Qtrn(tbl, "TaxPrice", InvPrice)
      Qtrn(tbl, "GST", TaxAmt * Sign)
      If PartYN Then
        ' DutyRate is the product Weight multiplied by the supplied quantity, read from whichever
        ' record Prodset is on.
        Qtrn(tbl, "DutyRate", Val(Prodset.Fields("Weight").Value & "") * Val(getO(stkO, Lne, "Supp")))
        Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
        ' Under consignment, the location comes from the CsgnSet record for this part and source
        ' area. At CsgnWH, a blank or TBA location falls back to the product's own location.
        If CsgnYN Then
          CsgnSet.Seek("=", getO(stkO, Lne, "Part"), Areaa)
          If Not CsgnSet.NoMatch Then
            Qtrn(tbl, "Location", Left(Trim(CsgnSet.Fields("Location").Value & ""), tbl.Fields("Location").Size))
            If Areaa = CsgnWH And (Trim(CsgnSet.Fields("Location").Value & "") = "" Or Trim(CsgnSet.Fields("Location").Value & "") = "TBA") Then
              Qtrn(tbl, "Location", Left(Trim(Prodset.Fields("Location").Value & ""), tbl.Fields("Location").Size))
            End If
          End If
        End If
        Qtrn(tbl, "AltPart", Left(Prodset.Fields("PackSize").Value & "", tbl.Fields("AltPart").Size))
        Qtrn(tbl, "GrpCode", Left(Prodset.Fields("GrpCode").Value & "", tbl.Fields("GrpCode").Size))
        Qtrn(tbl, "Category", Left(Prodset.Fields("Category").Value & "", tbl.Fields("Category").Size))
        ' PackSize joins up to 6 characters of UnitSale and up to 3 of UnitQty with a space.
        Qtrn(tbl, "PackSize", Left(Prodset.Fields("UnitSale").Value & "", 6) & " " & Left(Prodset.Fields("UnitQty").Value & "", 3))
        Qtrn(tbl, "SubGroup", Left(Prodset.Fields("SubGroup").Value & "", tbl.Fields("SubGroup").Size))
        If Trim(getO(stkO, Lne, "PromoNote")) > "" Then
          Qtrn(tbl, "PromoLine", True)
          Qtrn(tbl, "PromoNote", Left(Trim(getO(stkO, Lne, "PromoNote")), tbl.Fields("PromoNote").Size))
        End If
        ' Instkqty is the stock across all areas, while WHQty below is for a single area.
        Qtrn(tbl, "Instkqty", getInStkQtyDAO(getO(stkO, Lne, "Part"), "ALL", CsgnYN))

        If TransType = "CT" Then 'when transfer stock from one location to a differernt location use target wh
          Qtrn(tbl, "WHQty", getInStkQtyDAO(getO(stkO, Lne, "Part"), TarAreaa, CsgnYN))
        Else
          Qtrn(tbl, "WHQty", getInStkQtyDAO(getO(stkO, Lne, "Part"), Areaa, CsgnYN))
        End If
      End If
      ' UserID is written again, this time cut to the field's size.
      Qtrn(tbl, "UserID", Left(PBSUser, tbl.Fields("Userid").Size))
      Qtrn(tbl, "Lne", Lne)
      Qtrn(tbl, "DeptCode", getO(pbsO, 1, "CurrentDept"))
      Qtrn(tbl, "Hour", Hour(Now))
      Qtrn(tbl, "BatchNo", recBatchNo)
      ' A failed update jumps to bad. The thrown exception is caught below, so errorMessage ends
      ' up holding "Error TrnUpdate" followed by its previous text, and the function returns
      ' False.
      If UpdateRec(tbl) = False Then GoTo bad
      TrnUpdateDAO = True
      Exit Function
bad:
      Throw New System.Exception("Error TrnUpdate " & errorMessage)
    Catch ex As Exception
      errorMessage = ex.Message
      TrnUpdateDAO = False
    End Try
  End Function

End Class
