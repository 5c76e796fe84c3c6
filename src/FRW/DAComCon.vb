Namespace Global.TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon
        Public Enum UdtTransactionLevel
            ReadUnCommitted
            ReadCommitted
            cXActLvlReadCommitted
            RepeatableRead
            LockTransactions
            ACID
            tClsLevel
        End Enum
        Public Function FuncBeginTransaction(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCloseConnection(ByVal p1 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCommitTransaction(ByVal p1 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncCreateConnection(ByVal p1 As Object, ByVal p2 As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FuncRollbackTransaction(ByVal p1 As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
