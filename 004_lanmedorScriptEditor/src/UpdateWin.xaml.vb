Partial Public Class UpdateWin

End Class
