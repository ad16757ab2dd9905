' Opens the PBS and PBO Access databases through DAO and the recordsets this update uses, taking
' stock transactions from PBO only when the BusInfo Activated999 flag is set. CloseRecordsets
' later releases them all. The two batch functions fill recBatchNo from the DAO or SQL source.
' Each reports failure by returning False with the exception text in PBS.errorMessage.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class UpdateKitMfg

	Private Sub OpenRecordsets()
		'Open all recordset (saves time during multiple transactions)

		Pbsdb = DBEngine.OpenDatabase(dbLocation & "\PBS.Mdb", False, False, ";pwd=" & dbPwd)
		Pbodb = DBEngine.OpenDatabase(dbLocation & "\PBO.Mdb", False, False, ";pwd=" & dbPwd)
		Infoset = Pbsdb.OpenRecordset("Info")
		Pbsinfoset = Pbsdb.OpenRecordset("PBSInfo")
		Businfoset = Pbsdb.OpenRecordset("BusInfo")
		' A freshly opened non-empty recordset already sits on its first record, so this reads the
		' first BusInfo row.
		Activated999 = Businfoset.Fields("Activated999").Value
		If Activated999 = True Then
			trn999DB = "PBO.MDB"
		Else
			trn999DB = "PBS.MDB"
		End If
		' This branch follows the same flag as trn999DB, so the stock table and trn999DB name the
		' same database.
		If Activated999 = False Then
			GIStkSet = Pbsdb.OpenRecordset("Stktrans")
		Else
			GIStkSet = Pbodb.OpenRecordset("Stktrans")
		End If
		Prodset = Pbsdb.OpenRecordset("Product")
		PGrphSet = Pbsdb.OpenRecordset("ProdGrph")
		CsgnSet = Pbsdb.OpenRecordset("ProdCsgn")
		CsgnGrphSet = Pbsdb.OpenRecordset("CsgnGrph")
		KitInvSet = Pbsdb.OpenRecordset("Kit")
		csgnareaset = Pbsdb.OpenRecordset("CsgnArea")
		' These Index settings are what allow Seek lookups on the table-type recordsets by area,
		' part, kit code and UID.
		csgnareaset.Index = "Area"
		Prodset.Index = "Part"
		PGrphSet.Index = "Part"
		CsgnGrphSet.Index = "Part"
		CsgnSet.Index = "Part"
		KitInvSet.Index = "KitCode"
		GIStkSet.Index = "UID"
		Infoset.MoveFirst()
		Pbsinfoset.MoveFirst()
		Businfoset.MoveFirst()
	End Sub
	Private Function CloseRecordsets() As Boolean
		'Close all global recordsets (saves time during multiple transactions)

		Try
			' The first Close that throws skips every later one, so the remaining recordsets and
			' databases stay open.
			Infoset.Close()
			Pbsinfoset.Close()
			Businfoset.Close()
			Prodset.Close()
			CsgnSet.Close()
			PGrphSet.Close()
			CsgnGrphSet.Close()
			GIStkSet.Close()
			KitInvSet.Close()
			csgnareaset.Close()
			Pbsdb.Close()
			Pbodb.Close()
			CloseRecordsets = True
		Catch ex As Exception
			PBS.errorMessage = ex.Message
			CloseRecordsets = False
		End Try

	End Function
	Private Function InfoUpdateDAO() As Boolean
		'Get the next batch number

		Try
			recBatchNo = NextBatchNoDAO(-1)
			InfoUpdateDAO = True
		Catch ex As Exception
			PBS.errorMessage = ex.Message
			InfoUpdateDAO = False
		End Try
	End Function
	Private Function InfoUpdateSQL() As Boolean
		'Get the next batch number

		Try
			recBatchNo = NextBatchNoSQL(-1)
			' Unlike the DAO path, this also builds trnID. For example, batch 125 gives "KM125",
			' because Trim removes the leading space Str adds to non-negative numbers.
			trnID = "KM" & Trim(Str(recBatchNo))
			InfoUpdateSQL = True
		Catch ex As Exception
			PBS.errorMessage = ex.Message
			InfoUpdateSQL = False
		End Try
	End Function

End Class
