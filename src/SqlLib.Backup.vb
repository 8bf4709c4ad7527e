Partial Public Class SqlLib

End Class
