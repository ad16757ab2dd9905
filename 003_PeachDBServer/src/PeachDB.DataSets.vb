Imports System.IO

Partial Public Class PeachDB

    ''' <summary>
    ''' Fills each row of ds.Tables(TableName) from the record of that table in db found through
    ''' Index1, or Index2 when Index1 finds nothing. The work is DraleRex's GetXDS.
    ''' </summary>
    Public Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
        Return New DraleRex.DraleRex().GetXDS(ds, db, TableName, Index1, Index2)
    End Function

    ''' <summary>
    ''' Writes each table of ds into the table of that name in db (the .mdb file's full path),
    ''' keyed by its first column UID: 0 adds a record, above 0 edits that record. Returns
    ''' "Success", or "!" and the message on failure. The work is DraleRex's UpdatePBSDataDX.
    ''' </summary>
    Public Function UpdatePBSData(ByVal ds As DataSet, ByVal db As String) As String
        Dim dxTables As String = String.Join("~~", ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Return DraleRex.DataAccess.UpdatePBSDataDX(DraleRex.DataAccess.CreateDXFromDataSet(ds), dxTables, Path.GetDirectoryName(db), Path.GetFileName(db))
    End Function

    Public Function UpdateDS(ByVal ds As DataSet, ByVal db As String) As String
        Return UpdatePBSData(ds, db)
    End Function

End Class
