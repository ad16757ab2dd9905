Partial Public Class DraleRex : Inherits System.Web.UI.Page

#Region "Page Methods"

   ''' <summary>
   ''' Deletes a product only after a chain of checks; each failed check closes what is open and
   ''' throws, and the Catch turns that into a "!" message. The product must exist and have zero
   ''' InStk, CustOrd, SuppOrd and BkOrd quantities. It must have no CO, BO or SO StkTrans lines
   ''' with non-zero Ord in pbo.mdb. It must also have no StkTrans lines with positive Ord due on or
   ''' after the 24-month cutoff. Dependent rows go first, then the product.
   ''' </summary>
   Public Function deleteProduct(ByVal dbLocation As String, ByVal part As String) As String
      ' /// delete product method ///
      Dim db As DAO.Database = Nothing
      Try
         '   CREATE DBENGINE ...
         Dim dbEngine As New DAO.DBEngine
         Dim rsProd As DAO.Recordset, rsInfo As DAO.Recordset
         Dim sResults As String = ""
         '   AUTOPOSITION DB LOCATION ...
         If dbLocation = Chr(46) Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
         End If
         ' "./data/co1" becomes the base folder followed by "data\co1".
         If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
         End If
         ' A value with no backslash is treated as a short name. "co1" has no dot and becomes
         ' "\co1"; "srv.co1" has its dots turned into separators and becomes "srv\co1".
         If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, Chr(46)) = 0 Then
               dbLocation = Chr(92) & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
         End If
         If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
         End If
         ' A trailing backslash is guaranteed, so file names are appended directly below.
         If Microsoft.VisualBasic.Right(dbLocation, 1) <> "\" Then
            dbLocation += "\"
         End If
         '   OPEN DATABASE/TABLE ...
         Dim CurPath As String = CurDir()
         ' Changes the process's current directory, and its drive when the path begins with a
         ' letter and colon.
         ChDir(dbLocation)
         If Mid(dbLocation, 2, 1) = ":" Then
            ChDrive(Mid(dbLocation, 1, 1))
         End If
         db = dbEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
         ' The three tables are joined without a condition, so the first row supplies Activated999
         ' and PbsDate. sDat then picks which file the 24-month check reads: pbo.mdb when
         ' Activated999 is true, otherwise pbs.mdb.
         rsInfo = db.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
         Dim demo As Boolean = rsInfo.Fields("Activated999").Value, PbsDate As Date = rsInfo.Fields("PbsDate").Value
         rsInfo.Close()
         Dim sDat As String
         If demo = True Then sDat = "pbo.mdb" Else sDat = "pbs.mdb"
         rsProd = db.OpenRecordset("Product")
         rsProd.Index = "Part"
         rsProd.Seek("=", part)
         If rsProd.NoMatch Then
            rsProd.Close()
            db.Close()
            Throw New System.Exception("Product:" & part & "  not found..")
         End If
         ' VB's Or evaluates every operand. Empty fields become Val("") = 0 and so do not block
         ' deletion.
         If Val(rsProd.Fields("InStkQty").Value & "") <> 0 Or Val(rsProd.Fields("CustOrdQty").Value & "") <> 0 Or
            Val(rsProd.Fields("SuppOrdQty").Value & "") <> 0 Or Val(rsProd.Fields("BkOrdQty").Value & "") <> 0 Then
            rsProd.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a product with stock on hand or active orders...")
         End If
         Dim rsSo As DAO.Recordset
         ' The IN clause reads pbo.mdb through the pbs.mdb connection. Single quotes in the part
         ' are doubled to keep the SQL literal intact. RecordCount is at least 1 as soon as any
         ' row matches, so no MoveLast is needed.
         rsSo = db.OpenRecordset("Select * from stktrans in '" & dbLocation & "pbo.mdb' where Part ='" & Replace(part, "'", "''") & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='SO')")
         If rsSo.RecordCount > 0 Then
            rsSo.Close()
            rsProd.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a product with active orders...")
         End If
         rsSo.Close()
         ' The cutoff is PbsDate minus 24 months, formatted as dd/MMM/yyyy. The Mid statement then
         ' overwrites the day with "01", so the window starts on the first of that month.
         Dim pdate As String = Format(DateAdd("m", -24, PbsDate), "dd/MMM/yyyy")
         Mid(pdate, 1, 2) = "01"
         Dim rs As DAO.Recordset = db.OpenRecordset("Select * from stktrans in '" & dbLocation & sDat & "' where Part ='" & Replace(part, "'", "''") & "' and duedate >= #" & pdate & "# and ord > 0")
         If rs.RecordCount > 0 Then
            rs.Close()
            rsProd.Close()
            db.Close()
            Throw New System.Exception("Cannot delete Product as there are active transactions for this part within past 24 months.")
         End If
         rs.Close()
         ' Related rows in ProdStat, ProdLcn, ProdCsgn and ProdPict (by Part) and ProdAlt (by
         ' SuppProd) are removed before the product row.
         db.Execute("Delete * from Prodstat where Part = '" & Replace(part, "'", "''") & "'")
         db.Execute("Delete * from ProdLcn where Part = '" & Replace(part, "'", "''") & "'")
         db.Execute("Delete * from ProdCsgn where Part = '" & Replace(part, "'", "''") & "'")
         db.Execute("Delete * from ProdPict where Part = '" & Replace(part, "'", "''") & "'")
         db.Execute("Delete * from ProdAlt where SuppProd = '" & Replace(part, "'", "''") & "'")
         ' rsProd is still positioned on the product found by the Seek, so that record is deleted.
         DeleteRec(rsProd)
         rsProd.Close()
         db.Close()
         Return "Success"
      Catch EX As Exception
         ' Recordsets are closed before each Throw, so only the database is left for CloseAll.
         PBS.CloseAll(db)
         Return "!" & EX.Message
      End Try
   End Function

   ''' <summary>
   ''' Follows the same path handling, Info lookup and cutoff as deleteProduct. It blocks on a
   ''' non-zero Total, SalValYtd or RecYtd. It also blocks on open CO, BO or QT lines in pbo.mdb's
   ''' StkTrans with this Reference, or on IE, CR or TI PbsTrans rows due since the cutoff. Only the
   ''' Customer row is deleted; no related tables are cleared.
   ''' </summary>
   Public Function deleteCustomer(ByVal dbLocation As String, ByVal custcode As String) As String
      ' /// delete customer method ///
      Dim db As DAO.Database = Nothing
      Try
         '   CREATE DBENGINE ...
         Dim dbEngine As New DAO.DBEngine
         '   AUTOPOSITION DB LOCATION ...
         If dbLocation = Chr(46) Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
         End If
         If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
         End If
         If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, Chr(46)) = 0 Then
               dbLocation = Chr(92) & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
         End If
         If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
         End If
         If Microsoft.VisualBasic.Right(dbLocation, 1) <> "\" Then
            dbLocation += "\"
         End If
         '   OPEN DATABASE/TABLE ...
         Dim rsCust As DAO.Recordset, rsInfo As DAO.Recordset
         Dim CurPath As String = CurDir()
         ChDir(dbLocation)
         If Mid(dbLocation, 2, 1) = ":" Then
            ChDrive(Mid(dbLocation, 1, 1))
         End If
         db = dbEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
         rsInfo = db.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
         Dim demo As Boolean = rsInfo.Fields("Activated999").Value, PbsDate As Date = rsInfo.Fields("PbsDate").Value
         rsInfo.Close()
         Dim sDat As String
         If demo = True Then sDat = "pbo.mdb" Else sDat = "pbs.mdb"
         rsCust = db.OpenRecordset("Customer")
         rsCust.Index = "CustCode"
         rsCust.Seek("=", custcode)
         If rsCust.NoMatch Then
            rsCust.Close()
            db.Close()
            Throw New System.Exception("Customer:" & custcode & "  not found..")
         End If
         ' Balance and year-to-date figures must all be zero; empty fields count as zero.
         If Val(rsCust.Fields("Total").Value & "") <> 0 Or Val(rsCust.Fields("SalValYtd").Value & "") <> 0 Or Val(rsCust.Fields("RecYtd").Value & "") <> 0 Then
            rsCust.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a customer with a balance or active statistics ...")
         End If
         Dim rsSo As DAO.Recordset
         ' Customer orders are matched through StkTrans.Reference, not a customer-code column.
         rsSo = db.OpenRecordset("Select * from stktrans in '" & dbLocation & "pbo.mdb' where reference ='" & Replace(custcode, "'", "''") & "' and ord <>0 and (trntype = 'CO' or trntype = 'BO' or trntype ='QT')")
         If rsSo.RecordCount > 0 Then
            rsSo.Close()
            rsCust.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a customer with active orders...")
         End If
         rsSo.Close()
         Dim pdate As String = Format(DateAdd("m", -24, PbsDate), "dd/MMM/yyyy")
         Mid(pdate, 1, 2) = "01"
         ' PbsTrans is matched on CustCode in the file picked by sDat. The # delimiters make Jet
         ' parse pdate as a date.
         Dim rs As DAO.Recordset = db.OpenRecordset("Select * from pbstrans in '" & dbLocation & sDat & "' where Custcode ='" & Replace(custcode, "'", "''") & "' and duedate >= #" & pdate & "# and (trntype = 'IE' or trntype ='CR' or trntype = 'TI')")
         If rs.RecordCount > 0 Then
            rs.Close()
            rsCust.Close()
            db.Close()
            Throw New System.Exception("Cannot delete Customer as there are active transactions within past 24 months.")
         End If
         rs.Close()
         DeleteRec(rsCust)
         rsCust.Close()
         db.Close()
         Return "Success"
      Catch EX As Exception
         PBS.CloseAll(db)
         Return "!" & EX.Message
      End Try
   End Function

   ''' <summary>
   ''' Mirrors deleteCustomer for suppliers. It blocks on a non-zero Total or PurValYtd, on SO lines
   ''' with non-zero Ord referencing the supplier, or on GI or SP PbsTrans rows since the cutoff. It
   ''' then deletes only the Supplier row.
   ''' </summary>
   Public Function deleteSupplier(ByVal dbLocation As String, ByVal suppcode As String) As String
      ' /// delete supplier method ///
      Dim db As DAO.Database = Nothing
      Try
         '   CREATE DBENGINE ...
         Dim dbEngine As New DAO.DBEngine
         '   AUTOPOSITION DB LOCATION ...
         If dbLocation = Chr(46) Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory
         End If
         If Left(dbLocation, 2) = "./" Then
            dbLocation = AppDomain.CurrentDomain.BaseDirectory & Mid(dbLocation, 3, Len(dbLocation) - 2)
            dbLocation = dbLocation.Replace("/", "\")
         End If
         If dbLocation > "" And InStr(dbLocation, "\") = 0 Then
            If InStr(dbLocation, Chr(46)) = 0 Then
               dbLocation = Chr(92) & dbLocation
            End If
            dbLocation = dbLocation.Replace(".", "\")
         End If
         If dbLocation = "" Then
            dbLocation = "c:\pbsvb"
         End If
         If Microsoft.VisualBasic.Right(dbLocation, 1) <> "\" Then
            dbLocation += "\"
         End If
         '   OPEN DATABASE/TABLE ...
         Dim rsSupp As DAO.Recordset, rsInfo As DAO.Recordset
         Dim CurPath As String = CurDir()
         ChDir(dbLocation)
         If Mid(dbLocation, 2, 1) = ":" Then
            ChDrive(Mid(dbLocation, 1, 1))
         End If
         db = dbEngine.OpenDatabase(dbLocation & "pbs.mdb", False, False, ";pwd=" & dbPwd)
         rsInfo = db.OpenRecordset("Select PbsDate,Activated999 from Info,PbsInfo,Businfo")
         Dim demo As Boolean = rsInfo.Fields("Activated999").Value, PbsDate As Date = rsInfo.Fields("PbsDate").Value
         rsInfo.Close()
         Dim sDat As String
         If demo = True Then sDat = "pbo.mdb" Else sDat = "pbs.mdb"
         rsSupp = db.OpenRecordset("Supplier")
         rsSupp.Index = "SuppCode"
         rsSupp.Seek("=", suppcode)
         If rsSupp.NoMatch Then
            rsSupp.Close()
            db.Close()
            Throw New System.Exception("Supplier:" & suppcode & "  not found..")
         End If
         ' Suppliers have no receipts figure to check, only the balance and purchases year to
         ' date.
         If Val(rsSupp.Fields("Total").Value & "") <> 0 Or Val(rsSupp.Fields("PurValYtd").Value & "") <> 0 Then
            rsSupp.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a supplier with a balance or active statistics ...")
         End If
         Dim rsSo As DAO.Recordset
         rsSo = db.OpenRecordset("Select * from stktrans in '" & dbLocation & "pbo.mdb' where reference ='" & Replace(suppcode, "'", "''") & "' and ord <>0 and (trntype = 'SO')")
         If rsSo.RecordCount > 0 Then
            rsSo.Close()
            rsSupp.Close()
            db.Close()
            Throw New System.Exception("Cannot delete a supplier with active orders...")
         End If
         rsSo.Close()
         Dim pdate As String = Format(DateAdd("m", -24, PbsDate), "dd/MMM/yyyy")
         Mid(pdate, 1, 2) = "01"
         ' Supplier transactions are matched on PbsTrans.SuppCode over the same cutoff window as
         ' customers.
         Dim rs As DAO.Recordset = db.OpenRecordset("Select * from pbstrans in '" & dbLocation & sDat & "' where SuppCode ='" & Replace(suppcode, "'", "''") & "' and duedate >= #" & pdate & "# and (trntype = 'GI' or trntype ='SP')")
         If rs.RecordCount > 0 Then
            rs.Close()
            rsSupp.Close()
            db.Close()
            Throw New System.Exception("Cannot delete Supplier as there are active transactions within past 24 months.")
         End If
         rs.Close()
         DeleteRec(rsSupp)
         rsSupp.Close()
         db.Close()
         Return "Success"
      Catch EX As Exception
         PBS.CloseAll(db)
         Return "!" & EX.Message
      End Try
   End Function

#End Region

End Class
