Imports DraleRex.PBS
Imports System.Web.HttpUtility
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib
Imports System.Data.SqlClient
Imports GemBox.Spreadsheet
Imports DraleRex.Email


Partial Public Class DraleRex
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles one request. rp(0) names the operation, matched case-insensitively, and rp(1) onward
    ''' are its positional arguments, whose count and meaning differ from branch to branch. Each
    ''' branch copies its arguments into locals, rewrites a few shorthand values, calls one worker
    ''' and returns that worker's text unchanged. Every exit also stores the returned text in
    ''' threadResult, so the field and the return value always match. No exception leaves the
    ''' method: any failure becomes a reply that starts with "!".
    ''' </summary>
    Public Function getFunction(ByVal rp() As String) As String
        Try
            ' The connection string is read again at the start of every call, before any branch
            ' runs. Many branches below test whether it is blank to choose between the
            ' file-database worker and the SQL worker, so the value read here decides the path for
            ' this request only.
            SQLConnectionString = getSLQConnectionString()
            Dim sn As String
            Dim SPP As Integer
            Dim MyParameters As String
            ' These locals are scratch slots that many branches reuse with different meanings.
            ' month usually receives a folder argument that the "p" shorthand below turns into a
            ' fixed path. cn3 usually receives a database file name.
            Dim Code, cn1, cn2, cn3, cn4, cd, lc, op, priceGroup As String
            Dim month As String
            Dim ExcludeDSO As String
            Dim ppo As Boolean
            Dim af As Boolean

            ' Only the operation name is lower-cased, so "GetDX" and "getdx" reach the same
            ' branch, while the argument values keep their case. If rp is empty, reading rp(0)
            ' throws here, and the handler returns "!" followed only by the exception message.
            Dim Func1 As String = LCase(rp(0))

            Dim res As String

            res = ""
            ' Branches are tested from top to bottom, and each one ends with Return, so the first
            ' branch whose name matches handles the request.
            If Func1 = "getserverdrives" Then
                res = getServerDrives()
                ' Every branch sets threadResult just before it returns. A new branch must do the
                ' same, or threadResult would keep whatever text it held before this request.
                threadResult = res
                Return res
            End If
            ' The single folder argument is forwarded to DataAccess as received. The "p" shorthand
            ' is not mapped in this branch.
            If Func1 = "refreshpbsdate" Then
                month = rp(1)
                res = DataAccess.refreshPbsDate(month)
                threadResult = res
                Return res
            End If

            ' Exactly five elements are read. A request with fewer throws an index error here, and
            ' the handler turns it into an "!" reply that names the operation.
            If Func1 = "lockdatabase" Then
                month = rp(1)
                Dim username1 As String = rp(2)
                Dim lockType As String = rp(3)
                ' Val reads the leading number and ignores any trailing text, so "30s" gives 30
                ' and an empty string gives 0. The Double result is then rounded into the Integer
                ' timeout.
                Dim secondsTimeOut As Integer = Val(rp(4))
                res = LockDatabase(month, username1, lockType, secondsTimeOut)
                threadResult = res
                Return res
            End If
            If Func1 = "unlockdatabase" Then
                month = rp(1)
                res = UnLockDatabase(month)
                threadResult = res
                Return res
            End If
            ' The lock type comes second here, in rp(2). In lockdatabase it comes third, after the
            ' user name.
            If Func1 = "getlockstatus" Then
                month = rp(1)
                Dim lockType As String = rp(2)
                res = getLockStatus(month, lockType)
                threadResult = res
                Return res
            End If

            If Func1 = "resetdatabases" Then
                month = rp(1)
                res = resetDatabases(month)
                threadResult = res
                Return res
            End If

            ' checkpbs, refreshpbs and refreshdb each take a database argument in rp(1) and a
            ' response format in rp(2), and pass both on without the shorthand mapping used
            ' further down.
            If Func1 = "checkpbs" Then
                Dim DB As String = rp(1)
                Dim responseFormat As String = rp(2)
                res = CheckPBS(DB, responseFormat)
                threadResult = res
                Return res
            End If
            If Func1 = "refreshpbs" Then
                Dim DB As String = rp(1)
                Dim responseFormat As String = rp(2)
                res = RefreshPBS(DB, responseFormat)
                threadResult = res
                Return res
            End If
            If Func1 = "refreshdb" Then
                Dim DB1 As String = rp(1)
                Dim responseFormat As String = rp(2)
                res = RefreshDB(DB1, responseFormat)
                threadResult = res
                Return res
            End If

            ' With only the operation and month sent, zip keeps 32. A third element, even an empty
            ' one, replaces it with its Val reading, so "" gives 0 and "9" gives 9.
            If Func1 = "initialisedatabases" Then
                month = rp(1)
                Dim zip As Integer = 32
                If rp.Length > 2 Then zip = Val(rp(2))
                res = initialiseDatabases(month, zip)
                threadResult = res
                Return res
            End If
            ' The second argument is passed as raw text in cn1. No file-name mapping is applied
            ' here.
            If Func1 = "gettablenames" Then
                month = rp(1)
                cn1 = rp(2)
                res = getTableNames(month, cn1)
                threadResult = res
                Return res
            End If

            ' rp(4) holds the password argument. The handler masks exactly this position with ***
            ' before logging, so if the position ever moves, the mask index must move with it.
            If Func1 = "updateinfofield" Then
                month = rp(1)
                Dim FieldName1 As String = rp(2)
                Dim value1 As String = rp(3)
                Dim password1 As String = rp(4)
                res = updateInfoField(month, FieldName1, value1, password1)
                threadResult = res
                Return res
            End If

            ' The four arguments are passed in the order received. The database argument is used
            ' as given, with no "p" or file-name mapping.
            If Func1 = "addtablefields" Then
                Dim DB1 As String = rp(1)
                Dim tableCode As String = rp(2)
                Dim responseFormat As String = rp(3)
                Dim fieldsStr As String = rp(4)

                res = AddTableFields(DB1, tableCode, responseFormat, fieldsStr)

                threadResult = res
                Return res
            End If


            If Func1 = "createtableuids" Then
                month = rp(1)
                cn1 = rp(2)
                res = CreateTableUIDs(month, cn1)
                threadResult = res
                Return res
            End If

            ' Unlike most branches, the first argument here is cn1 and no folder argument is read
            ' at all.
            If Func1 = "getuidarray" Then
                cn1 = rp(1)
                Dim responseFormat As String = rp(2)
                ' Val turns the encryption flag text into a number, so any non-numeric text
                ' becomes 0.
                Dim encrypt1 As Integer = Val(rp(3))
                res = getuidarray(cn1, responseFormat, encrypt1)
                threadResult = res
                Return res
            End If


            ' createpbsindexes, createpbstableindexes and createpbstables take the database
            ' argument first and the response format second. Only the table variant reads a third
            ' element, the table code.
            If Func1 = "createpbsindexes" Then
                Dim DB1 As String = rp(1)
                Dim responseFormat As String = rp(2)

                res = CreatePBSIndexes(DB1, responseFormat)

                threadResult = res
                Return res
            End If
            If Func1 = "createpbstableindexes" Then
                Dim DB1 As String = rp(1)
                Dim responseFormat As String = rp(2)
                Dim tableCode As String = rp(3)

                res = CreatePBSTableIndexes(DB1, responseFormat, tableCode)

                threadResult = res
                Return res
            End If


            If Func1 = "createpbstables" Then
                Dim DB1 As String = rp(1)
                Dim responseFormat As String = rp(2)

                res = CreatePBSTables(DB1, responseFormat)

                threadResult = res
                Return res
            End If


            ' The database argument and cn1 are forwarded unchanged to the repair routine.
            If Func1 = "repairdatabase" Then
                month = rp(1)
                cn1 = rp(2)
                res = RepairDataBase(month, cn1)
                threadResult = res
                Return res
            End If

            ' The sheet code is optional. If no third element is sent, an empty sheet code is
            ' passed.
            If Func1 = "readexcelfiledx" Then
                Dim path1 As String
                Dim sheetCode As String = ""
                path1 = rp(1)
                If rp.Length > 2 Then sheetCode = rp(2)
                res = readExcelFileDX(path1, sheetCode)
                threadResult = res
                Return res
            End If

            ' Two paths are required, in rp(1) and rp(2). The sheet code moves to rp(3) here and
            ' defaults to empty when it is absent.
            If Func1 = "saveexcelfiledx" Then
                Dim path1 As String
                Dim serverFilePath As String
                Dim sheetCode As String = ""
                path1 = rp(1)
                serverFilePath = rp(2)
                If rp.Length > 3 Then sheetCode = rp(3)
                res = saveExcelFileDX(path1, serverFilePath, sheetCode)
                threadResult = res
                Return res
            End If

            'PBO
            If Func1 = "getfilesize" Then
                ' This branch forwards to DataAccess rather than to a method of this page. The
                ' folder and path are passed exactly as received.
                month = rp(1)
                Dim path1 As String = rp(2)

                res = DataAccess.getFileSize(month, path1)

                threadResult = res
                Return res
            End If
            ' The compression argument stays as text and is handed to the worker without
            ' conversion.
            If Func1 = "getfiledata" Then
                Dim path1 As String = rp(1)
                Dim Compress1 As String = rp(2)
                res = getFileData(path1, Compress1)
                threadResult = res
                Return res
            End If
            ' The data payload in rp(3) is passed untouched. Unlike updatetransactiondx, no
            ' characters are substituted in it.
            If Func1 = "updatefiledata" Then
                month = rp(1)
                cn1 = rp(2)
                Dim tData As String = rp(3)
                res = updateFileData(month, cn1, tData)
                threadResult = res
                Return res
            End If

            ' All three arguments are required and are passed as text, including the compression
            ' setting.
            If Func1 = "copyremotefile" Then
                Dim fromfilepath1 As String = rp(1)
                Dim tofilepath1 As String = rp(2)
                Dim compress1 As String = rp(3)
                res = CopyRemoteFile(fromfilepath1, tofilepath1, compress1)
                threadResult = res
                Return res
            End If

            If Func1 = "getfileversion" Then
                Dim FilePath1 As String = rp(1)
                res = GetFileVersion()
                threadResult = res
                Return res
            End If

            If Func1 = "getinfofields" Then
                month = rp(1)
                cn1 = rp(2)
                res = getInfoFields(month, cn1)
                threadResult = res
                Return res
            End If

            ' updateinfofields carries its password in rp(3), one position earlier than
            ' updateinfofield, and the handler masks that position when logging a failure.
            If Func1 = "updateinfofields" Then
                month = rp(1)
                Dim fields1 As String = rp(2)
                Dim password1 As String = rp(3)
                res = updateInfoFields(month, fields1, password1)
                threadResult = res
                Return res
            End If

            'PBS

            If Func1 = "getcustomerpricingdx" Then 'PBS,DX
                'Get Product Price
                'Parameters: 1: SupCode1  2:dbPath, 3:SourceCurrCode, 4:SendPrices ie ProductID,SuperSessionNo, 5:ViewIn,priceAuth, [6:priceFormat]
                'Returns: 076AJ002,1.34,1.14|076AJ051,23.14,9.24|,PricingID= 1|fnSessionDone
                MyParameters = rp(1)
                ' The code reads priceAuth from rp(4) and viewIn from rp(5), in that order, and
                ' converts each through fnTrue. The currency code in rp(3) is passed as text.
                month = rp(2)
                Dim SourceCurrCode As String = rp(3)
                Dim priceAuth As Boolean = fnTrue(rp(4))
                Dim viewIn As Boolean = fnTrue(rp(5))
                Dim priceFormat As Boolean = False
                ' priceFormat stays False unless a seventh element is sent. The final False
                ' argument passed to the worker is fixed for this operation.
                If rp.Length > 6 Then priceFormat = fnTrue(rp(6))

                res = GetCustomerPricingDX(MyParameters, month, SourceCurrCode, priceAuth, viewIn, priceFormat, False) 'priceFormat:True adds in multipliers
                threadResult = res
                Return res
            End If


            If Func1 = "repriceproducts" Then
                'parameters: 1:dbPath, 2:SupCode1, 3:SuperSessionNo 4:StateField, [5:SalesOnly], [6:newPriceSearch], [7:priceData]
                'Returns: fnSessionDone

                month = rp(1)
                ' The supplier, session number and state field are required. The three arguments
                ' after them are optional.
                Dim SupCode As String = rp(2)
                Dim SuperSessionNo As String = rp(3)
                Dim StateField As String = rp(4)

                Dim SalesOnly As String = ""
                Dim newPriceSearch As Double = 0
                Dim priceData As Double = 0

                ' SalesOnly defaults to empty, and the two numeric arguments default to 0. Val
                ' also turns any non-numeric text into 0, so a missing value and garbled text
                ' reach the worker in the same way.
                If rp.Length > 5 Then SalesOnly = rp(5)
                If rp.Length > 6 Then newPriceSearch = Val(rp(6))
                If rp.Length > 7 Then priceData = Val(rp(7))


                res = repriceProducts(month, SupCode, SuperSessionNo, StateField, SalesOnly, newPriceSearch, priceData)
                threadResult = res
                Return res
            End If

            If Func1 = "updatepercpricechangedx" Then 'PBS, DX
                'Update price change
                'Parameters: 1: Dbname 2:1,flagData 3:Code 4:Value
                'Returns: Message
                month = rp(1)
                ' The flag data, code and value stay as text. Any parsing is left to the worker.
                Dim flagFields As String = rp(2)
                Dim Code1 As String = rp(3)
                Dim Value1 As String = rp(4)
                res = updatePercPriceChange(month, flagFields, Code1, Value1)
                threadResult = res
                Return res
            End If

            If Func1 = "updatebulkchangedx" Then 'PBS, DX
                'Update bulk change
                'Parameters: 1: Dbname 2:1,flagData 3:Value
                'Returns: Message
                month = rp(1)
                Dim flagFields As String = rp(2)
                Dim value As String = rp(3)
                ' The bulk value stays as text, with no numeric conversion in this branch.
                res = updateBulkChange(month, flagFields, value)
                threadResult = res
                Return res
            End If
            ' Each delete branch takes a folder argument and a single key and forwards both
            ' unchanged. The key is not checked here.
            If Func1 = "deletecustomer" Then

                month = rp(1)
                Dim CustCode1 As String = rp(2)
                res = deleteCustomer(month, CustCode1)
                threadResult = res
                Return res
            End If

            If Func1 = "deletesupplier" Then
                month = rp(1)
                Dim SupCode1 As String = rp(2)
                res = deleteSupplier(month, SupCode1)
                threadResult = res
                Return res
            End If
            If Func1 = "deleteproduct" Then
                month = rp(1)
                Dim ProdID1 As String = rp(2)
                res = deleteProduct(month, ProdID1)
                threadResult = res
                Return res
            End If

            If Func1 = "updatetransactiondx" Then
                cn1 = rp(1)
                cn2 = rp(2)
                month = rp(3)
                ' The shorthand "p" is replaced by a fixed default folder. Any other value,
                ' including an empty one, is passed on as sent.
                If month = "p" Then month = "c:\pbsvb"

                ' Each ^ in the payload becomes & and each ` becomes <, so "a^b`c" reaches the
                ' worker as "a&b<c". Both swaps run after the arguments are read and before the
                ' worker sees the text.
                cn1 = cn1.Replace("^", "&")
                cn1 = cn1.Replace("`", "<")

                res = UpdateTransactionDX(cn1, cn2, month)

                threadResult = res
                Return res
            End If
            'PBS
            If Func1 = "createappcachemanifest" Then
                ' The directory and file name are passed through without any mapping.
                Dim Dir1 As String = rp(1)
                Dim FileName1 As String = rp(2)

                res = createAppCacheManifest(Dir1, FileName1)
                threadResult = res
                Return res
            End If
            If Func1 = "updatetablesdx" Then
                'parameters: 1:tableData, 2:fieldData, 3:enumData, 4:dbpath, 5:tableNames :DX

                cn1 = rp(1)
                ' Three data strings come first, and the folder argument sits in rp(4). The
                ' positions differ from branch to branch, so each branch's layout must be checked
                ' on its own.
                cn2 = rp(2)
                cn3 = rp(3)
                month = rp(4)
                If month = "p" Then month = "c:\pbsvb"
                cd = rp(5)

                res = UpdateTablesDX(cn1, cn2, cn3, month, cd)

                threadResult = res
                Return res
            End If


            ' Here the folder argument comes second and gets the same "p" mapping as the
            ' transaction branch.
            If Func1 = "updatepartlistdx" Then
                cn1 = rp(1)
                month = rp(2)
                If month = "p" Then month = "c:\pbsvb"

                res = UpdatePartListDX(cn1, month)
                threadResult = res
                Return res
            End If

            'PBS, DX
            If Func1 = "assignnextbarcode" Then
                ' The folder argument is passed without the "p" mapping, unlike the transaction
                ' and part-list branches above it.
                month = rp(1)
                cn1 = rp(2)

                res = assignNextBarcode(month, cn1)

                threadResult = res
                Return res
            End If

            If Func1 = "getpartscatalogdatadx" Then
                Dim cataCode As String = rp(1)
                Dim responseformat As String = rp(2)

                ' This and the next few branches keep their result in a differently named local
                ' but follow the same threadResult rule.
                Dim filedata As String = getPartsCatalogData(cataCode, responseformat)

                threadResult = filedata
                Return filedata
            End If
            ' The URL is passed as received to getWebData.
            If Func1 = "getwebdata" Then
                Dim url1 As String = rp(1)
                Dim data1 As String

                data1 = getWebData(url1)

                threadResult = data1
                Return data1
            End If
            If Func1 = "getrdlfile" Then
                Dim FileName1 As String = rp(1)
                Dim fileData1 As String

                fileData1 = getRDLFile(FileName1)

                threadResult = fileData1
                Return fileData1
            End If
            If Func1 = "getrdlfilelist" Then
                Dim fileFilter1 As String = rp(1)
                Dim Data1 As String

                Data1 = getRDLFileList(fileFilter1)

                threadResult = Data1
                Return Data1
            End If
            ' The path and filter are both required. A request with only a path fails with an
            ' index error.
            If Func1 = "getfilelist" Then
                Dim filePath1, fileFilter1 As String
                filePath1 = rp(1)
                fileFilter1 = rp(2)
                Dim Data1 As String

                Data1 = getFileList(filePath1, fileFilter1)

                threadResult = Data1
                Return Data1
            End If
            If Func1 = "getfieldsdx" Then 'PBS, DX
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                ' Both mappings here also treat an empty value as the default, and the file name
                ' gets no extension appended. This differs from the getdx family below.
                If month = "p" Or month = "" Then month = "c:\pbsvb"
                If cn3 = "p" Or cn3 = "" Then cn3 = "pbs.mdb"

                ' This branch chooses its worker by the SQLServer value rather than by the
                ' blank-connection-string test used elsewhere. Only cn1 goes to the SQL worker.
                If SQLServer = False Then
                    res = GetFieldsDX(cn1, month, cn3)
                Else
                    res = GetFieldsSQLDX(cn1)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "checkformuladx" Then
                cn1 = rp(1)
                month = rp(2)

                ' Only the folder is mapped. The formula text in cn1 is passed untouched.
                If month = "p" Or month = "" Then month = "c:\pbsvb"

                res = checkFormula(cn1, month)

                threadResult = res
                Return res
            End If

            If Func1 = "gettablefieldsdx" Then 'PBS, DX
                Dim responseFormat As String = rp(1)
                month = rp(2)
                cn3 = rp(3)

                ' The response format comes first here, and the folder and file-name arguments
                ' follow, with the same defaults as getfieldsdx.
                If month = "p" Or month = "" Then month = "c:\pbsvb"
                If cn3 = "p" Or cn3 = "" Then cn3 = "pbs.mdb"

                If SQLServer = False Then
                    res = GetTableFieldsDX(responseFormat, month, cn3)
                Else

                End If

                threadResult = res
                Return res
            End If
            If Func1 = "createtablecommand" Then 'PBS, DX
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                If month = "p" Or month = "" Then month = "c:\pbsvb"
                If cn3 = "p" Or cn3 = "" Then cn3 = "pbs.mdb"

                ' The same defaults are applied as in getfieldsdx before CreateTableCommand runs.
                res = CreateTableCommand(cn1, month, cn3)

                threadResult = res
                Return res
            End If

            If Func1 = "getdx" Then 'PBS, DX
                'Obtain the delimited string for the database
                'Parameters: 1: Dbname 2:filepath 3:Database name
                'Returns: fileData
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                ' cn3 is normalised in a fixed order. The shorthands "p" or empty, "o" and "r"
                ' first become the standard file names, and then ".mdb" is appended when the name
                ' contains neither ".mdb" nor ".old". So "stock" becomes "stock.mdb", and "o"
                ' becomes pbo.mdb rather than o.mdb.
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                ' LCase makes the test case-insensitive, and InStr returns 0 only when the text is
                ' absent. The match can fall anywhere in the name, so "PBS.MDB", "Archive.OLD" and
                ' even "a.mdb.bak" are left as sent.
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                res = GetDX(cn1, month, cn3)
                threadResult = res
                Return res
            End If

            If Func1 = "getpdx" Then 'PBS, DX
                'Obtain the delimited string for the database
                'Parameters: 1: Dbname 2:filepath 3:Database name
                'Returns: fileData
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                ' An empty or blank connection string selects the file worker, which gets the
                ' folder and file name. Otherwise only cn1 goes to the SQL worker, and the folder
                ' and file arguments are not used.
                If Trim(SQLConnectionString) = "" Then
                    res = GetPDX(cn1, month, cn3)
                Else
                    res = GetSQLPDX(cn1)
                End If

                threadResult = res
                Return res
            End If

            ' The folder argument comes last here, in rp(4), after the two codes and the update
            ' flag.
            If Func1 = "changepartnumber" Then
                Dim partCode1 As String = rp(1)
                Dim NewpartCode1 As String = rp(2)
                Dim updateRefDB1 As Boolean = fnTrue(rp(3))
                month = rp(4)

                ' Both codes go to DataAccess as sent. Nothing here checks that the new code
                ' differs from the old one.
                res = DataAccess.changePartNumber(partCode1, NewpartCode1, updateRefDB1, month)
                threadResult = res
                Return res
            End If

            If Func1 = "changecustcode" Then
                Dim custCode1 As String = rp(1)
                Dim newCustCode1 As String = rp(2)
                Dim updateRefDB1 As Boolean = fnTrue(rp(3))
                month = rp(4)

                res = DataAccess.changeCustCode(custCode1, newCustCode1, updateRefDB1, month)
                threadResult = res
                Return res
            End If

            If Func1 = "getpbsdatadx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"
                Dim CheckTransData1 As String = ""
                Dim inlcudeSN1 As Boolean = False
                Dim lastPBSModDate1 As Integer = 0
                Dim extraWhere1 As String = ""
                Dim sortBy1 As String = ""
                Dim rememberSn As Boolean = False

                ' Five trailing arguments are optional and keep the defaults declared above when
                ' absent. Positions are fixed, so a later one can only be sent if every one before
                ' it is also sent.
                If rp.Length > 4 Then lastPBSModDate1 = Val(rp(4))
                If rp.Length > 5 Then inlcudeSN1 = fnTrue(rp(5))
                If rp.Length > 6 Then extraWhere1 = Trim(rp(6))
                If rp.Length > 7 Then sortBy1 = Trim(rp(7))
                If rp.Length > 8 Then rememberSn = fnTrue(rp(8))

                If Trim(SQLConnectionString) = "" Then
                    res = GetPBSDataDX(cn1, month, cn3, lastPBSModDate1, inlcudeSN1, extraWhere1, sortBy1, rememberSn)
                Else
                    ' The SQL worker receives only the first five values. The where clause, sort
                    ' order and remember flag apply only to the file worker.
                    res = GetPBSDataSQLDX(cn1, month, cn3, lastPBSModDate1, inlcudeSN1)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "updatepbsdatadx" Then 'PBS, DX
                cn1 = rp(1)
                Dim responseFormat As String = rp(2)
                month = rp(3)
                cn3 = rp(4)

                ' Only the file name is normalised here. The folder argument is not mapped from
                ' "p" in this branch.
                If cn3 = "p" Or cn3 = "" Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"

                Dim AddSn As String = ""
                If rp.Length > 5 Then AddSn = Trim(rp(5))
                Dim forceUpdate As Boolean = False
                If rp.Length > 6 Then forceUpdate = fnTrue(rp(6))

                If Trim(SQLConnectionString) = "" Then
                    res = UpdatePBSDataDX(cn1, responseFormat, month, cn3, AddSn, forceUpdate)
                Else

                    ' The SQL worker does not receive the optional addSn and force flags.
                    res = UpdatePBSDataSQLDX(cn1, responseFormat, month, cn3)

                End If
                threadResult = res
                Return res
            End If

            ' Two operation names share this branch. Neither month nor cn3 is normalised before
            ' DataAccess receives them.
            If Func1 = "updatepbsdatacdx" Or Func1 = "updatecdx" Then 'PBS
                cn1 = rp(1)
                Dim responseFormat As String = rp(2)
                month = rp(3)
                cn3 = rp(4)

                Dim addSn As String = ""
                If rp.Length > 5 Then addSn = Trim(rp(5))
                Dim forceUpdate As Boolean = False
                If rp.Length > 6 Then forceUpdate = fnTrue(rp(6))

                res = DataAccess.UpdatePBSDataCDX(cn1, responseFormat, month, cn3, addSn, forceUpdate)

                threadResult = res
                Return res
            End If

            If Func1 = "getnextnumberseriesdx" Then 'PBS, DX
                'Parameters: 1:fieldName, 2:Increment, 3:dbPath - Saving flag removed (unstable in PBS)
                cn1 = rp(1)
                ' lc carries the increment from rp(2) as unparsed text. The blank-connection test
                ' then chooses between the DAO and SQL numbering routines, which get the same
                ' three arguments.
                lc = rp(2)
                month = rp(3)

                If Trim(SQLConnectionString) = "" Then
                    res = NextNumberSeriesDAO(cn1, lc, month)
                Else
                    res = NextNumberSeriesSQL(cn1, lc, month)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getnextcustcode" Then 'PBS, DX
                'Parameters: 1:dbPath, saving
                month = rp(1)
                ' The saving flag is required. A request with only the folder fails with an index
                ' error.
                Dim saving1 As Boolean = fnTrue(rp(2))

                res = getNextCustCode(month, saving1)

                threadResult = res
                Return res
            End If
            If Func1 = "generateorderdx" Then 'PBS
                'Returns number of products added to order for supplier
                Dim SupCode1 As String = rp(1)
                lc = rp(2)
                month = rp(3)

                res = GenerateSupplierOrder(SupCode1, lc, month)

                threadResult = res
                Return res
            End If
            If Func1 = "generatebranchtransferdx" Then 'PBS
                Dim SupCode1 As String = rp(1)
                Dim BranchCode1 As String = rp(2)
                Dim lastTIno1 As String = rp(3) 'Esp. when type is for Internal Transfer system
                month = rp(4)

                ' All four arguments are required, with the folder last.
                res = GenerateBranchTransfer(SupCode1, BranchCode1, lastTIno1, month)

                threadResult = res
                Return res
            End If

            If Func1 = "generateminmaxlevelsdx" Then 'PBS
                Dim SupCode1 As String = rp(1)
                lc = rp(2)
                month = rp(3)

                ' This branch has the same layout as generateorderdx, but the min/max worker is
                ' called.
                res = GenerateMinMaxLevels(SupCode1, lc, month)

                threadResult = res
                Return res
            End If

            If Func1 = "getproductdatadx" Then
                Dim myParameters1 As String = rp(1)
                Dim responseFormat As String = rp(2)
                ' The page size and page number are converted implicitly from text to Integer.
                ' Non-numeric text throws an invalid cast, which the handler returns as an "!"
                ' reply, and a value such as "2.5" is rounded to a whole number.
                Dim iPageSize As Integer = rp(3)
                Dim iPageNo As Integer = rp(4)
                month = rp(5)
                cn3 = rp(6)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                ' All of rp(7) to rp(12) are required. A request that stops after the file name
                ' fails with an index error.
                Dim suppCode As String = Trim(rp(7))
                Dim status As Boolean = fnTrue(rp(8))
                Dim getRefData As Boolean = fnTrue(rp(9))
                Dim getPADAta As Boolean = fnTrue(rp(10))
                Dim extraWhere As String = Trim(rp(11))
                Dim sortBy As String = Trim(rp(12))

                ' Both workers receive the same twelve arguments. Only the blank-connection test
                ' decides which one runs.
                If Trim(SQLConnectionString) = "" Then
                    res = GetProductDataDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, suppCode, status, getRefData,
                        getPADAta, extraWhere, sortBy)
                Else
                    res = GetProductDataSQLDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, suppCode, status, getRefData,
                        getPADAta, extraWhere, sortBy)
                End If
                threadResult = res
                Return res
            End If

            If Func1 = "getcustomerdatadx" Then 'PBS, DX
                'Parameters: 1:myParameters, 2:responseFormat,3=filter (foldeing,integration), 4=fileter active
                Dim myParameters1 As String = rp(1)
                Dim responseFormat As String = rp(2)
                Dim iPageSize As Integer = rp(3)
                Dim iPageNo As Integer = rp(4)
                month = rp(5)
                cn3 = rp(6)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"
                ' The customer code and status are trimmed but stay as text. In the product branch
                ' the status is converted through fnTrue instead.
                Dim custCode As String = Trim(rp(7))
                Dim status As String = Trim(rp(8))

                If Trim(SQLConnectionString) = "" Then
                    res = GetCustomerDataDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, custCode, status)
                Else
                    res = GetCustomerDataSQLDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, custCode, status)
                End If
                threadResult = res
                Return res
            End If

            If Func1 = "getsupplierdatadx" Then 'PBS, DX
                'Parameters: 1:myParameters, 2:responseFormat,3=filter (foldeing,integration), 4=fileter active
                Dim myParameters1 As String = rp(1)
                Dim responseFormat As String = rp(2)
                Dim iPageSize As Integer = rp(3)
                Dim iPageNo As Integer = rp(4)
                month = rp(5)
                cn3 = rp(6)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                ' The supplier branch mirrors the customer branch: the same positions, trimming
                ' and worker choice.
                Dim SupCode As String = Trim(rp(7))
                Dim status As String = Trim(rp(8))

                If Trim(SQLConnectionString) = "" Then
                    res = GetSupplierDataDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, SupCode, status)
                Else
                    res = GetSupplierDataSQLDX(myParameters1, responseFormat, iPageSize, iPageNo, month, cn3, SupCode, status)
                End If
                threadResult = res
                Return res
            End If


            If Func1 = "updatepdx" Then
                cn1 = rp(1)
                Dim responseFormat As String = rp(2)
                month = rp(3)
                cn3 = rp(4)

                ' Only cn3 is normalised. The folder argument in rp(3) is passed as sent.
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"

                res = UpdatePDX(cn1, responseFormat, month, cn3)
                threadResult = res
                Return res
            End If

            If Func1 = "getpbsfield" Then
                month = rp(1)
                Dim DB As String = rp(2)
                Dim responseFormat As String = rp(3)
                Dim tableCode As String = rp(4)
                Dim sortBy As String = rp(5)
                ' rowLimit stays as text and is passed unparsed to the worker.
                Dim rowLimit As String = rp(6)

                If Trim(SQLConnectionString) = "" Then
                    res = GetPBSField(month, DB, responseFormat, tableCode, sortBy, rowLimit)
                Else

                End If

                threadResult = res
                Return res
            End If
            If Func1 = "updatepbsfield" Then
                month = rp(1)
                Dim DB As String = rp(2)
                Dim fieldsStr As String = rp(3)
                Dim responseFormat As String = rp(4)
                Dim keyCode As String = rp(5)
                Dim keyValue As String = rp(6)
                ' Seven arguments are required and passed in the same order. isMyRptDefn stays as
                ' text rather than being converted to a flag.
                Dim isMyRptDefn As String = rp(7)

                If Trim(SQLConnectionString) = "" Then
                    res = UpdatePBSField(month, DB, fieldsStr, responseFormat, keyCode, keyValue, isMyRptDefn)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "deletepbsfield" Then
                month = rp(1)
                ' Unlike getpbsfield and updatepbsfield, no database argument is read here. The
                ' folder comes first and the field name second.
                Dim fieldName As String = rp(2)
                Dim responseFormat As String = rp(3)
                Dim keyCode As String = rp(4)
                Dim keyValue As String = rp(5)

                If Trim(SQLConnectionString) = "" Then
                    res = DeletePBSField(month, fieldName, responseFormat, keyCode, keyValue)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getmyrpt" Then
                month = rp(1)
                Dim DB As String = rp(2)
                Dim username1 As String = rp(3)
                ' The user name and report name select the report. Both are passed exactly as
                ' received.
                Dim rptName1 As String = rp(4)

                If Trim(SQLConnectionString) = "" Then
                    res = GetMyRpt(month, DB, username1, rptName1)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "updatemyrpt" Then
                month = rp(1)
                Dim DB As String = rp(2)
                Dim fieldsStr As String = rp(3)
                Dim username1 As String = rp(4)
                Dim RptName1 As String = rp(5)
                ' orderCode is the sixth argument and is required, even though it comes last.
                Dim orderCode As String = rp(6)

                If Trim(SQLConnectionString) = "" Then
                    res = UpdateMyRpt(month, DB, fieldsStr, username1, RptName1, orderCode)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "deletemyrpt" Then
                month = rp(1)
                Dim DB As String = rp(2)
                Dim username1 As String = rp(3)
                Dim RptName1 As String = rp(4)

                If Trim(SQLConnectionString) = "" Then
                    res = DeleteMyRpt(month, DB, username1, RptName1)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "updatereportdx" Then
                cn1 = rp(1)
                Dim responseFormat As String = rp(2)
                month = rp(3)
                cn3 = rp(4)

                ' The same file-name normalisation as getdx is applied. The folder argument is
                ' used as received.
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"

                res = UpdateReportDX(cn1, responseFormat, month, cn3)
                threadResult = res
                Return res
            End If


            If Func1 = "updatesql" Then 'DX
                cn1 = rp(1)

                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                ' The response format and isDB are optional and default to empty and False. The
                ' folder argument is not mapped from "p" in this branch.
                Dim responseFormat As String = ""
                Dim isDB As Boolean = False
                If rp.Length > 4 Then responseFormat = rp(4)
                If rp.Length > 5 Then isDB = fnTrue(rp(5))

                res = UpdateSQL(cn1, month, cn3, responseFormat, isDB)
                threadResult = res
                Return res
            End If

            If Func1 = "updateremotesql" Then 'DX
                ' The SQL text is read into its own local rather than cn1, and the rest of the
                ' layout matches updatesql.
                Dim sqlString As String = rp(1)

                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                Dim responseFormat As String = ""
                Dim isDB As Boolean = False
                If rp.Length > 4 Then responseFormat = rp(4)
                If rp.Length > 5 Then isDB = fnTrue(rp(5))

                res = updateRemoteSQL(sqlString, month, cn3, responseFormat, isDB)
                threadResult = res
                Return res
            End If

            If Func1 = "insertdatasql" Then 'DX
                Dim TableCode As String = rp(1)
                Dim fieldData As String = rp(2)

                month = rp(3)
                cn3 = rp(4)
                ' Neither the folder nor cn3 is normalised here. Both go to InsertDataSQL exactly
                ' as sent, and updateFields defaults to empty.
                Dim updateFields As String = ""
                If rp.Length > 5 Then updateFields = rp(5)
                res = InsertDataSQL(TableCode, fieldData, month, cn3, updateFields)
                threadResult = res
                Return res
            End If


            'PBS
            If Func1 = "rebalanceproducts" Then
                'Parameters:dbParameter, month
                'Returns: SessionNo
                Dim dbParameter As String = rp(1)
                ' The first argument is passed as text, and the result is whatever
                ' RebalanceProducts returns.
                month = rp(2)

                res = RebalanceProducts(dbParameter, month)

                threadResult = res
                Return res
            End If

            If Func1 = "calcproductreconciliation" Then 'PBS
                'Parameters:period, month
                'Returns: SessionNo
                Dim period As String = rp(1)
                ' The period stays as text here. The statistics branches further down convert
                ' their period through fnVal.
                month = rp(2)

                res = CalcProductReconciliation(period, month)

                threadResult = res
                Return res
            End If

            If Func1 = "emaildx" Then
                Dim toAddress As String = rp(1)
                Dim subject1 As String = rp(2)
                month = rp(3)
                '1: ToAddress
                '2: Subject

                Dim toccAddress As String = rp(4)
                ' The folder argument sits between the subject and the copy address, at rp(3), and
                ' all six elements are required.
                Dim bodyText As String = rp(5)
                Dim attachfilenames As String = rp(6)

                res = emailID(toAddress, subject1, month, toccAddress, bodyText, attachfilenames)

                threadResult = res
                Return res
            End If


            If Func1 = "getcdx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                ' The SQL path reuses the SQL worker from getpdx and passes only cn1.
                If SQLServer = False Then
                    res = GetCDX(cn1, month, cn3)
                Else
                    res = GetSQLPDX(cn1)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getpolpartsdx" Then 'PBS
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                ' This branch checks only for ".mdb", so a name such as "x.old" becomes
                ' "x.old.mdb". The getdx family leaves ".old" names unchanged.
                If InStr(LCase(cn3), ".mdb") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"
                Dim sourceCode1 As String = rp(4)
                Dim dataMode1 As String = rp(5)

                If SQLServer = False Then
                    res = GetPOLPartsDX(cn1, month, cn3, sourceCode1, dataMode1)
                Else

                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getusercdx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)

                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                ' Like getpolpartsdx, this branch appends ".mdb" unless the name already contains
                ' it, and does not check for ".old".
                If InStr(LCase(cn3), ".mdb") = 0 Then cn3 = cn3 & ".mdb"
                If month = "p" Then month = "c:\pbsvb"

                If SQLServer = False Then
                    res = GetUserCDX(cn1, month, cn3)
                Else
                    res = GetSQLPDX(cn1)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getcatalogcdx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                cn4 = rp(4)
                ExcludeDSO = rp(5)
                ' Val converts rp(6), so empty or non-numeric text gives 0, and a fractional value
                ' is rounded into the Integer.
                SPP = Val(rp(6))
                ' fnTrue decides the flag. The If/Else only copies that result into ppo.
                If fnTrue(rp(7)) Then
                    ppo = True
                Else
                    ppo = False
                End If

                If month = "p" Then month = "c:\pbsvb"
                Dim fieldName As String = Val(rp(8))

                res = GetCatalogCDX(cn1, month, cn3, cn4, ExcludeDSO, SPP, ppo, fieldName)

                threadResult = res
                Return res
            End If

            ' This branch has the same argument layout as getcatalogcdx. Only the worker called
            ' differs.
            If Func1 = "getcatalogrefcdx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                cn4 = rp(4)
                ExcludeDSO = rp(5)
                SPP = Val(rp(6))
                If fnTrue(rp(7)) Then
                    ppo = True
                Else
                    ppo = False
                End If

                If month = "p" Then month = "c:\pbsvb"

                Dim fieldName As String = Val(rp(8))

                res = GetCatalogRefCDX(cn1, month, cn3, cn4, ExcludeDSO, SPP, ppo, fieldName)

                threadResult = res
                Return res
            End If

            If Func1 = "getdx" Then 'Rename to GetPDX1
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                If InStr(LCase(cn3), ".mdb") = 0 And InStr(LCase(cn3), ".old") = 0 Then cn3 = cn3 & ".mdb"

                If month = "p" Then month = "c:\pbsvb"

                res = GetDX(cn1, month, cn3)
                threadResult = res
                Return res
            End If

            If Func1 = "getidx" Then
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                If (cn3 = "p" Or cn3 = "") Then cn3 = "pbs.mdb"
                If cn3 = "o" Then cn3 = "pbo.mdb"
                If cn3 = "r" Then cn3 = "pbsref.mdb"
                ' As in getpolpartsdx, only ".mdb" is checked before the extension is appended.
                If InStr(LCase(cn3), ".mdb") = 0 Then cn3 = cn3 & ".mdb"

                If month = "p" Then month = "c:\pbsvb"
                res = GetIDX(cn1, month, cn3)
                threadResult = res
                Return res
            End If

            If Func1 = "updatecustomerorderdx" Then 'PBS
                cn1 = rp(1)
                month = rp(2)
                ' Only the payload and folder are read. The "p" shorthand is mapped, as in the
                ' other order and transaction branches.
                If month = "p" Then month = "c:\pbsvb"
                res = UpdateCustomerOrderDX(cn1, month)
                threadResult = res
                Return res
            End If

            If Func1 = "getproductpricedx" Then 'PBS, DX
                'Parameters: 1:myParameters, 2:dbPath, 3:filterDate, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                cn1 = rp(1)

                lc = rp(2)
                month = rp(3)
                ' SPP is the Val reading of rp(4). sn is a String, so the number from Val(rp(7))
                ' is stored as text: "0012" arrives as "12", and non-numeric text arrives as "0".
                SPP = Val(rp(4))
                Code = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If
                sn = Val(rp(7))


                If month = "p" Then month = "c:\pbsvb"

                'Unable to pass back sn
                res = GetProductPriceDX(cn1, lc, month, SPP, Code, af, sn)

                threadResult = res
                Return res
            End If
            If Func1 = "getproductpricerefdx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:myParameters, 2:datePeriod, 3:dbPath, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                cn1 = rp(1)

                ' The price-reference branch uses the same positions and conversions as
                ' getproductpricedx.
                lc = rp(2)
                month = rp(3)
                SPP = Val(rp(4))
                Code = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If

                sn = Val(rp(7))
                If month = "p" Then month = "c:\pbsvb"

                'Unable to pass back sn
                'Array: ProdIDs, Quantities, sequence
                res = GetProductPriceRefDX(cn1, lc, month, SPP, Code, af, sn)
                threadResult = res
                Return res
            End If
            If Func1 = "getproductpricealtdx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:myParameters, 2:dbPath, 3:filterDate, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                cn1 = rp(1)
                ' tableCode is inserted at rp(2), so every later argument sits one position
                ' further on than in getproductpricedx.
                Dim tableCode As String = rp(2)

                lc = rp(3)
                month = rp(4)
                SPP = Val(rp(5))
                Code = rp(6)
                If fnTrue(rp(7)) Then
                    af = True
                Else
                    af = False
                End If

                sn = Val(rp(8))
                If month = "p" Then month = "c:\pbsvb"

                'Unable to pass back sn
                'Array: ProdIDs, Quantities, sequence
                res = GetProductPriceAltDX(cn1, tableCode, lc, month, SPP, Code, af, sn)
                threadResult = res
                Return res
            End If

            If Func1 = "getproductsearchdx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:myParameters, 2:dbPath, 3:filterDate, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                cn1 = rp(1)

                ' Here sn takes rp(2) as raw text, without the Val step that the price branches
                ' apply.
                sn = rp(2)
                lc = rp(3)
                month = rp(4)
                SPP = Val(rp(5))

                If month = "p" Then month = "c:\pbsvb"

                res = GetProductSearchDX(cn1, sn, lc, month, SPP)
                threadResult = res
                Return res
            End If

            If Func1 = "getproductmultisearchdx" Then 'PBS, DX
                Dim searchStr As String = rp(1)
                Dim searchField As String = rp(2)
                ' These three flags use implicit conversion from text to Boolean, not fnTrue.
                ' "True" or "False" in any case are accepted, and so is numeric text, where any
                ' non-zero value is True. Any other text throws and produces an "!" reply.
                Dim ppOnly As Boolean = rp(3)
                Dim refDBOnly As Boolean = rp(4)
                Dim liveOnly As Boolean = rp(5)
                lc = rp(6)
                month = rp(7)
                SPP = Val(rp(8))
                Code = rp(9)
                sn = rp(10)
                If fnTrue(rp(11)) Then
                    af = True
                Else
                    af = False
                End If
                ' priceGroup is a String, so the number from Val is stored as its text form: "03"
                ' becomes "3".
                priceGroup = Val(rp(12))
                If month = "p" Then month = "c:\pbsvb"

                ' Both search workers receive the same twelve values. Only the connection-string
                ' test decides which one runs.
                If Trim(SQLConnectionString) = "" Then
                    res = GetProductMultiSearchDX(searchStr, searchField, ppOnly, refDBOnly, liveOnly, lc, month, SPP, Code, sn, af, priceGroup)
                Else
                    res = GetProductMultiSearchSQLDX(searchStr, searchField, ppOnly, refDBOnly, liveOnly, lc, month, SPP, Code, sn, af, priceGroup)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getspecificproductdx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:myParameters, 2:dbPath, 3:filterDate, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                Dim supProds As String = rp(1)

                lc = rp(2)
                month = rp(3)
                Code = rp(4)
                sn = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If
                ' The same Val-then-text conversion is applied to priceGroup as in the
                ' multi-search branch.
                priceGroup = Val(rp(7))
                If month = "p" Then month = "c:\pbsvb"

                If Trim(SQLConnectionString) = "" Then
                    res = GetSpecificProductDX(supProds, lc, month, Code, sn, af, priceGroup)
                Else
                    res = GetSpecificProductSQLDX(supProds, lc, month, Code, sn, af, priceGroup)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getspecificproductpricedx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:myParameters, 2:dbPath, 3:filterDate, 4:responseFormat, [5:sequence], [6:authPrice, [7:Currency exchange]]
                Dim ProdIDs As String = rp(1)

                lc = rp(2)
                month = rp(3)
                Code = rp(4)
                sn = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If
                priceGroup = Val(rp(7))
                If month = "p" Then month = "c:\pbsvb"

                If Trim(SQLConnectionString) = "" Then
                    res = GetSpecificProductPriceDX(ProdIDs, lc, month, Code, sn, af, priceGroup)
                Else
                    ' With a connection string, the SQL worker shared with getspecificproductdx is
                    ' called, with the product ID list in place of the supplier-product list.
                    res = GetSpecificProductSQLDX(ProdIDs, lc, month, Code, sn, af, priceGroup)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "deleteorderlinesdx" Then
                'Returns in format c
                'Parameters: 1:myParameters, 2:dbPath
                'Array: ProdIDs, Quantities, sequence
                cn1 = rp(1)
                ' The folder argument is passed without the "p" mapping.
                month = rp(2)
                res = deleteOrderLinesDX(cn1, month)

                threadResult = res
                Return res
            End If

            If Func1 = "getstktransproductdx" Then 'PBS, DX
                'Returns in format c
                'Parameters: 1:supProds, 2:dbPath, 3: includeTI:False
                Dim supProds As String = rp(1)
                lc = rp(2)
                month = rp(3)
                If month = "p" Then month = "c:\pbsvb"
                Dim includeTI As Boolean = False
                ' includeTI stays False unless a fifth element is sent.
                If rp.Length > 4 Then includeTI = fnTrue(rp(4))
                If Trim(SQLConnectionString) = "" Then
                    res = GetStktransProductDX(supProds, lc, month, includeTI)
                Else
                    res = GetStktransProductSQLDX(supProds, lc, month, includeTI)
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getgipricesdx" Then 'PBS, DX
                Dim data As String = rp(1)
                ' Ten arguments are required. roundAmt goes through fnVal, the three flags go
                ' through fnTrue, and op, lc and month come last.
                Dim roundAmt As Double = fnVal(rp(2))
                Dim roundType As String = rp(3)
                Dim addTax As Boolean = fnTrue(rp(4))
                Dim addDisc As Boolean = fnTrue(rp(5))
                Dim ipdo As Boolean = fnTrue(rp(6))
                op = rp(7)
                lc = rp(8)
                month = rp(9)

                If month = "p" Then month = "c:\pbsvb"

                If Trim(SQLConnectionString) = "" Then
                    res = getGIPricesDX(data, roundAmt, roundType, addTax, addDisc, ipdo, op, lc, month)
                Else
                End If

                threadResult = res
                Return res
            End If

            If Func1 = "getcalculatedpricesdx" Then 'PBS, DX
                Dim data As String = rp(1)
                Dim roundAmt As Double = fnVal(rp(2))
                Dim roundType As String = rp(3)
                Dim addTax As Boolean = fnTrue(rp(4))
                Dim addDisc As Boolean = fnTrue(rp(5))
                Dim ipdo As Boolean = fnTrue(rp(6))
                ' Fourteen elements are required. custDiscPerc is converted, while GP1Perc,
                ' GP2Perc and CSGNJSON are passed as unparsed text.
                Dim custDiscPerc As Double = fnVal(rp(7))
                Dim GP1Perc As String = rp(8)
                Dim GP2Perc As String = rp(9)
                Dim CSGNJSON As String = rp(10)
                op = rp(11)
                lc = rp(12)
                month = rp(13)

                If month = "p" Then month = "c:\pbsvb"

                If Trim(SQLConnectionString) = "" Then
                    res = getCalculatedPricesDX(data, roundAmt, roundType, addTax, addDisc, ipdo, custDiscPerc, GP1Perc, GP2Perc, CSGNJSON, op, lc, month)
                Else
                End If

                threadResult = res
                Return res
            End If


            If Func1 = "getcatproductpricedx" Then 'PBS, DX
                Dim datePeriod As String = rp(1)
                Dim tablePrefix As String = rp(2)
                Dim tableCode As String = rp(3)
                Dim atField As String = rp(4)
                Dim atCode As String = rp(5)
                lc = rp(6)
                ' The folder argument is at rp(7), after five catalogue selectors and lc, and sn
                ' takes its value from Val(rp(11)).
                month = rp(7)
                SPP = Val(rp(8))
                Code = rp(9)
                If fnTrue(rp(10)) Then
                    af = True
                Else
                    af = False
                End If
                sn = Val(rp(11))

                If month = "p" Then month = "c:\pbsvb"

                res = GetCatProductPriceDX(datePeriod, tablePrefix, tableCode, atField, atCode, lc, month, SPP, Code, af, sn)

                threadResult = res
                Return res
            End If

            If Func1 = "getproductstatus" Then 'PBS, DX
                'Czech states: 1 Active, Not selling, 2:Active orderable with notes, 3:Active not orderable with notes, -1:Deleted
                cn1 = rp(1)

                lc = rp(2)
                cn4 = rp(3)
                month = rp(4)
                ' The flag is read from rp(5) after the folder, and the folder's "p" mapping runs
                ' after the flag is read.
                If fnTrue(rp(5)) Then
                    af = True
                Else
                    af = False
                End If

                If month = "p" Then month = "c:\pbsvb"

                res = GetProductStatus(cn1, lc, cn4, month, af)

                threadResult = res
                Return res
            End If

            If Func1 = "getproductrefstatus" Then 'PBS, DX
                'Czech states: 1 Active, Not selling, 2:Active orderable with notes, 3:Active not orderable with notes, -1:Deleted
                cn1 = rp(1)

                lc = rp(2)
                cn4 = rp(3)
                month = rp(4)
                If fnTrue(rp(5)) Then
                    af = True
                Else
                    af = False
                End If

                If month = "p" Then month = "c:\pbsvb"

                ' This branch has the same layout as getproductstatus, but the reference status
                ' worker is called.
                res = GetProductRefStatus(cn1, lc, cn4, month, af)

                threadResult = res
                Return res
            End If

            If Func1 = "getproductdetailsdx" Then 'PBS, DX
                'Czech states: 1 Active, Not selling, 2:Active orderable with notes, 3:Active not orderable with notes, -1:Deleted
                cn1 = rp(1)

                lc = rp(2)
                cn4 = rp(3)
                op = rp(4)
                month = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If

                If month = "p" Then month = "c:\pbsvb"
                Dim responseFormat As String = ""
                ' responseFormat is the only optional argument here and is empty when the request
                ' has seven elements.
                If rp.Length > 7 Then responseFormat = rp(7)
                res = GetProductDetailsDX(cn1, lc, cn4, op, month, af, responseFormat)

                threadResult = res
                Return res
            End If

            If Func1 = "getcataloglistdx" Then 'PBS, DX
                'Parameters: 1:dbPath
                'returns CatalogListJSON
                month = rp(1)

                If month = "p" Then month = "c:\pbsvb"

                ' The catalogue, PDF and file list branches need only the folder argument, and the
                ' file list branch also needs a filter in rp(2).
                res = GetCatalogListDX(month)

                threadResult = res
                Return res
            End If

            If Func1 = "getpdflistdx" Then 'PBS, DX
                'Parameters: 1:dbPath
                month = rp(1)

                If month = "p" Then month = "c:\pbsvb"

                res = GetPDFListDX(month)

                threadResult = res
                Return res
            End If

            If Func1 = "getfilelistdx" Then 'PBS, DX
                'Parameters: 1:dbPath
                'returns FileListJSON
                month = rp(1)
                cn1 = rp(2)

                If month = "p" Then month = "c:\pbsvb"

                res = GetFileListDX(month, cn1)

                threadResult = res
                Return res
            End If
            If Func1 = "getoscarvehiclesdx" Then
                Dim accountNo As String = rp(1)
                ' rp(2) holds a password. The handler masks position 2 for this operation and for
                ' getoscarvehiclepartsdx when it logs a failure.
                Dim password As String = rp(2)
                Dim Make As String = rp(3)
                Dim Model As String = rp(4)
                Dim FuelType As String = rp(5)
                Dim EngineSize As String = rp(6)

                res = getOscarVehiclesDX(accountNo, password, Make, Model, FuelType, EngineSize)
                threadResult = res
                Return res
            End If
            If Func1 = "getoscargroupsdx" Then
                ' The group, picture and VIN lookups each take only a vehicle ID.
                Dim VehicleID As String = rp(1)

                res = getOscarGroupsDX(VehicleID)
                threadResult = res
                Return res
            End If

            If Func1 = "getoscarpicdimdx" Then
                Dim VehicleID As String = rp(1)
                res = getOscarPicDimDX(VehicleID)
                threadResult = res
                Return res
            End If

            If Func1 = "getoscarvindx" Then
                Dim VehicleID As String = rp(1)

                res = getOscarVINDX(VehicleID)
                threadResult = res
                Return res
            End If

            If Func1 = "getoscarvehiclepartsdx" Then
                Dim accountNo As String = rp(1)
                Dim password As String = rp(2)
                Dim VehicleID As String = rp(3)

                month = rp(4)
                op = rp(5)

                Dim ipdo1 As Boolean = False
                If fnTrue(rp(6)) Then
                    ipdo1 = True
                Else
                    ipdo1 = False
                End If

                Dim groupNo As String = rp(7)
                Dim imageCodes As String = rp(8)
                Dim vin As String
                ' The VIN is optional and is empty when only nine elements are sent.
                If rp.Length > 9 Then vin = rp(9) Else vin = ""

                res = getOscarVehiclePartsDX(accountNo, password, VehicleID, month, op, ipdo1, groupNo, imageCodes, vin)
                threadResult = res
                Return res
            End If

            If Func1 = "getproductpadx" Then 'PBS, DX
                cn1 = rp(1)

                lc = rp(2)
                cn4 = rp(3)
                op = rp(4)
                month = rp(5)
                If fnTrue(rp(6)) Then
                    af = True
                Else
                    af = False
                End If

                If month = "p" Then month = "c:\pbsvb"

                'padx.php
                res = GetProductPADX(cn1, lc, cn4, op, month, af, False)

                threadResult = res
                Return res
            End If

            If Func1 = "getrefproductpadx" Then 'PBS, DX

                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                If month = "p" Then month = "c:\pbsvb"
                'padx.php
                res = GetRefProductPADX(cn1, month, cn3)

                threadResult = res
                Return res
            End If

            If Func1 = "copyfile" Then

                month = rp(1)
                Dim fromDir As String = rp(2)
                Dim toDir As String = rp(3)
                Dim secondOnly As Boolean = fnTrue(rp(4))
                Dim convert As Boolean = False
                ' convert is optional and defaults to False, while secondOnly in rp(4) is
                ' required.
                If rp.Length > 5 Then convert = fnTrue(rp(5))

                res = copyFile(month, fromDir, toDir, secondOnly, convert)
                threadResult = res
                Return res
            End If


            If Func1 = "generatecustomerbalances" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim custCodeFrom As String = rp(3)
                Dim custCodeTo As String = rp(4)
                ' The statistics branches share one layout: folder, recalculate flag, a from and
                ' to code range, a period read through fnVal, and optional status codes.
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                ' Each statistics branch builds a new GenerateStatistics for this one call, so
                ' nothing held on that object carries over between requests.
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateCustomerBalances(month, recalculate, custCodeFrom, custCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatecustomerstatistics" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim custCodeFrom As String = rp(3)
                Dim custCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' This branch has the same layout as the balance branch above. Only the method
                ' called on the new object differs.
                res = statistics.GenerateCustomerStatistics(month, recalculate, custCodeFrom, custCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatesupplierbalances" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim supCodeFrom As String = rp(3)
                Dim supCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateSupplierBalances(month, recalculate, supCodeFrom, supCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If

            If Func1 = "generatesupplierstatistics" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim supCodeFrom As String = rp(3)
                Dim supCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' The supplier statistics branch keeps the same six-argument layout, with the code
                ' range holding supplier codes.
                res = statistics.GenerateSupplierStatistics(month, recalculate, supCodeFrom, supCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproductstatistics" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodCodeFrom As String = rp(3)
                Dim prodCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductStatistics(month, recalculate, prodCodeFrom, prodCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateprodstat24" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodCodeFrom As String = rp(3)
                Dim prodCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' The 24-period product branch takes the same arguments as the other product
                ' statistics branches.
                res = statistics.GenerateProdStat24(month, recalculate, prodCodeFrom, prodCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatecsgnstat24" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim consignCodeFrom As String = rp(3)
                Dim consignCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' The consignment range in rp(3) and rp(4) takes the place of the product range.
                res = statistics.GenerateCsgnStat24(month, recalculate, consignCodeFrom, consignCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatecustomereom" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim custCodeFrom As String = rp(3)
                Dim custCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateCustomerEOM(month, recalculate, custCodeFrom, custCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatesuppliereom" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim supCodeFrom As String = rp(3)
                Dim supCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateSupplierEOM(month, recalculate, supCodeFrom, supCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generatesuppliereomsql" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim supCodeFrom As String = rp(3)
                Dim supCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' Each SQL-named variant takes the same arguments as its twin without the suffix
                ' and differs only in the method called.
                res = statistics.GenerateSupplierEOMSQL(month, recalculate, supCodeFrom, supCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproducteom" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodCodeFrom As String = rp(3)
                Dim prodCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductEOM(month, recalculate, prodCodeFrom, prodCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproducteomsql" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodCodeFrom As String = rp(3)
                Dim prodCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductEOMSQL(month, recalculate, prodCodeFrom, prodCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateprodcsgneom" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim csgnCodeFrom As String = rp(3)
                Dim csgnCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' The consignment end-of-month branches follow the same pattern: one file variant
                ' and one SQL variant with identical arguments.
                res = statistics.GenerateProdCsgnEOM(month, recalculate, csgnCodeFrom, csgnCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateprodcsgneomsql" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim csgnCodeFrom As String = rp(3)
                Dim csgnCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProdCsgnEOMSQL(month, recalculate, csgnCodeFrom, csgnCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproductareastatistics" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodAreaCodeFrom As String = rp(3)
                Dim prodAreaCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                ' The area branches pass an area code range in place of a product range.
                res = statistics.GenerateProductAreaStatistics(month, recalculate, prodAreaCodeFrom, prodAreaCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproductareaqty" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodAreaCodeFrom As String = rp(3)
                Dim prodAreaCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductAreaQty(month, recalculate, prodAreaCodeFrom, prodAreaCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproductorders" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodCodeFrom As String = rp(3)
                Dim prodCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductOrders(month, recalculate, prodCodeFrom, prodCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If
            If Func1 = "generateproductareaorders" Then
                month = rp(1)
                Dim recalculate As Boolean = fnTrue(rp(2))
                Dim prodAreaCodeFrom As String = rp(3)
                Dim prodAreaCodeTo As String = rp(4)
                Dim period As Integer = fnVal(rp(5))
                Dim statusCodes As String = ""
                If rp.Length > 6 Then statusCodes = rp(6)
                Dim statistics As New GenerateStatistics
                res = statistics.GenerateProductAreaOrders(month, recalculate, prodAreaCodeFrom, prodAreaCodeTo, period, statusCodes)
                threadResult = res
                Return res
            End If

            If Func1 = "generatebranchtransfers" Then
                month = rp(1)
                Dim statistics As New GenerateStatistics
                ' Only the folder argument is read for branch transfers, and the other statistics
                ' arguments are not used.
                res = statistics.generateBranchTransfers(month)
                threadResult = res
                Return res
            End If

            If Func1 = "generateeomsummary" Then 'Will not be finished prior to release
                month = rp(1)

                res = generateEOMSummary(month) 'Blank data handled by function
                threadResult = res
                Return res
            End If

            If Func1 = "setnewperiod" Then
                month = rp(1)

                ' Only the folder argument is read and passed through.
                res = setNewPeriod(month)
                threadResult = res
                Return res
            End If


            If Func1 = "updateintercompanyti" Then 'PBS, V2
                cn1 = rp(1)
                month = rp(2)
                cn3 = rp(3)
                Dim lastQuoteNo1 As String = rp(4)
                Dim SupCodeField As String = rp(5)
                ' cn3 is passed as received, without the file-name mapping, and the last quote
                ' number stays as text.
                res = InterCompanyInvoice.createInterCompanyTI(cn1, month, cn3, lastQuoteNo1, SupCodeField)

                threadResult = res
                Return res
            End If

            If Func1 = "updateintercompanyie" Then 'PBS, V2
                Dim SerialNo As String = rp(1)
                month = rp(2)
                Dim SupCodeField1 As String = rp(3)
                Dim nextIENumber As String = rp(4)
                Dim companyCode As String = rp(5)
                ' Five values are required, with the company code last.
                res = InterCompanyInvoice.createInterCompanyIE(SerialNo, month, SupCodeField1, nextIENumber, companyCode)

                threadResult = res
                Return res
            End If

            If Func1 = "getversion" Then
                ' The reply is the fixed prefix followed by POLVersion.
                res = "DraleRex: v" & POLVersion
                threadResult = res
                Return res
            End If

            ' A request whose first element is empty gets the same version reply as getversion.
            If Func1 = "" Then
                res = "DraleRex: v" & POLVersion
                threadResult = res
                Return res
            End If

            ' This point is reached only when no branch matched. The reply starts with "!", like
            ' other failures, and ends with the lower-cased name, so "Foo" is reported as
            ' "Function not found: foo".
            threadResult = "!DraleRex:( Version " & POLVersion & ") - Function not found: " & Func1
            Return threadResult

        Catch ex As Exception
            ' The parameters are copied so that masking passwords for the log leaves rp unchanged,
            ' because rp(0) is read again below to build the reply.
            Dim logParams() As String = CType(rp.Clone(), String())
            ' Func1 is declared inside the Try block and is out of scope here, so the operation
            ' name is lower-cased again from rp(0). The length test covers an empty rp.
            If rp.Length > 0 Then
                Select Case LCase(rp(0))
                    Case "updateinfofield"
                        ' Each masked position matches where that operation reads its password:
                        ' rp(4) for updateinfofield, rp(3) for updateinfofields and rp(2) for the
                        ' two vehicle lookups. The length checks stop a short request, which may
                        ' itself have caused the failure, from throwing again here.
                        If logParams.Length > 4 Then logParams(4) = "***"
                    Case "updateinfofields"
                        If logParams.Length > 3 Then logParams(3) = "***"
                    Case "getoscarvehiclesdx", "getoscarvehiclepartsdx"
                        If logParams.Length > 2 Then logParams(2) = "***"
                End Select
            End If
            ' The log line joins the masked parameters with colons. For example,
            ' {"updateinfofields","m","a","b"} is logged as getFunction:updateinfofields:m:a:***
            ' together with the exception message.
            logError("getFunction:" & Join(logParams, ":"), ex.Message)
            Dim guid As String
            If rp.Length > 0 Then
                guid = rp(0)
                ' The reply uses rp(0) as sent, not lower-cased, followed by a colon and the
                ' message, and Mid cuts the result to 250 characters. For example, "GetDX" with an
                ' index error gives "!GetDX:Index was outside the bounds of the array.".
                guid = Mid(guid & ":" & ex.Message, 1, 250)
                threadResult = "!" & guid
                Return threadResult
            Else
                ' With no parameters at all, the reply is "!" and the message alone, capped at 250
                ' characters. The shared Return below delivers it.
                threadResult = "!" & Mid(ex.Message, 1, 250)
            End If
            Return threadResult

        End Try

    End Function

End Class
