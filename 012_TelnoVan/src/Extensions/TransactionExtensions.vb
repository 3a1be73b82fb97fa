' Rolls back a transaction, discarding any exception the rollback throws.
Imports System.Data
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module TransactionExtensions

  <Extension()> _
  Public Sub TryRollback(Transaction As IDbTransaction)
    Try
      Transaction.Rollback()
    Catch ex As Exception

    End Try
  End Sub

End Module
End Namespace
