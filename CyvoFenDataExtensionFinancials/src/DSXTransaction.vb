' Satisfies the transaction interface with Commit, Rollback and Dispose methods that do nothing
' and return at once.
Imports Microsoft.ReportingServices.DataProcessing


Public Class DSXTransaction
    Implements IDbTransaction

    Public Sub Commit() Implements IDbTransaction.Commit
        Return
    End Sub

    Public Sub Dispose() Implements IDbTransaction.Dispose
        Return
    End Sub


    Public Sub Rollback() Implements IDbTransaction.Rollback
        Return
    End Sub

End Class
