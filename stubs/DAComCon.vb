' Stand-in for the framework's data access (TTDataAccess.FRW.TTDataAccess.DAComCon): a small working
' replacement over PostgreSQL (Npgsql). Connections and their transactions are kept in a Shared
' registry keyed by the caller's unique id, so every DAComCon instance, DAL and store given the same
' id runs on the same connection and transaction.
Imports System.Globalization
Imports Npgsql

Namespace TTDataAccess.FRW.TTDataAccess

    Public Class DAComCon

        Public Enum UdtTransactionLevel
            TXN_READUNCOMMITTED
            TXN_READCOMMITTED
            TXN_REPEATABLEREAD
            TXN_SERIALIZABLE
        End Enum

        Private Class OpenCon
            Public Con As NpgsqlConnection
            Public Txn As NpgsqlTransaction
        End Class

        Private Shared ReadOnly Cons As New Dictionary(Of String, OpenCon)

        Private Shared Function FnGetCon(ByVal strUnqID As String) As OpenCon
            SyncLock Cons
                If strUnqID IsNot Nothing AndAlso Cons.ContainsKey(strUnqID) Then Return Cons(strUnqID)
            End SyncLock
            Return Nothing
        End Function

        ' Opens a connection and registers it under strUnqID; an id already open is kept.
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConStr As String) As Boolean
            If String.IsNullOrEmpty(strUnqID) OrElse String.IsNullOrEmpty(strConStr) Then Return False
            If FnGetCon(strUnqID) IsNot Nothing Then Return True
            Dim objCon As New NpgsqlConnection(strConStr)
            objCon.Open()
            SyncLock Cons
                Cons(strUnqID) = New OpenCon With {.Con = objCon}
            End SyncLock
            Return True
        End Function

        ' Opens a connection for the id from the configured connection string when none is open;
        ' True when it did, and the caller then closes it.
        Public Function FuncOpenIfNone(ByVal strUnqID As String) As Boolean
            If FnGetCon(strUnqID) IsNot Nothing Then Return False
            Return FuncCreateConnection(strUnqID, New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        End Function

        Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal Level As IsolationLevel = IsolationLevel.ReadCommitted) As Boolean
            Dim objOpen As OpenCon = FnGetCon(strUnqID)
            If objOpen Is Nothing Then Return False
            If objOpen.Txn Is Nothing Then objOpen.Txn = objOpen.Con.BeginTransaction(Level)
            Return True
        End Function

        Public Function FuncBeginTransaction(ByVal strUnqID As String, ByVal Level As UdtTransactionLevel) As Boolean
            Dim arrLevels() As IsolationLevel = {IsolationLevel.ReadUncommitted, IsolationLevel.ReadCommitted, IsolationLevel.RepeatableRead, IsolationLevel.Serializable}
            Return FuncBeginTransaction(strUnqID, arrLevels(Level))
        End Function

        Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
            Dim objOpen As OpenCon = FnGetCon(strUnqID)
            If objOpen Is Nothing OrElse objOpen.Txn Is Nothing Then Return False
            objOpen.Txn.Commit()
            objOpen.Txn = Nothing
            Return True
        End Function

        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
            Dim objOpen As OpenCon = FnGetCon(strUnqID)
            If objOpen Is Nothing OrElse objOpen.Txn Is Nothing Then Return False
            objOpen.Txn.Rollback()
            objOpen.Txn = Nothing
            Return True
        End Function

        ' Closes the connection; a transaction still open is rolled back.
        Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
            Dim objOpen As OpenCon = FnGetCon(strUnqID)
            If objOpen Is Nothing Then Return False
            SyncLock Cons
                Cons.Remove(strUnqID)
            End SyncLock
            objOpen.Con.Dispose()
            Return True
        End Function

        ' A Collection of the given items, in order: the parameter values of the calls below.
        Public Shared Function FnColln(ByVal ParamArray arrItems() As Object) As Collection
            Dim ColOut As New Collection
            For Each objItem As Object In arrItems
                ColOut.Add(objItem)
            Next
            Return ColOut
        End Function

        ' Runs strSql on the id's connection and transaction and returns every result set as a
        ' table of string columns (NULL as ""). Parameters: ColVal holds the values and ColVar the
        ' names (@name in strSql), paired by position; without ColVar they are @p1, @p2...
        Public Function FuncGetDataSet(ByVal strUnqID As String, ByVal strSql As String, Optional ByVal ColVal As Collection = Nothing, Optional ByVal ColVar As Collection = Nothing) As DataSet
            Dim dsOut As New DataSet
            FnRun(strUnqID, strSql, ColVal, ColVar,
                  Sub(objCmd As NpgsqlCommand)
                      Using objRdr As NpgsqlDataReader = objCmd.ExecuteReader()
                          Do
                              Dim dt As DataTable = dsOut.Tables.Add(If(dsOut.Tables.Count = 0, "Table", "Table" & dsOut.Tables.Count))
                              For intCol As Integer = 0 To objRdr.FieldCount - 1
                                  dt.Columns.Add(objRdr.GetName(intCol), GetType(String))
                              Next
                              While objRdr.Read()
                                  Dim dr As DataRow = dt.NewRow()
                                  For intCol As Integer = 0 To objRdr.FieldCount - 1
                                      dr(intCol) = FnToStr(objRdr.GetValue(intCol))
                                  Next
                                  dt.Rows.Add(dr)
                              End While
                          Loop While objRdr.NextResult()
                      End Using
                  End Sub)
            Return dsOut
        End Function

        ' Executes strSql (parameters as in FuncGetDataSet) and returns the rows affected.
        Public Function FuncExecute(ByVal strUnqID As String, ByVal strSql As String, Optional ByVal ColVal As Collection = Nothing, Optional ByVal ColVar As Collection = Nothing) As Integer
            Dim intRows As Integer
            FnRun(strUnqID, strSql, ColVal, ColVar, Sub(objCmd As NpgsqlCommand) intRows = objCmd.ExecuteNonQuery())
            Return intRows
        End Function

        Private Sub FnRun(ByVal strUnqID As String, ByVal strSql As String, ByVal ColVal As Collection, ByVal ColVar As Collection, ByVal Work As Action(Of NpgsqlCommand))
            Dim objOpen As OpenCon = FnGetCon(strUnqID)
            If objOpen Is Nothing Then Throw New InvalidOperationException("No connection is open for the unique id '" & strUnqID & "'.")
            Using objCmd As New NpgsqlCommand(strSql, objOpen.Con, objOpen.Txn)
                If ColVal IsNot Nothing Then
                    For intIdx As Integer = 1 To ColVal.Count
                        objCmd.Parameters.Add(FnParam(If(ColVar Is Nothing, "p" & intIdx, ColVar(intIdx)), ColVal(intIdx)))
                    Next
                End If
                Work(objCmd)
            End Using
        End Sub

        ' Strings go as untyped literals, so the server reads them as the column's type; "" is NULL.
        Private Shared Function FnParam(ByVal strName As String, ByVal objVal As Object) As NpgsqlParameter
            If objVal Is Nothing OrElse IsDBNull(objVal) OrElse TypeOf objVal Is String Then
                Dim objPar As New NpgsqlParameter(strName, NpgsqlTypes.NpgsqlDbType.Unknown)
                objPar.Value = If(IsDBNull(objVal) OrElse String.IsNullOrEmpty(objVal), DBNull.Value, objVal)
                Return objPar
            End If
            Return New NpgsqlParameter(strName, objVal)
        End Function

        Private Shared Function FnToStr(ByVal objVal As Object) As String
            If IsDBNull(objVal) Then Return ""
            If TypeOf objVal Is DateOnly Then Return CType(objVal, DateOnly).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf objVal Is DateTime Then
                Dim dtVal As DateTime = objVal
                Return dtVal.ToString(If(dtVal.TimeOfDay = TimeSpan.Zero, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(objVal, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
