' Declares a callback signature that receives a data column, the row it belongs to and the value
' proposed for that cell.
Imports System.Data
Friend Delegate Sub DelegateColumnValueChange(column As DataColumn, row As DataRow, proposedValue As Object)
