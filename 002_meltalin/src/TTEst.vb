Imports meltalin.db

Public Class TTEst
    Sub asdf()
        Dim dt As TDataTable
        Dim r As IDataRow
    End Sub
End Class
