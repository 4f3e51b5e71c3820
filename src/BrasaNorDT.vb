Public Class BrasaNorDT

End Class
